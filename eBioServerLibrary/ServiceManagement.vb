Imports eBioServerLibrary.Data.Admin
Imports eBioServerLibrary.Data.Common
Imports eBioServerLibrary.Data.Master

Namespace Manage

    ''' <summary>
    ''' What the background loops in Global.asax call. sSource is the path of Settings.txt.
    ''' </summary>
    Public Class ServiceManagement

        ''' <summary>
        ''' The activation code recorded for the serial number in DeviceActivation; where none is
        ''' recorded, a fresh random value that no terminal holds.
        ''' </summary>
        Public Shared Sub GetActualDeviceActivationCode(ByVal SerialNumber As String, ByRef ActivationCode As String)
            Dim code As Object = DatabaseConnection.Scalar("", "SELECT ActivationCode FROM DeviceActivation WHERE SerialNumber=@s", "@s", SerialNumber)
            ActivationCode = If(code Is Nothing, Guid.NewGuid().ToString(), CStr(code))
        End Sub

        Public Shared Sub GetVerificationMode(ByVal dictVerifyMode As Dictionary(Of String, String), ByVal sSource As String)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub GetParallelDatabaseDetailsForWeb(ByRef objDetails As ParallelDatabaseDetails, ByVal objErrorObj As ErrorObj, ByVal sSource As String)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub GetDeviceTransactionDump(ByVal dsDump As DataSet, ByVal sSource As String)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub GetDeviceUserDump(ByVal dsDump As DataSet, ByVal sSource As String)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub GetAttendancePhotoDump(ByVal dsDump As DataSet, ByVal sSource As String)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub DeleteTransaction(ByVal DeviceTransactionId As Integer, ByVal sSource As String)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub DeleteUser(ByVal DeviceUserId As Integer, ByVal sSource As String)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub DeleteAttendancePhoto(ByVal AttendancePhotoId As Integer, ByVal sSource As String)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub GetDeviceIdBySerialNumber(ByVal SerialNumber As String, ByRef DeviceId As Integer, ByVal objErrorObj As ErrorObj, ByVal sSource As String, ByRef MasterId As Integer, ByRef FaceDeviceType As String, ByRef DeviceActivationCode As String)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub UpdateDeviceValidActivationStaus(ByVal SerialNumber As String, ByVal Status As String, ByVal sSource As String)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub getEmployeeAndDeviceCount(ByRef EmployeeCount As Integer, ByRef DeviceCount As Integer, ByVal objErrorObj As ErrorObj, ByVal sSource As String)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub AddDeviceLogsForWebMonthwise(ByVal DeviceId As Integer, ByVal strData As String, ByRef isDirty As Boolean, ByVal objErrorObj As ErrorObj, ByVal objParallelDatabaseDetails As ParallelDatabaseDetails, ByVal sSource As String, ByVal SerialNumber As String, ByVal objMasterSettings As MasterSettings, ByVal EmployeeCount As Integer, ByVal DeviceCount As Integer, ByVal MasterId As Integer)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub UpdateDeviceTransactionStampBySerialNumber(ByVal SerialNumber As String, ByVal Stamp As String, ByVal objErrorObj As ErrorObj, ByVal sSource As String)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub UpdateDeviceOpStampBySerialNumber(ByVal SerialNumber As String, ByVal Stamp As String, ByVal objErrorObj As ErrorObj, ByVal sSource As String)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub UpdateDevicePhotoStampBySerialNumber(ByVal SerialNumber As String, ByVal Stamp As String, ByVal objErrorObj As ErrorObj, ByVal sSource As String)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub AddDeviceOperationLogs(ByVal OperationNo As Integer, ByVal OperationTime As String, ByVal SerialNumber As String, ByVal objErrorObj As ErrorObj, ByVal sSource As String)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub GetSlaveDeviceListByMaster(ByRef dvDevices As DataView, ByVal MasterId As String, ByVal objErrorObj As ErrorObj, ByVal sSource As String)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub getEmployeeIdbyDeviceCodeForWeb(ByVal sSource As String, ByVal DeviceCode As String, ByVal CreateIfMissing As Integer, ByRef EmployeeId As Integer, ByVal objErrorObj As ErrorObj, ByRef Privilege As Integer, ByVal DeviceId As Integer, ByVal MasterId As Integer, ByVal EmployeeName As String, ByVal CompanyId As Integer)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub InsertToDeviceUsers(ByVal sSource As String, ByVal DeviceId As Integer, ByVal EmployeeId As Integer, ByVal UserGroup As String, ByVal objErrorObj As ErrorObj)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub SaveEmployeeBioForWeb(ByVal sSource As String, ByVal EmployeeId As Integer, ByVal EmployeeName As String, ByVal Password As String, ByVal Card As String, ByVal UserGroup As String, ByVal lstBio As ArrayList, ByRef PrimaryKey As String, ByVal Status As String, ByVal objErrorObj As ErrorObj, ByVal dvSlaves As DataView, ByVal DeviceCode As String, ByVal DeviceExpiryRule As String, ByVal DeviceExpiryStartDate As String, ByVal DeviceExpiryEndDate As String, ByVal FingerIndex As Integer)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub SaveEmployeePrivilege(ByVal EmployeeId As Integer, ByVal Privilege As String, ByVal objErrorObj As ErrorObj, ByVal sSource As String)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub SaveEmployeeBioData(ByVal sSource As String, ByVal EmployeeId As Integer, ByVal lstBio As List(Of BioDataBioTemplate), ByVal objErrorObj As ErrorObj, ByVal dvSlaves As DataView, ByVal DeviceCode As String)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub SaveEmployeeFace(ByVal sSource As String, ByVal EmployeeId As Integer, ByVal lstFace As List(Of BioDataBioTemplate), ByVal objErrorObj As ErrorObj, ByVal dvSlaves As DataView, ByVal DeviceCode As String)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub SaveEmployeeAndroidFace(ByVal sSource As String, ByVal EmployeeId As Integer, ByVal lstFace As List(Of BioDataBioTemplate), ByVal objErrorObj As ErrorObj, ByVal dvSlaves As DataView, ByVal DeviceCode As String)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub SaveEmployeeBioPic(ByVal sSource As String, ByVal EmployeeId As Integer, ByVal Content As String, ByVal objErrorObj As ErrorObj, ByVal dvSlaves As DataView, ByVal DeviceCode As String)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub AddDeviceCommand(ByVal SerialNumber As String, ByVal objDeviceCommand As DeviceCommand, ByVal CreationDate As String, ByVal ExecutionDate As String, ByVal objErrorObj As ErrorObj, ByVal sSource As String, ByVal Priority As Integer)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub UpdateAttendancePhoto(ByVal objDeviceLog As DeviceLogs, ByVal bytPhoto As Byte(), ByVal objErrorObj As ErrorObj, ByVal sSource As String)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub GetDeviceLogsToSendToClient(ByVal dsLogs As DataSet, ByVal MonthDate As String, ByVal sSource As String)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub UpdateDeviceLogUpdateFlag(ByVal DeviceLogId As String, ByVal MonthDate As String, ByVal sSource As String)
            Throw New NotImplementedException()
        End Sub

    End Class

End Namespace
