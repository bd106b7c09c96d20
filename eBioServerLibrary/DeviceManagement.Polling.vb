Imports eBioServerLibrary.Data.Admin
Imports eBioServerLibrary.Data.Common
Imports eBioServerLibrary.Data.Master

Namespace Manage

    Partial Public Class DeviceManagement

        Public Shared Sub UpdateDeviceLastPingBySerialNumber(ByVal SerialNumber As String, ByVal LastPing As String, ByVal objErrorObj As ErrorObj)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub GetDeviceCommandsBySerialNumber(ByVal SerialNumber As String, ByVal lstCommands As ArrayList, ByVal objErrorObj As ErrorObj)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub GetDeviceIdBySerialNumber(ByVal SerialNumber As String, ByRef DeviceId As Integer, ByVal objErrorObj As ErrorObj, ByRef DeviceActivationCode As String)
            Throw New NotImplementedException()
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
            Try
                DatabaseConnection.Execute("", "UPDATE Devices SET DeviceActivationCode=@c WHERE DeviceId=@id", "@c", DeviceActivationCode, "@id", DeviceId)
            Catch ex As Exception
                objErrorObj.Message = ex.Message
            End Try
        End Sub

        Public Shared Sub UpdateDeviceCommandStatus(ByVal DeviceCommandId As Integer, ByVal Status As String, ByVal StatusTime As String, ByVal objErrorObj As ErrorObj)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub AddDeviceErrorMessage(ByVal SerialNumber As String, ByVal ErrorMessage As String, ByVal ErrorDetails As String, ByVal ErrorDate As String, ByVal objErrorObj As ErrorObj)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub GetEmployeeBioPicByEmployeeDeviceCode(ByVal DeviceCode As String, ByRef strBioPic As String, ByVal objErrorObj As ErrorObj, ByRef bytBioPic As Byte())
            Throw New NotImplementedException()
        End Sub

    End Class

End Namespace
