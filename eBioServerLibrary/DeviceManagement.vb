Imports eBioServerLibrary.Data.Admin
Imports eBioServerLibrary.Data.Common
Imports eBioServerLibrary.Data.Master

Namespace Manage

    Partial Public Class DeviceManagement

        Public Shared Sub GetDeviceDetails(ByRef dvDevices As DataView, ByVal objErrorObj As ErrorObj, ByVal SortExpression As String, ByVal FilterExpression As String)
            ' The sort and filter expressions are the callers' own SQL fragments. DeviceStatus is Online while
            ' the last ping is within TimeOut seconds; SerialNumber1 is the serial number shown in the grid.
            Try
                ' With TimeOut "60", a LastPing 30 seconds ago gives Online and one 90 seconds ago
                ' gives Offline; a null LastPing makes the comparison null, so the ELSE gives
                ' Offline. The filter sits in WHERE, which cannot see the SerialNumber1 and
                ' DeviceStatus aliases, so only Devices columns can be filtered on.
                Dim sql As String = "SELECT *, SerialNumber AS SerialNumber1, CASE WHEN TimeOut ~ '^[0-9]+$' AND LastPing >= localtimestamp - TimeOut::int * interval '1 second' " &
                    "THEN 'Online' ELSE 'Offline' END AS DeviceStatus FROM Devices"
                If Trim(FilterExpression) <> "" Then sql &= " WHERE " & FilterExpression
                ' ORDER BY, unlike WHERE, accepts a bare output alias such as DeviceStatus. A
                ' blank sort falls back to DeviceId.
                sql &= " ORDER BY " & If(Trim(SortExpression) <> "", SortExpression, "DeviceId")
                dvDevices = DatabaseConnection.Query("", sql).DefaultView
            Catch ex As Exception
                objErrorObj.Message = ex.Message
            End Try
        End Sub

        Public Shared Sub GetLocationlist(ByVal lstLocation As ArrayList, ByVal objErrorObj As ErrorObj)
            Try
                ' The test drops rows with an empty location, and null ones too, since NULL<>'' is
                ' not true.
                For Each dr As DataRow In DatabaseConnection.Query("", "SELECT DISTINCT DeviceLocation FROM Devices WHERE DeviceLocation<>'' ORDER BY DeviceLocation").Rows
                    lstLocation.Add(dr(0).ToString())
                Next
            Catch ex As Exception
                objErrorObj.Message = ex.Message
            End Try
        End Sub

        Private Const DeviceColumns As String = "DeviceFName, DeviceSName, SerialNumber, ConnectionType, IpAddress, BaudRate, ComPort, DeviceLocation, TimeZone, TimeOut, DeviceDirection, FaceDeviceType, DeviceType, CommKey, DeviceActivationCode"

        Private Shared Function DeviceParams(ByVal objDevice As Device) As Object()
            Dim args As New List(Of Object)
            For Each c In DeviceColumns.Split({", "}, StringSplitOptions.None)
                args.Add("@" & c)
                ' GetProperty returns Nothing for a name that Device lacks, and GetValue on it
                ' throws. For "DeviceFName, DeviceSName", args becomes {"@DeviceFName", value,
                ' "@DeviceSName", value}, the name and value pairs that NewCommand expects.
                args.Add(GetType(Device).GetProperty(c).GetValue(objDevice))
            Next
            Return args.ToArray()
        End Function

        Public Shared Sub AddDevice(ByRef DeviceId As Integer, ByVal objDevice As Device, ByVal objErrorObj As ErrorObj)
            Try
                ' The Replace inserts "@" after each separator and the literal "@" covers the
                ' first name, giving VALUES (@DeviceFName, @DeviceSName, ...). The new DeviceId
                ' comes back through RETURNING; on failure DeviceId keeps its old value.
                DeviceId = CInt(DatabaseConnection.Scalar("", "INSERT INTO Devices (" & DeviceColumns & ") VALUES (@" & DeviceColumns.Replace(", ", ", @") & ") RETURNING DeviceId", DeviceParams(objDevice)))
            Catch ex As Exception
                objErrorObj.Message = ex.Message
            End Try
        End Sub

        Public Shared Sub UpdateDeviceById(ByVal objDevice As Device, ByVal objErrorObj As ErrorObj)
            ' The SET list reads "DeviceFName=@DeviceFName, ..." and the DeviceId pair is appended
            ' to the same array. A DeviceId that matches no row changes nothing and reports
            ' nothing.
            DatabaseConnection.TryExecute(objErrorObj, "", "UPDATE Devices SET " & String.Join(", ", DeviceColumns.Split({", "}, StringSplitOptions.None).Select(Function(c) c & "=@" & c)) & " WHERE DeviceId=@DeviceId",
                DeviceParams(objDevice).Concat({"@DeviceId", objDevice.DeviceId}).ToArray())
        End Sub

        Public Shared Sub DeleteDeviceById(ByVal DeviceId As Integer, ByVal objErrorObj As ErrorObj)
            ' Only the Devices row is removed; MasterId values that pointed at it are left as they
            ' are.
            DatabaseConnection.TryExecute(objErrorObj, "", "DELETE FROM Devices WHERE DeviceId=@id", "@id", DeviceId)
        End Sub

        Public Shared Sub AddDeviceCommand(ByVal SerialNumber As String, ByVal objDeviceCommand As DeviceCommand, ByVal CreationDate As String, ByVal ExecutionDate As String, ByVal objErrorObj As ErrorObj)
            ServiceManagement.AddDeviceCommand(SerialNumber, objDeviceCommand, CreationDate, ExecutionDate, objErrorObj, "", 0)
        End Sub

        Public Shared Sub UpdateDeviceOpStampBySerialNumber(ByVal SerialNumber As String, ByVal Stamp As String, ByVal objErrorObj As ErrorObj)
            ServiceManagement.UpdateDeviceOpStampBySerialNumber(SerialNumber, Stamp, objErrorObj, "")
        End Sub

        Public Shared Sub UpdateDeviceTransactionStampBySerialNumber(ByVal SerialNumber As String, ByVal Stamp As String, ByVal objErrorObj As ErrorObj)
            ServiceManagement.UpdateDeviceTransactionStampBySerialNumber(SerialNumber, Stamp, objErrorObj, "")
        End Sub

        Public Shared Sub UpdateDeviceAttPhotoStampBySerialNumber(ByVal SerialNumber As String, ByVal Stamp As String, ByVal objErrorObj As ErrorObj)
            ServiceManagement.UpdateDevicePhotoStampBySerialNumber(SerialNumber, Stamp, objErrorObj, "")
        End Sub

        Public Shared Sub UpdateDeviceIpAddressById(ByVal IpAddress As String, ByVal DeviceId As Integer, ByVal objErrorObj As ErrorObj)
            DatabaseConnection.TryExecute(objErrorObj, "", "UPDATE Devices SET IpAddress=@ip WHERE DeviceId=@id", "@ip", IpAddress, "@id", DeviceId)
        End Sub

        Public Shared Sub AddSlaveDevices(ByVal SlaveDeviceId As Integer, ByVal MasterDeviceId As Integer, ByVal objErrorObj As ErrorObj)
            ' The slave's MasterId becomes its master's DeviceId, and the master's becomes 1.
            DatabaseConnection.TryExecute(objErrorObj, "", "UPDATE Devices SET MasterId=@m WHERE DeviceId=@s; UPDATE Devices SET MasterId=1 WHERE DeviceId=@m",
                "@m", MasterDeviceId, "@s", SlaveDeviceId)
        End Sub

        Public Shared Sub DeleteSlaveDevice(ByVal DeviceId As Integer, ByVal objErrorObj As ErrorObj)
            ' MasterId 0 marks a terminal with no master. The former master keeps MasterId 1 even
            ' when it has no slave left.
            DatabaseConnection.TryExecute(objErrorObj, "", "UPDATE Devices SET MasterId=0 WHERE DeviceId=@id", "@id", DeviceId)
        End Sub

        Public Shared Sub GetSlaveDeviceListByMaster(ByRef dvDevices As DataView, ByVal MasterId As String, ByVal objErrorObj As ErrorObj)
            ServiceManagement.GetSlaveDeviceListByMaster(dvDevices, MasterId, objErrorObj, "")
        End Sub

        Public Shared Sub GetEmployeesByMasterId(ByRef dvEmployees As DataView, ByVal MasterId As String, ByVal objErrorObj As ErrorObj)
            ' The employees the terminal has reported (DeviceUsers).
            Try
                ' MasterId text that CInt cannot convert throws and ends up in objErrorObj. An
                ' employee is listed once per matching DeviceUsers row.
                dvEmployees = DatabaseConnection.Query("", "SELECT e.EmployeeId, e.EmployeeName, e.EmployeeCode, e.EmployeeCodeInDevice, e.C7, e.EmployeeRFIDNumber, " &
                    "e.EmployeeDevicePassword, e.EmployeeDeviceGroup FROM Employees e JOIN DeviceUsers du ON du.EmployeeId=e.EmployeeId WHERE du.DeviceId=@m ORDER BY e.EmployeeId",
                    "@m", CInt(MasterId)).DefaultView
            Catch ex As Exception
                objErrorObj.Message = ex.Message
            End Try
        End Sub

    End Class

End Namespace
