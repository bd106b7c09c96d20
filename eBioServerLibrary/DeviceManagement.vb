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
            ' The slave's MasterId becomes its master's DeviceId, and the master's becomes 1.
            Try
                DatabaseConnection.Execute("", "UPDATE Devices SET MasterId=@m WHERE DeviceId=@s; UPDATE Devices SET MasterId=1 WHERE DeviceId=@m",
                    "@m", MasterDeviceId, "@s", SlaveDeviceId)
            Catch ex As Exception
                objErrorObj.Message = ex.Message
            End Try
        End Sub

        Public Shared Sub DeleteSlaveDevice(ByVal DeviceId As Integer, ByVal objErrorObj As ErrorObj)
            Try
                DatabaseConnection.Execute("", "UPDATE Devices SET MasterId=0 WHERE DeviceId=@id", "@id", DeviceId)
            Catch ex As Exception
                objErrorObj.Message = ex.Message
            End Try
        End Sub

        Public Shared Sub GetSlaveDeviceListByMaster(ByRef dvDevices As DataView, ByVal MasterId As String, ByVal objErrorObj As ErrorObj)
            Try
                dvDevices = DatabaseConnection.Query("", "SELECT DeviceId, DeviceSName, SerialNumber, FaceDeviceType, MasterId FROM Devices WHERE MasterId=@m AND DeviceId<>@m ORDER BY DeviceSName",
                    "@m", CInt(MasterId)).DefaultView
            Catch ex As Exception
                objErrorObj.Message = ex.Message
            End Try
        End Sub

        Public Shared Sub GetEmployeesByMasterId(ByRef dvEmployees As DataView, ByVal MasterId As String, ByVal objErrorObj As ErrorObj)
            ' The employees the terminal has reported (DeviceUsers).
            Try
                dvEmployees = DatabaseConnection.Query("", "SELECT e.EmployeeId, e.EmployeeName, e.EmployeeCode, e.EmployeeCodeInDevice, e.C7, e.EmployeeRFIDNumber, " &
                    "e.EmployeeDevicePassword, e.EmployeeDeviceGroup FROM Employees e JOIN DeviceUsers du ON du.EmployeeId=e.EmployeeId WHERE du.DeviceId=@m ORDER BY e.EmployeeId",
                    "@m", CInt(MasterId)).DefaultView
            Catch ex As Exception
                objErrorObj.Message = ex.Message
            End Try
        End Sub

    End Class

End Namespace
