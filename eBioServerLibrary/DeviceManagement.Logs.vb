Imports eBioServerLibrary.Data.Admin
Imports eBioServerLibrary.Data.Common
Imports eBioServerLibrary.Data.Master

Namespace Manage

    Partial Public Class DeviceManagement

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
