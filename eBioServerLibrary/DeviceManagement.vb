Imports eBioServerLibrary.Data.Admin
Imports eBioServerLibrary.Data.Common
Imports eBioServerLibrary.Data.Master

Namespace Manage

    Public Class DeviceManagement

        Public Shared Sub GetDeviceDetails(ByRef dvDevices As DataView, ByVal objErrorObj As ErrorObj, ByVal SortExpression As String, ByVal FilterExpression As String)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub GetLocationlist(ByVal lstLocation As ArrayList, ByVal objErrorObj As ErrorObj)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub AddDevice(ByRef DeviceId As Integer, ByVal objDevice As Device, ByVal objErrorObj As ErrorObj)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub UpdateDeviceById(ByVal objDevice As Device, ByVal objErrorObj As ErrorObj)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub DeleteDeviceById(ByVal DeviceId As Integer, ByVal objErrorObj As ErrorObj)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub AddDeviceCommand(ByVal SerialNumber As String, ByVal objDeviceCommand As DeviceCommand, ByVal CreationDate As String, ByVal ExecutionDate As String, ByVal objErrorObj As ErrorObj)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub UpdateDeviceOpStampBySerialNumber(ByVal SerialNumber As String, ByVal Stamp As String, ByVal objErrorObj As ErrorObj)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub UpdateDeviceTransactionStampBySerialNumber(ByVal SerialNumber As String, ByVal Stamp As String, ByVal objErrorObj As ErrorObj)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub UpdateDeviceAttPhotoStampBySerialNumber(ByVal SerialNumber As String, ByVal Stamp As String, ByVal objErrorObj As ErrorObj)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub UpdateDeviceIpAddressById(ByVal IpAddress As String, ByVal DeviceId As Integer, ByVal objErrorObj As ErrorObj)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub AddSlaveDevices(ByVal SlaveDeviceId As Integer, ByVal MasterDeviceId As Integer, ByVal objErrorObj As ErrorObj)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub DeleteSlaveDevice(ByVal DeviceId As Integer, ByVal objErrorObj As ErrorObj)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub GetSlaveDeviceListByMaster(ByRef dvDevices As DataView, ByVal MasterId As String, ByVal objErrorObj As ErrorObj)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub GetEmployeesByMasterId(ByRef dvEmployees As DataView, ByVal MasterId As String, ByVal objErrorObj As ErrorObj)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub GetEmployeeBioWithFilterExperession(ByRef dvBio As DataView, ByVal FilterExpression As String, ByVal objErrorObj As ErrorObj)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub DeleteEmployeeFingerBioFromWeb(ByVal FilterExpression As String, ByVal objErrorObj As ErrorObj)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub SaveEmployeeBioSensorFromWeb(ByVal EmployeeId As Integer, ByVal EmployeeName As String, ByVal Password As String, ByVal UserGroup As Integer, ByVal lstTemplates As ArrayList, ByVal PrimaryKey As String, ByVal BioVersion As String, ByVal objErrorObj As ErrorObj, ByVal BioId As Integer)
            Throw New NotImplementedException()
        End Sub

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
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub UpdateDeviceActivationCodeBySerialNumber(ByVal DeviceId As Integer, ByVal DeviceActivationCode As String, ByVal objErrorObj As ErrorObj)
            Throw New NotImplementedException()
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

        Public Shared Sub GetVerificationMode(ByVal dictVerifyMode As Dictionary(Of String, String))
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub GetAttendanceStates(ByVal dictAttendanceState As Dictionary(Of String, String))
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub GetDeviceLogList(ByRef dvLogs As DataView, ByVal Month As String, ByVal Year As String, ByVal DeviceId As String, ByVal objErrorObj As ErrorObj, ByVal DataLimit As String, ByVal Criteria As String)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub GetDeviceLogPhotoById(ByRef bytPhoto As Byte(), ByVal TableName As String, ByVal DeviceLogId As String, ByVal objErrorObj As ErrorObj, ByVal TopSize As String, ByVal Thumbnail As String)
            Throw New NotImplementedException()
        End Sub

    End Class

    Public Class ManualEntryManagement

        Public Shared Sub GetDeviceList(ByVal lstDevices As ArrayList, ByVal objErrorObj As ErrorObj, ByVal FilterExpression As String)
            Throw New NotImplementedException()
        End Sub

    End Class

End Namespace
