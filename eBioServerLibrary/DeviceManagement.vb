Imports eBioServerLibrary.Data.Admin
Imports eBioServerLibrary.Data.Common
Imports eBioServerLibrary.Data.Master

Namespace Manage

    Partial Public Class DeviceManagement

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

    End Class

End Namespace
