Imports eBioServerLibrary.Data.Admin
Imports eBioServerLibrary.Data.Common
Imports eBioServerLibrary.Data.Master

Namespace Manage

    Partial Public Class DeviceManagement

        ''' <summary>
        ''' LastPing is text cast by PostgreSQL, so text it cannot read as a timestamp fails and
        ''' lands in Message. GetDeviceDetails derives Online from this column.
        ''' </summary>
        Public Shared Sub UpdateDeviceLastPingBySerialNumber(ByVal SerialNumber As String, ByVal LastPing As String, ByVal objErrorObj As ErrorObj)
            ' An unknown serial number updates no row and is no error.
            DatabaseConnection.TryExecute(objErrorObj, "", "UPDATE Devices SET LastPing=@p::timestamp WHERE SerialNumber=@s", "@p", LastPing, "@s", SerialNumber)
        End Sub

        Public Shared Sub GetDeviceCommandsBySerialNumber(ByVal SerialNumber As String, ByVal lstCommands As ArrayList, ByVal objErrorObj As ErrorObj)
            ' The pending commands of the terminal, marked Sent as they are read, so each is handed out once.
            Try
                ' RETURNING yields rows in no set order, hence the outer ORDER BY. The status
                ' change is part of this query, so if building the objects below fails, those
                ' commands stay marked Sent.
                Dim dt As DataTable = DatabaseConnection.Query("", "WITH c AS (UPDATE DeviceCommands SET Status='Sent', ExecutionDate=LOCALTIMESTAMP " &
                    "WHERE SerialNumber=@s AND Status='Pending' RETURNING *) SELECT * FROM c ORDER BY DeviceCommandId", "@s", SerialNumber)
                For Each dr As DataRow In dt.Rows
                    ' CStr throws on a null column. That ends the loop with Message set, while the
                    ' commands read so far are already in lstCommands.
                    Dim cmd As New DeviceCommand With {.DeviceCommandId = CInt(dr("DeviceCommandId")), .Title = CStr(dr("Title")), .Type = CStr(dr("Type")),
                        .DeviceCommand = CStr(dr("DeviceCommand")), .CreationDate = CDate(dr("CreationDate")),
                        .DeviceFaceBio = CStr(dr("DeviceFaceBio")), .DeviceFaceBioId = CStr(dr("DeviceFaceBioId"))}
                    ' On the "123" database a face's content travels apart from the command text, which stops at "Content=".
                    If DatabaseConnection.DBTypeCode = "123" AndAlso cmd.DeviceFaceBioId = "121" Then cmd.DeviceCommandFace = cmd.DeviceFaceBio & vbLf
                    lstCommands.Add(cmd)
                Next
            Catch ex As Exception
                objErrorObj.Message = ex.Message
            End Try
        End Sub

        Public Shared Sub GetDeviceIdBySerialNumber(ByVal SerialNumber As String, ByRef DeviceId As Integer, ByVal objErrorObj As ErrorObj, ByRef DeviceActivationCode As String)
            ServiceManagement.GetDeviceIdBySerialNumber(SerialNumber, DeviceId, objErrorObj, "", 0, "", DeviceActivationCode)
        End Sub

        Public Shared Sub CreateMetaDatatableForDeviceActivationService(ByRef objData As DataTable, ByVal SerialNumber As String, ByVal objMasterSettings As MasterSettings)
            ' What the activation service is told: the terminal and this installation.
            objData = New DataTable("SourceTableName")
            objData.Columns.Add("SerialNumber")
            objData.Columns.Add("ActivationCode")
            objData.Columns.Add("Version")
            objData.Rows.Add(SerialNumber, objMasterSettings.ActivationCode, objMasterSettings.Version)
        End Sub

        Public Shared Sub UpdateDeviceActivationCodeBySerialNumber(ByVal DeviceId As Integer, ByVal DeviceActivationCode As String, ByVal objErrorObj As ErrorObj)
            ' The row is matched on DeviceId; the serial number plays no part here.
            DatabaseConnection.TryExecute(objErrorObj, "", "UPDATE Devices SET DeviceActivationCode=@c WHERE DeviceId=@id", "@c", DeviceActivationCode, "@id", DeviceId)
        End Sub

        Public Shared Sub UpdateDeviceCommandStatus(ByVal DeviceCommandId As Integer, ByVal Status As String, ByVal StatusTime As String, ByVal objErrorObj As ErrorObj)
            ' This overwrites the ExecutionDate that GetDeviceCommandsBySerialNumber stamped when
            ' it marked the command Sent. An unparsable StatusTime fails the cast and is reported
            ' in Message.
            DatabaseConnection.TryExecute(objErrorObj, "", "UPDATE DeviceCommands SET Status=@st, ExecutionDate=@t::timestamp WHERE DeviceCommandId=@id",
                "@st", Status, "@t", StatusTime, "@id", DeviceCommandId)
        End Sub

        Public Shared Sub AddDeviceErrorMessage(ByVal SerialNumber As String, ByVal ErrorMessage As String, ByVal ErrorDetails As String, ByVal ErrorDate As String, ByVal objErrorObj As ErrorObj)
            ' ErrorDate is cast to a timestamp by PostgreSQL, so text it cannot read fails the
            ' insert.
            DatabaseConnection.TryExecute(objErrorObj, "", "INSERT INTO DeviceErrors (SerialNumber, ErrorMessage, ErrorDetails, ErrorDate) VALUES (@s, @m, @d, @t::timestamp)",
                "@s", SerialNumber, "@m", ErrorMessage, "@d", ErrorDetails, "@t", ErrorDate)
        End Sub

        Public Shared Sub GetEmployeeBioPicByEmployeeDeviceCode(ByVal DeviceCode As String, ByRef strBioPic As String, ByVal objErrorObj As ErrorObj, ByRef bytBioPic As Byte())
            ' The picture of the employee the terminals know by this PIN, as Base64 text and as bytes.
            Try
                ' An unknown PIN makes Scalar return Nothing, which becomes "" and an empty byte
                ' array with no error. A null BIOPhoto1 comes back as DBNull, CStr throws, and
                ' strBioPic keeps its old value. Text that is not Base64 sets strBioPic but fails
                ' in FromBase64String, leaving bytBioPic unchanged.
                Dim pic As Object = DatabaseConnection.Scalar("", "SELECT BIOPhoto1 FROM Employees WHERE EmployeeCodeInDevice=@c", "@c", DeviceCode)
                strBioPic = If(pic Is Nothing, "", CStr(pic))
                bytBioPic = Convert.FromBase64String(strBioPic)
            Catch ex As Exception
                objErrorObj.Message = ex.Message
            End Try
        End Sub

    End Class

End Namespace
