Imports System
Imports System.Web
Imports System.Web.SessionState
Imports System.Timers
Imports System.Data
Imports System.IO
Imports eBioServerLibrary.Data.Admin
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json
Imports System.Globalization
Imports System.Web.Caching
Imports eBioServerLibrary.Data.Common
Imports eBioServerLibrary.Manage
Imports eBioServerLibrary.Data.Master
Imports eBioServerLibrary.Utilities


Namespace ASP
Public Class global_asax
    Inherits System.Web.HttpApplication
    ''' <summary>
    ''' Shared settings object that both background loops refill from the store at the start of
    ''' every pass through GetMasterSettingsDetails. The device-log pass reads its licence limits
    ''' LDevices and LEmployees. The webhook pass reads its webhook URL, password and back-month
    ''' values. Both threads write into this same instance.
    ''' </summary>
    Public Shared ObjMasterSettings1 As New MasterSettings
    ''' <summary>
    ''' Runs once when the application starts. Passing 1 makes the timed cache entries expire after
    ''' one second. RegisterCacheEntry also starts both background processing loops on their own
    ''' threads, so device data keeps being processed without any page request.
    ''' </summary>
    Public Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Code that runs on application startup
        RegisterCacheEntry(1)
    End Sub

    ''' <summary>
    ''' Receives the message left by the last GetParallelDatabaseExportDetails call. It stays empty
    ''' when that lookup reported no error.
    ''' </summary>
    Private Shared ErrorMessage As String = ""
    ''' <summary>
    ''' Replaced before each device-log pass by GetParallelDatabaseExportDetails.
    ''' AddMonthwiseDeviceLogs then hands it to AddDeviceLogsForWebMonthwise, so it must be loaded
    ''' before any transaction row is imported.
    ''' </summary>
    Private Shared oParallelDatabaseDetails As ParallelDatabaseDetails
    Private Shared timer As System.Timers.Timer
    Private Shared timer1 As System.Timers.Timer
    ''' <summary>
    ''' Maps the raw C5 column value of a device log to the transaction-mode text sent in webhook
    ''' payloads. LoadVerificationMode replaces the whole dictionary reference instead of filling
    ''' this instance in place.
    ''' </summary>
    Private Shared dictVerifyMode As New Dictionary(Of String, String)
    Private Const eBioCacheItemKey As String = "eBioCacheItem"
    ''' <summary>
    ''' The delegates are kept in shared fields so the callbacks registered with the cache stay
    ''' reachable for as long as the cache entries live.
    ''' </summary>
    Shared OnCacheRemove As CacheItemRemovedCallback = Nothing
    Shared OnCacheRemoveWebHook As CacheItemRemovedCallback = Nothing
    ''' <summary>
    ''' Sets up two pairs of cache entries, one pair for device processing and one for the webhook.
    ''' In each pair, the timed entry carries the removal callback. The matching "…1" entry never
    ''' expires and acts as the run flag that the callback's loop polls. The method then starts both
    ''' loops right away on new threads. It always returns True.
    ''' </summary>
    Private Function RegisterCacheEntry(ByVal seconds As Integer) As Boolean

        OnCacheRemove = New CacheItemRemovedCallback(AddressOf CacheItemRemovedCallback)
        ' NotRemovable keeps the cache from evicting this entry under memory pressure, so it
        ' leaves the cache only when its absolute expiry passes, after the given number of
        ' seconds.
        System.Web.HttpRuntime.Cache.Insert("eBioService", seconds, Nothing, DateTime.Now.AddSeconds(seconds), Cache.NoSlidingExpiration, CacheItemPriority.NotRemovable, OnCacheRemove)

        'registering an non expiring cache element when the application start
        System.Web.HttpRuntime.Cache.Insert("eBioService1", seconds, Nothing, DateTime.MaxValue, Cache.NoSlidingExpiration, CacheItemPriority.NotRemovable, Nothing)

        ' Same pattern as the device entries, but the callback runs ProcessLogsForWebHook and
        ' polls "eBioServiceWebHook1" as its flag.
        OnCacheRemoveWebHook = New CacheItemRemovedCallback(AddressOf CacheItemRemovedCallbackWebHook)
        System.Web.HttpRuntime.Cache.Insert("eBioServiceWebHook", seconds, Nothing, DateTime.Now.AddSeconds(seconds), Cache.NoSlidingExpiration, CacheItemPriority.NotRemovable, OnCacheRemoveWebHook)
        System.Web.HttpRuntime.Cache.Insert("eBioServiceWebHook1", seconds, Nothing, DateTime.MaxValue, Cache.NoSlidingExpiration, CacheItemPriority.NotRemovable, Nothing)
        ' Each loop runs on a dedicated thread, so Application_Start returns at once while the
        ' loops block for the life of the application. The key, value and reason arguments only
        ' copy the cache callback signature, because the callbacks never read them.
        Call New System.Threading.Thread(Sub() CacheItemRemovedCallback("eBioService", seconds, CacheItemRemovedReason.Expired)).Start()
        Call New System.Threading.Thread(Sub() CacheItemRemovedCallbackWebHook("eBioServiceWebHook", seconds, CacheItemRemovedReason.Expired)).Start()
        Return True
    End Function
    ''' <summary>
    ''' Background loop for device data. It repeats ProcessDeviceLogs with a 100 ms pause for as
    ''' long as the "eBioService1" flag entry exists. Any exception in a pass is caught and dropped,
    ''' so one failing pass does not end the loop. A forced garbage collection that waits for
    ''' finalizers runs between passes.
    ''' </summary>
    Public Sub CacheItemRemovedCallback(key As String, value As [Object], reason As CacheItemRemovedReason)

        While Not IsNothing(System.Web.HttpRuntime.Cache("eBioService1"))
            Dim strWebConfigPath As String = ""
            Try
                ' The application base directory is the folder searched for Settings.txt and the
                ' place where the ErrorFiles folder is created.
                strWebConfigPath = AppDomain.CurrentDomain.BaseDirectory
                ProcessDeviceLogs(strWebConfigPath)
            Catch ex As Exception
            End Try
            GC.Collect()
            GC.WaitForPendingFinalizers()
            System.Threading.Thread.Sleep(100)
        End While
    End Sub

    ''' <summary>
    ''' Background loop for webhook delivery. It repeats ProcessLogsForWebHook every 100 ms while
    ''' "eBioServiceWebHook1" stays in the cache. As in the device loop, an exception from one pass
    ''' is caught so the next pass still runs.
    ''' </summary>
    Public Sub CacheItemRemovedCallbackWebHook(key As String, value As [Object], reason As CacheItemRemovedReason)

        While Not IsNothing(System.Web.HttpRuntime.Cache("eBioServiceWebHook1"))
            Dim strWebConfigPath As String = ""
            Try
                strWebConfigPath = AppDomain.CurrentDomain.BaseDirectory
                ProcessLogsForWebHook(strWebConfigPath)
            Catch ex As Exception
            End Try
            GC.Collect()
            GC.WaitForPendingFinalizers()
            System.Threading.Thread.Sleep(100)
        End While
    End Sub
    ''' <summary>
    ''' Fills a fresh dictionary from the settings source, then swaps the shared reference. A reader
    ''' on the other loop therefore sees either the previous map or the complete new one, never a
    ''' partly filled one.
    ''' </summary>
    Private Sub LoadVerificationMode(ByVal sSource As String)
        Dim dictLoaded As New Dictionary(Of String, String)
        ServiceManagement.GetVerificationMode(dictLoaded, sSource)
        dictVerifyMode = dictLoaded

    End Sub
    ''' <summary>
    ''' One pass over three queues of raw device uploads, in order: attendance transactions, user
    ''' and operation data, and attendance photos. Each row names its device. CheckDeviceExists
    ''' decides whether to import the row, mark the device "W-Error" and drop the row, or drop the
    ''' row for an unknown device. A row for a valid device is deleted only after its import
    ''' succeeds, so failed rows are tried again on the next pass. A row that throws is left
    ''' untouched.
    ''' </summary>
    Public Sub ProcessDeviceLogs(strWebFolderPath As Object)
        ' The ErrorFiles folder is created on demand, and its path is passed down to every import
        ' helper as DirPath.
        Dim strErrorFilePath = strWebFolderPath.ToString() & "\ErrorFiles"
        If Not Directory.Exists(strErrorFilePath) Then
            Directory.CreateDirectory(strErrorFilePath)
        End If
        Dim rgFiles As FileInfo()
        Dim objErrorObj As New ErrorObj
        ' strWebFolderPath is declared as Object, so it is converted to String implicitly here,
        ' which relies on Option Strict being off.
        Dim dirInfo As New DirectoryInfo(strWebFolderPath)

        Dim strDeviceInfoPath As String = ""
        ' strWebConfigPath ends up as the full path of Settings.txt in the folder, or stays ""
        ' when that file is missing. It is the sSource handed to every ServiceManagement call in
        ' this pass.
        rgFiles = dirInfo.GetFiles("*.txt")
        Dim file As FileInfo
        Dim dirDeviceInfo As DirectoryInfo
        Dim strWebConfigPath As String = ""
        For Each file In rgFiles
            If (file.Name = "Settings.txt") Then
                strWebConfigPath = file.FullName
            End If
        Next

        If (dirInfo.Exists) Then
            Dim ra As DirectoryInfo() = dirInfo.GetDirectories()
            For Each dirDeviceInfo In ra
                If (dirDeviceInfo.Name = "DeviceInfo") Then
                    strDeviceInfoPath = dirDeviceInfo.FullName
                End If
            Next
        End If
        ' The verification-mode map is reloaded on every pass, so changes in the source show up
        ' without a restart.
        LoadVerificationMode(strWebConfigPath)

        ' Licence limits and other settings are refreshed here, before the per-row limit checks
        ' further down read ObjMasterSettings1.
        MasterSettingsManagement.GetMasterSettingsDetails(ObjMasterSettings1, objErrorObj, False)
        ' Must run before the transaction loop, because AddMonthwiseDeviceLogs passes the shared
        ' parallel-database details to the import.
        GetParallelDatabaseExportDetails(strWebConfigPath)
        Try
            Dim dsDeviceLogs As DataSet
            Dim intCount As Integer
            Dim strSerialNumber As String
            Dim strTransactionStamp As String
            Dim strDeviceLogsString As String
            dsDeviceLogs = New DataSet()
            ServiceManagement.GetDeviceTransactionDump(dsDeviceLogs, strWebConfigPath)
            ' The per-row Try means one bad row only skips that row. If the dump returned no table
            ' at all, Tables(0) throws into the outer Catch and the whole transaction phase is
            ' skipped for this pass.
            For intCount = 0 To dsDeviceLogs.Tables(0).Rows.Count - 1
                Try
                    strSerialNumber = CType(dsDeviceLogs.Tables(0).Rows(intCount)("DeviceTransactionName"), String)
                    strDeviceLogsString = CType(dsDeviceLogs.Tables(0).Rows(intCount)("DeviceTransactionData"), String)
                    ' The transaction name is split on "_": part 1 is the transaction stamp and
                    ' part 2 is the device serial. For example, "T_581_ABC123" gives stamp "581"
                    ' and serial "ABC123". A name with fewer than three parts throws here, and the
                    ' row is left in the queue.
                    Dim SplitText() As String = strSerialNumber.Split("_")
                    strTransactionStamp = SplitText(1).ToString
                    Dim bDirtyHeader As Boolean = False

                    objErrorObj = New ErrorObj
                    Dim DeviceId As Integer = 0
                    Dim MasterId As Integer = 0
                    Dim FaceDeviceType As String = ""
                    Dim ValidActivatedDevice As Boolean = False
                    Dim ValidDevice As String = ""
                    ' CheckDeviceExists fills DeviceId, MasterId, FaceDeviceType and
                    ' ValidActivatedDevice through ByRef. It returns False for an unknown device
                    ' or a failed lookup.
                    If CheckDeviceExists(SplitText(2).ToString, DeviceId, strWebConfigPath, strErrorFilePath, MasterId, FaceDeviceType, ValidActivatedDevice) Then
                        If ValidActivatedDevice Then
                            ValidDevice = "Valid"
                            ' False means the licence limits blocked the import or the import
                            ' failed with something other than a primary key error. In both cases
                            ' the row stays queued for the next pass.
                            If (AddMonthwiseDeviceLogs(DeviceId, strDeviceLogsString, bDirtyHeader, False, SplitText(2).ToString, strWebConfigPath, strErrorFilePath, ObjMasterSettings1, MasterId)) Then
                                ' Whenever AddMonthwiseDeviceLogs returns True it has also set
                                ' bDirtyHeader to True, so the stamp is updated after every
                                ' successful import. A failed stamp update is ignored and does not
                                ' prevent the delete below.
                                If (bDirtyHeader) Then
                                    If (Not UpdateDeviceTransactionStamp(SplitText(2).ToString, strTransactionStamp, strWebConfigPath)) Then
                                    End If
                                End If
                                ' The queued row is removed only after its logs are stored, which
                                ' keeps a failed import from losing data.
                                ServiceManagement.DeleteTransaction(CInt(dsDeviceLogs.Tables(0).Rows(intCount)("DeviceTransactionId")), strWebConfigPath)
                            End If
                        Else
                            ' The device exists but did not pass the activation check. Its data is
                            ' discarded, and "W-Error" is recorded as its status below.
                            ValidDevice = "W-Error"
                            ServiceManagement.DeleteTransaction(CInt(dsDeviceLogs.Tables(0).Rows(intCount)("DeviceTransactionId")), strWebConfigPath)
                        End If
                        ' The status write has its own Try, so a failure here neither skips the
                        ' rest of the row nor undoes the delete above.
                        Try
                            ServiceManagement.UpdateDeviceValidActivationStaus(SplitText(2).ToString, ValidDevice, strWebConfigPath)
                        Catch ex As Exception
                        End Try
                    Else
                        ' Rows from serial numbers with no matching device, or whose lookup
                        ' reported an error, are dropped without any status update.
                        ServiceManagement.DeleteTransaction(CInt(dsDeviceLogs.Tables(0).Rows(intCount)("DeviceTransactionId")), strWebConfigPath)

                    End If
                    strDeviceLogsString = Nothing
                Catch ex As Exception
                End Try
            Next intCount
        Catch ex As Exception
        End Try
        ' Second phase: user, biometric and operation-log uploads. The licence counts are queried
        ' again for every row. When a limit is exceeded, operations are logged but not executed,
        ' and the row is kept.
        Try
            Dim dsDeviceOperationLogs As DataSet
            Dim intUserCount As Integer
            Dim strDeviceCommand As String
            Dim strDeviceCommandid As String
            dsDeviceOperationLogs = New DataSet
            ServiceManagement.GetDeviceUserDump(dsDeviceOperationLogs, strWebConfigPath)

            'Export Device Operations
            For intUserCount = 0 To dsDeviceOperationLogs.Tables(0).Rows.Count - 1
                Try

                    Dim DeviceCount As Integer = 0
                    Dim EmployeeCount As Integer = 0
                    Dim objErrorObjCount As New ErrorObj()
                    ' Current totals are read per row, so users or devices added earlier in the
                    ' same loop already count toward the limits.
                    ServiceManagement.getEmployeeAndDeviceCount(EmployeeCount, DeviceCount, objErrorObjCount, strWebConfigPath)
                    Dim MasterSettings_EmployeeCount As Integer = ObjMasterSettings1.LEmployees
                    Dim bdirtyUserTransfer As Boolean = False
                    ' Either count above its licence limit blocks execution unless DeviceCount is
                    ' 990 or more. For example, with LDevices 5, a count of 6 blocks it, while a
                    ' count of 995 lets execution go ahead.
                    If ((DeviceCount > ObjMasterSettings1.LDevices) Or (EmployeeCount > MasterSettings_EmployeeCount)) Then
                        If (DeviceCount >= 990) Then
                        Else
                            bdirtyUserTransfer = True
                        End If

                    End If

                    strDeviceCommandid = CType(dsDeviceOperationLogs.Tables(0).Rows(intUserCount)("DeviceUserName"), String)
                    strDeviceCommand = CType(dsDeviceOperationLogs.Tables(0).Rows(intUserCount)("DeviceUserData"), String)
                    ' Same "_" naming rule as transactions: part 1 is the operation stamp and part
                    ' 2 is the device serial.
                    Dim SplitText() As String = strDeviceCommandid.Split("_")
                    Dim strTransactionStamp = SplitText(1).ToString
                    Dim DeviceId As Integer = 0
                    Dim MasterId As Integer = 0
                    Dim FaceDeviceType As String = ""
                    Dim ValidActivatedDevice As Boolean = False
                    Dim ValidDevice As String = ""
                    If CheckDeviceExists(SplitText(2).ToString, DeviceId, strWebConfigPath, strErrorFilePath, MasterId, FaceDeviceType, ValidActivatedDevice) Then
                        If ValidActivatedDevice Then
                            ValidDevice = "Valid"
                            ' Operation-log lines are stored before the limit check, and the
                            ' result is ignored. Because a row that is not executed stays queued,
                            ' these lines are stored again on every later pass that reprocesses
                            ' it.
                            If Not AddDeviceOperationLogs(strDeviceCommand, SplitText(2).ToString, strWebConfigPath, strErrorFilePath) Then
                            End If
                            If (bdirtyUserTransfer = False) Then
                                ' ExecuteOperation stops at the first failing line. The row is
                                ' deleted only if every line succeeded, so lines that worked
                                ' before a failure are applied again when the row is retried.
                                If ExecuteOperation(SplitText(2).ToString, strDeviceCommand, strWebConfigPath, strErrorFilePath, DeviceId, MasterId, FaceDeviceType) Then
                                    ServiceManagement.DeleteUser(CInt(dsDeviceOperationLogs.Tables(0).Rows(intUserCount)("DeviceUserId")), strWebConfigPath)
                                End If
                            End If

                            objErrorObj = New ErrorObj()
                            ' The operation stamp is updated for every valid device, even when
                            ' execution was held back by the limits or failed.
                            If UpdateDeviceOpStamp(SplitText(2).ToString, strTransactionStamp, strWebConfigPath) Then
                            End If
                        Else
                            ValidDevice = "W-Error"
                            ServiceManagement.DeleteUser(CInt(dsDeviceOperationLogs.Tables(0).Rows(intUserCount)("DeviceUserId")), strWebConfigPath)
                        End If
                        Try
                            ServiceManagement.UpdateDeviceValidActivationStaus(SplitText(2).ToString, ValidDevice, strWebConfigPath)
                        Catch ex As Exception

                        End Try
                    Else
                        ServiceManagement.DeleteUser(CInt(dsDeviceOperationLogs.Tables(0).Rows(intUserCount)("DeviceUserId")), strWebConfigPath)
                    End If
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception

        End Try
        ' Third phase: attendance photos uploaded by devices, each stored as one binary blob that
        ' has a text header in front of the image bytes.
        Try
            Dim dsDeviceAttendancePhoto As DataSet
            Dim intCountAttendancePhoto As Integer
            Dim strAttendancePhotoString As String
            Dim strAttendancePhotoName As String
            dsDeviceAttendancePhoto = New DataSet
            ServiceManagement.GetAttendancePhotoDump(dsDeviceAttendancePhoto, strWebConfigPath)
            For intCountAttendancePhoto = 0 To dsDeviceAttendancePhoto.Tables(0).Rows.Count - 1
                Try
                    strAttendancePhotoName = CType(dsDeviceAttendancePhoto.Tables(0).Rows(intCountAttendancePhoto)("AttendancePhotoName"), String)
                    ' The blob is decoded as ASCII only so its header lines can be read as text.
                    ' The untouched byte array is passed on as well, so the image bytes can be cut
                    ' out of it.
                    Dim bytAttendancePhotoData() As Byte = CType(dsDeviceAttendancePhoto.Tables(0).Rows(intCountAttendancePhoto)("AttendancePhotoData"), Byte())
                    strAttendancePhotoString = System.Text.Encoding.ASCII.GetString(bytAttendancePhotoData)
                    ' Photo names are split on "_": part 0 holds "photostamp" plus the stamp, and
                    ' part 1 is the serial. Because the name is lower-cased first,
                    ' "PhotoStamp42_ABC" gives stamp "42" and serial "ABC".
                    Dim SplitText() As String = strAttendancePhotoName.Split("_")

                    Dim strPhotTransactionStamp = SplitText(0).ToString.ToLower.Replace("photostamp", "")
                    Dim DeviceId As Integer = 0
                    Dim MasterId As Integer = 0
                    Dim FaceDeviceType As String = ""
                    Dim ValidActivatedDevice As Boolean = False
                    Dim ValidDevice As String = ""
                    If CheckDeviceExists(SplitText(1).ToString, DeviceId, strWebConfigPath, strErrorFilePath, MasterId, FaceDeviceType, ValidActivatedDevice) Then
                        If ValidActivatedDevice Then
                            ValidDevice = "Valid"
                            ' AddAttendancePhoto returns True in several cases where nothing is
                            ' stored, such as a header that is not an upload command. The row is
                            ' deleted then as well.
                            If AddAttendancePhoto(SplitText(1).ToString, strAttendancePhotoString, strWebConfigPath, strErrorFilePath, bytAttendancePhotoData) Then
                                ServiceManagement.DeleteAttendancePhoto(CInt(dsDeviceAttendancePhoto.Tables(0).Rows(intCountAttendancePhoto)("AttendancePhotoId")), strWebConfigPath)
                            End If
                            objErrorObj = New ErrorObj()
                            ' The photo stamp is updated whether or not the photo itself was
                            ' stored.
                            If UpdateDeviceAttendancePhotoStamp(SplitText(1).ToString, strPhotTransactionStamp, strWebConfigPath) Then
                            End If
                        Else
                            ValidDevice = "W-Error"
                            ServiceManagement.DeleteAttendancePhoto(CInt(dsDeviceAttendancePhoto.Tables(0).Rows(intCountAttendancePhoto)("AttendancePhotoId")), strWebConfigPath)
                        End If
                        Try
                            ServiceManagement.UpdateDeviceValidActivationStaus(SplitText(1).ToString, ValidDevice, strWebConfigPath)
                        Catch ex As Exception

                        End Try
                    Else
                        ServiceManagement.DeleteAttendancePhoto(CInt(dsDeviceAttendancePhoto.Tables(0).Rows(intCountAttendancePhoto)("AttendancePhotoId")), strWebConfigPath)
                    End If
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception

        End Try
        dirInfo = Nothing
        rgFiles = Nothing
    End Sub

    ''' <summary>
    ''' Webhook delivery pass. It reads the webhook settings and walks month by month from
    ''' WebhookBackMonthProcess months ago up to the current month. Each pending log is posted as
    ''' JSON to WebhookURL, encrypted when a password is configured. A log is flagged as sent only
    ''' when the endpoint answers with Message "success" in any letter case, so a failed post is
    ''' retried on a later pass.
    ''' </summary>
    Public Sub ProcessLogsForWebHook(strWebFolderPath As Object)
        Dim strErrorFilePath = strWebFolderPath.ToString() & "\ErrorFiles"
        If Not Directory.Exists(strErrorFilePath) Then
            Directory.CreateDirectory(strErrorFilePath)
        End If
        Dim rgFiles As FileInfo()
        Dim objErrorObj As New ErrorObj
        Dim dirInfo As New DirectoryInfo(strWebFolderPath)

        Dim strDeviceInfoPath As String = ""
        rgFiles = dirInfo.GetFiles("*.txt")
        Dim file As FileInfo
        Dim dirDeviceInfo As DirectoryInfo
        Dim strWebConfigPath As String = ""
        For Each file In rgFiles
            If (file.Name = "Settings.txt") Then
                strWebConfigPath = file.FullName
            End If
        Next

        If (dirInfo.Exists) Then
            Dim ra As DirectoryInfo() = dirInfo.GetDirectories()
            For Each dirDeviceInfo In ra
                If (dirDeviceInfo.Name = "DeviceInfo") Then
                    strDeviceInfoPath = dirDeviceInfo.FullName
                End If
            Next
        End If
        ' Loads the current map from C5 values to mode text, which is used when TransactionMode is
        ' filled in below.
        LoadVerificationMode(strWebConfigPath)
        MasterSettingsManagement.GetMasterSettingsDetails(ObjMasterSettings1, objErrorObj, False)
        Try
            ' With a back-month value of 0, only the current month is processed.
            Dim backMonth As Integer = ObjMasterSettings1.WebhookBackMonthProcess
            Dim sPassword = ""
            ' The configured password is stored encrypted and is decrypted before use. When no
            ' password is set, payloads are sent as plain JSON.
            If (ObjMasterSettings1.WebhookEncryptionPassword <> "") Then
                sPassword = EncryptPassword.getDecryptedPassword(ObjMasterSettings1.WebhookEncryptionPassword)
            Else
                sPassword = ""
            End If

            Dim LogsFromDate = Now.AddMonths(-backMonth)
            Dim LogsToDate = Now

            ' Concatenating year and month gives text like "2-digit-less" month values such as
            ' year plus "-3". CDate reads that as the first day of the month. The later round trip
            ' through "yyyy-MM" keeps it on day one. For a run in mid-March with a back-month
            ' value of 2, the loop covers January, February and March.
            Dim forloopdate As Date = (CDate(LogsFromDate.Year & "-" & LogsFromDate.Month)).ToString("yyyy-MM")
            Dim lastdate As Date = (CDate(LogsToDate.Year & "-" & LogsToDate.Month)).ToString("yyyy-MM")

            ' The comparison is inclusive, so the current month is always processed, even when the
            ' back-month value is 0.
            While forloopdate <= lastdate

                Dim ds As DataSet = New DataSet()
                ' The month is passed as its first-day date in "yyyy-MM-dd" form, and the same
                ' string is used again when a log is flagged as sent.
                ServiceManagement.GetDeviceLogsToSendToClient(ds, forloopdate.ToString("yyyy-MM-dd"), strWebConfigPath)
                Try
                    If (ds.Tables(0).Rows.Count > 0) Then

                        For i = 0 To ds.Tables(0).Rows.Count - 1
                            Try

                                Dim deviceLogId As String = ds.Tables(0).Rows(i)("DeviceLogId").ToString()
                                Dim userId As String = ds.Tables(0).Rows(i)("UserId").ToString()
                                ' The log time is normalised to "yyyy-MM-dd HH:mm:ss" before it
                                ' goes into the payload.
                                Dim logdatestr As String = CDate(ds.Tables(0).Rows(i)("LogDate").ToString()).ToString("yyyy-MM-dd HH:mm:ss")
                                Dim SerialNumber As String = ds.Tables(0).Rows(i)("SerialNumber").ToString()
                                Dim TransMode = ""
                                Try
                                    ' A C5 value that is missing from dictVerifyMode throws
                                    ' KeyNotFoundException, which is caught here, and
                                    ' TransactionMode is then sent as an empty string.
                                    TransMode = dictVerifyMode(ds.Tables(0).Rows(i)("C5").ToString())
                                Catch ex As Exception

                                End Try

                                ' Direction mapping: a C1 value other than "out" gives "in". C1
                                ' "out" together with C4 "255" gives an empty direction. Any other
                                ' "out" row gives "out".
                                Dim Direction = "in"
                                If (ds.Tables(0).Rows(i)("C1").ToString() = "out") Then
                                    If (ds.Tables(0).Rows(i)("C4").ToString = "255") Then
                                        Direction = ""
                                    Else
                                        Direction = "out"
                                    End If
                                End If
                                Dim webHookURL = ObjMasterSettings1.WebhookURL
                                ' Doubled braces are escaped braces in String.Format. The
                                ' resulting field names match the properties of PostData.
                                Dim RawString = String.Format("{{""UserId"": ""{0}"", ""LogDateTime"": ""{1}"", ""SerialNumber"": ""{2}"",""TransactionMode"": ""{3}"",""Direction"": ""{4}""}}", userId, logdatestr, SerialNumber, TransMode, Direction)
                                Dim EncryptedString = ""
                                If (sPassword <> "") Then
                                    ' With encryption on, the body becomes a single-property
                                    ' object whose "data" value is the AES-encrypted form of the
                                    ' plain JSON.
                                    EncryptedString = String.Format("{{""data"": ""{0}"" }}", Encryption64.AESEncryptString(sPassword, RawString))
                                Else
                                    EncryptedString = RawString
                                End If


                                If (EncryptedString <> "") Then

                                    ' These ServicePointManager settings are process-wide. Setting
                                    ' them here forces TLS 1.2 for every outgoing request the
                                    ' application makes from then on, not only for webhooks.
                                    ServicePointManager.Expect100Continue = True
                                    ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                                    Try
                                        Dim url As String = webHookURL
                                        ' A separate HTTP POST is made for each log row, so a
                                        ' month with many pending logs means many round trips in
                                        ' one pass.
                                        Dim httpRequest As HttpWebRequest = CType(HttpWebRequest.Create(url), HttpWebRequest)
                                        httpRequest.Method = "POST"
                                        httpRequest.ContentType = "application/json"

                                        ' The request body has to be fully written and the stream
                                        ' closed before GetResponse is called. That is why the
                                        ' writer is closed inside the Using before the response is
                                        ' read.
                                        Using streamWriter As StreamWriter = New StreamWriter(httpRequest.GetRequestStream())
                                            streamWriter.Write(EncryptedString)
                                            streamWriter.Flush()
                                            streamWriter.Close()

                                            ' GetResponse throws WebException for error status
                                            ' codes. That is caught below, and the log stays
                                            ' unflagged for the next pass.
                                            Dim httpResponse As HttpWebResponse = CType(httpRequest.GetResponse(), HttpWebResponse)

                                            Using streamReader As StreamReader = New StreamReader(httpResponse.GetResponseStream())
                                                Dim responseText As String = streamReader.ReadToEnd()
                                                ' Only the Message property is examined. A response
                                                ' body without Message leaves it Nothing, so ToLower
                                                ' throws, and the log stays unsent.
                                                Dim status = JsonConvert.DeserializeObject(Of ResponseStatus)(responseText)
                                                If (status.Message.ToLower() = "success") Then
                                                    ' The month's first-day date is passed along with
                                                    ' the log id when the row is marked as delivered.
                                                    ServiceManagement.UpdateDeviceLogUpdateFlag(deviceLogId, forloopdate.ToString("yyyy-MM-dd"), strWebConfigPath)
                                                End If

                                            End Using
                                        End Using
                                    Catch ex As Exception

                                    End Try

                                End If
                            Catch ex As Exception

                            End Try
                        Next
                    End If
                Catch ex As Exception
                End Try

                ' Moves to the first day of the next month. An exception from one month's fetch is
                ' caught inside, so later months are still processed.
                forloopdate = forloopdate.AddMonths(1)
            End While
        Catch ex As Exception

        End Try

        dirInfo = Nothing
        rgFiles = Nothing
    End Sub

    ''' <summary>
    ''' Success is judged only by the ErrorObj message that the store call fills in: an empty
    ''' message means True.
    ''' </summary>
    Public Function UpdateDeviceTransactionStamp(SerialNumber As String, TransactionStamp As String, ByVal sSource As String) As Boolean
        Dim objErrorObj As New ErrorObj
        ServiceManagement.UpdateDeviceTransactionStampBySerialNumber(SerialNumber, TransactionStamp, objErrorObj, sSource)
        If objErrorObj.Message <> "" Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns True when a device with this serial exists and the lookup reported no error.
    ''' ValidActivatedDevice is then set as follows. If SerialNumberFromDB equals the code from
    ''' GetActualDeviceActivationCode, the device is valid. If they differ, the activation web
    ''' service is asked. A non-empty answer leaves the device invalid, while an empty answer, an
    ''' exception or a timeout makes it valid.
    ''' </summary>
    Public Function CheckDeviceExists(SerialNumber As String, ByRef DeviceId As Integer, ByVal sSource As String, ByVal DirPath As String, ByRef MasterId As Integer, ByRef FaceDeviceType As String, ByRef ValidActivatedDevice As Boolean) As Boolean
        Dim objErrorObj As ErrorObj
        objErrorObj = New ErrorObj()
        ' Resetting DeviceId means 0 reliably signals "not found" after the lookup, whatever the
        ' caller passed in.
        DeviceId = 0

        Dim SerialNumberFromDB As String = ""
        Dim DeviceActivationCodeFromDB As String = ""
        ValidActivatedDevice = False
        ServiceManagement.GetDeviceIdBySerialNumber(SerialNumber, DeviceId, objErrorObj, sSource, MasterId, FaceDeviceType, SerialNumberFromDB)
        ' A lookup error returns False, which callers handle exactly like an unknown device by
        ' deleting the queued row.
        If (objErrorObj.Message <> "") Then
            Return False
        End If
        If DeviceId <> 0 Then
            Dim strResult As String = ""
            Dim objData As DataTable
            objData = New DataTable("SourceTableName")
            ' Builds the metadata table that is sent to the activation service, from the serial
            ' and the shared master settings.
            DeviceManagement.CreateMetaDatatableForDeviceActivationService(objData, SerialNumber, ObjMasterSettings1)

            ServiceManagement.GetActualDeviceActivationCode(SerialNumber, DeviceActivationCodeFromDB)
            If SerialNumberFromDB <> DeviceActivationCodeFromDB Then
                Try
                    Dim objActivationWebService = New DeviceActivationReference.DeviceActivationCodeWebService()
                    ' Timeout is in milliseconds, so the service call gives up after ten seconds.
                    ' The exception that follows lands in the Catch below, where it counts as an
                    ' empty result.
                    objActivationWebService.Timeout = 10000
                    strResult = objActivationWebService.CheckForDeviceActivationCode(objData, SerialNumberFromDB)

                    If (SerialNumberFromDB <> "") Then
                        objErrorObj = New ErrorObj()
                        ' The value returned by the first lookup is written back to the device
                        ' row. DeviceActivationCodeFromDB is not reloaded, so the comparison below
                        ' still uses the old value in this pass.
                        DeviceManagement.UpdateDeviceActivationCodeBySerialNumber(DeviceId, SerialNumberFromDB, objErrorObj)
                    End If
                Catch ex As Exception
                    strResult = ""
                End Try
            Else
                strResult = "Already exists in DB"
            End If
            ' In this branch the two values can only be equal on the "Already exists in DB" path.
            ' A non-empty answer from the service therefore leaves the device invalid.
            If strResult <> "" Then
                If SerialNumberFromDB = DeviceActivationCodeFromDB Then
                    ValidActivatedDevice = True
                End If
            Else
                ValidActivatedDevice = True
            End If
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Imports one device's transaction text into month-based log storage after a licence check. It
    ''' returns False without importing when counts exceed the limits and DeviceCount is below 990.
    ''' A primary key error counts as success, because those logs are already stored. isDirty ends
    ''' True on every True return.
    ''' </summary>
    Public Function AddMonthwiseDeviceLogs(DeviceId As Integer, strData As String, ByRef isDirty As Boolean, ByRef IsErrorOccured As Boolean, SerialNo As String, ByVal sSource As String, ByVal DirPath As String, objMasterSettings As MasterSettings, MasterId As Integer) As Boolean
        Dim objErrorObj As New ErrorObj()
        Dim DeviceCount As Integer = 0
        Dim EmployeeCount As Integer = 0
        Dim objErrorObjDevice As ErrorObj

        objErrorObjDevice = New ErrorObj()
        Dim bdirtyDevice = False
        ServiceManagement.getEmployeeAndDeviceCount(EmployeeCount, DeviceCount, objErrorObjDevice, sSource)
        Dim MasterSettings_EmployeeCount As Integer = objMasterSettings.LEmployees
        If ((DeviceCount > objMasterSettings.LDevices) Or (EmployeeCount > MasterSettings_EmployeeCount)) Then
            ' When DeviceCount is 990 or more, the limit check is skipped and the import goes
            ' ahead, so bdirtyDevice stays False.
            If (DeviceCount >= 990) Then
            Else
                bdirtyDevice = True
                Return False
            End If
        End If

        If (bdirtyDevice = False) Then
            ServiceManagement.AddDeviceLogsForWebMonthwise(DeviceId, strData, isDirty, objErrorObj, oParallelDatabaseDetails, sSource, SerialNo, objMasterSettings, EmployeeCount, DeviceCount, MasterId)
            ' Whatever the import call wrote into isDirty is overwritten here. Only the error
            ' branch below can turn it back to False.
            isDirty = True
            If (objErrorObj.Message <> "") Then
                ' Only ErrorOccured's Boolean result is produced, and that result is not used
                ' here. The decision is made by the PRIMARY KEY test that follows.
                ErrorOccured(objErrorObj, strData, SerialNo, sSource, "AddMonthwiseDeviceLogs", DirPath)
                ' A primary key violation means the rows were already stored, for example from an
                ' earlier pass whose delete did not happen. Treating it as success lets the queued
                ' row be removed.
                If (objErrorObj.Message.Contains("PRIMARY KEY")) Then
                Else
                    isDirty = False
                    Return False
                End If
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Decides whether an error should stop the caller, using only the message text. A primary key
    ''' error gives False, any other non-empty message gives True, and an empty message gives False.
    ''' The other parameters do not affect the result.
    ''' </summary>
    Public Function ErrorOccured(objErrorObj As ErrorObj, StrData As String, SerialNo As String, sSource As String, FunName As String, DirPath As String) As Boolean
        If (objErrorObj.Message.Contains("PRIMARY KEY")) Then
            Return False
        ElseIf (objErrorObj.Message <> "") Then

            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Same success rule as UpdateDeviceTransactionStamp, applied to the operation stamp.
    ''' </summary>
    Public Function UpdateDeviceOpStamp(SerialNumber As String, OpStamp As String, ByVal sSource As String) As Boolean
        Dim objErrorObj As New ErrorObj
        ServiceManagement.UpdateDeviceOpStampBySerialNumber(SerialNumber, OpStamp, objErrorObj, sSource)
        If objErrorObj.Message <> "" Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Dispatches each line of a user/operation upload to a handler chosen by its first
    ''' tab-separated field, and stops with False at the first handler failure. Split receives
    ''' vbCrLf converted to a single Char, its first character CR, so every piece after the first
    ''' still starts with LF. For "A" LF "B" LF, the pieces are "A", LF "B" and a lone LF. The loop
    ''' stops at Length - 2, so the piece after the last break is never handled.
    ''' </summary>
    Public Function ExecuteOperation(SerialNumber As String, strData As String, ByVal sSource As String, ByVal DirPath As String, DeviceId As String, MasterId As String, FaceDeviceType As String) As Boolean
        Dim intRow As Integer
        Dim strRows() As String
        Dim strCmd() As String
        strData = strData.Replace(ControlChars.Lf, vbCrLf)
        strRows = strData.Split(vbCrLf)
        For intRow = 0 To strRows.Length - 2
            strCmd = strRows(intRow).Split(vbTab)
            ' Contains is used instead of StartsWith because pieces may start with LF. "USERPIC
            ' PIN" does not contain "USER PIN", so picture lines are not caught by this first
            ' test.
            If strCmd(0).Contains("USER PIN") Then
                If Not AddUsers(SerialNumber, strRows(intRow), sSource, DirPath, DeviceId, MasterId) Then
                    Return False
                End If
            ElseIf strCmd(0).Contains("FP PIN") Then
                If Not AddUserFPs(SerialNumber, strRows(intRow), sSource, DirPath, DeviceId, MasterId) Then
                    Return False
                End If
            Else
                ' Lines containing "OPLOG 9" are skipped here. AddDeviceOperationLogs, called
                ' earlier, stores operation-log lines.
                If strCmd(0).Contains("OPLOG 9") Then
                    Continue For
                ElseIf strCmd(0).Contains("OPLOG 13") Then
                    If Not DeleteAllUsers() Then
                        Return False
                    End If
                ElseIf strCmd(0).Contains("BIODATA Pin") Then
                    If Not AddUserBiodata(SerialNumber, strRows(intRow), sSource, DirPath, DeviceId, MasterId, FaceDeviceType) Then
                        Return False
                    End If
                ElseIf strCmd(0).Contains("FACE PIN") Then
                    If Not AddUserFaces(SerialNumber, strRows(intRow), sSource, DirPath, DeviceId, MasterId) Then
                        Return False
                    End If
                ElseIf strCmd(0).Contains("BIOPHOTO PIN") Then
                    ' BIOPHOTO lines go to AddUserFaces as well, which has a separate branch for
                    ' them.
                    If Not AddUserFaces(SerialNumber, strRows(intRow), sSource, DirPath, DeviceId, MasterId) Then
                        Return False
                    End If
                ElseIf strCmd(0).Contains("USERPIC PIN") Then
                    If Not AddUserPic(SerialNumber, strRows(intRow), sSource, DirPath, DeviceId, MasterId) Then
                        Return False
                    End If
                End If
            End If
        Next
        Return True
    End Function
    Public Function DeleteAllUsers() As Boolean
        Dim objErrorObj As New ErrorObj
        Return True
    End Function
    ''' <summary>
    ''' Handles a "USER PIN" line. It reads the tab-separated Name, Passwd, Card, Grp, Pri and
    ''' expiry fields. It resolves or creates the employee id for the PIN, links the employee to
    ''' this device and saves the details. If the device has a list of linked devices, it queues an
    ''' add-user command for each of them. It stops with False at the first error that ErrorOccured
    ''' reports, or at any exception.
    ''' </summary>
    Public Function AddUsers(SerialNo As String, strData As String, ByVal sSource As String, ByVal DirPath As String, DeviceId As String, MasterId As String) As Boolean
        Dim objErrorObj As New ErrorObj()
        Dim strPassword As String = ""
        Dim strPrivilege As String = "0"
        Dim strCard As String = ""
        Dim strUserGroup As String = ""
        Dim strPrimaryKey As String = ""
        Dim strStatus = "9"
        Dim lst As New ArrayList()
        Dim strSplitChars() As String
        Dim nDirtycount As Integer
        strData = strData.Replace(ControlChars.Lf, vbCrLf)
        strSplitChars = strData.Split(vbCrLf)
        Dim cur = New DataView
        ' MasterId arrives as a String and is compared with 1 through implicit conversion. Only
        ' then is cur filled with the device list. Otherwise it stays empty, and no commands are
        ' queued to other devices.
        If MasterId = 1 Then
            ServiceManagement.GetSlaveDeviceListByMaster(cur, DeviceId, objErrorObj, sSource)
        End If

        Try
            For nDirtycount = 0 To strSplitChars.Length - 1
                ' Splitting on "=" makes element 0 the text before the first "=", such as "USER
                ' PIN", which is enough to recognise the line type.
                Dim commandstring = strSplitChars(nDirtycount).Split("=")

                If commandstring(0).Contains("USER PIN") Then
                    strSplitChars(nDirtycount) = strSplitChars(nDirtycount).Replace(vbTab, Chr(9))
                    Dim singleuserdetailStr = strSplitChars(nDirtycount).Split(Chr(9))
                    Dim t_mCurrentEmployee As New Employee
                    objErrorObj = New ErrorObj()
                    ' Field 0 is "USER PIN=<pin>" and field 1 is "Name=<name>". The LF that may
                    ' remain from the CR split is stripped before trimming.
                    t_mCurrentEmployee.DeviceCode = singleuserdetailStr(0).Replace("USER PIN=", "")
                    t_mCurrentEmployee.DeviceCode = Trim(t_mCurrentEmployee.DeviceCode.Replace(Chr(10), ""))
                    t_mCurrentEmployee.EmployeeName = Trim(singleuserdetailStr(1).Replace("Name=", ""))

                    strCard = ""
                    strUserGroup = 0
                    Dim j = 0
                    Try
                        ' Fields are matched by key, not by position. "ViceCard=" is tested before
                        ' "Card=" because it also contains "Card=". Without that order, a ViceCard
                        ' value would overwrite the card number.
                        For j = 0 To singleuserdetailStr.Length - 1
                            Dim strpasswd = singleuserdetailStr(j)

                            If strpasswd.Contains("Passwd=") Then
                                strPassword = strpasswd.Replace("Passwd=", "")
                            ElseIf strpasswd.Contains("ViceCard=") Then
                            ElseIf strpasswd.Contains("Card=") Then
                                strCard = strpasswd.Replace("Card=", "")
                            ElseIf strpasswd.Contains("Grp=") Then
                                strUserGroup = strpasswd.Replace("Grp=", "")
                            ElseIf strpasswd.Contains("Pri=") Then
                                strPrivilege = strpasswd.Replace("Pri=", "")
                            End If
                        Next
                    Catch ex As Exception

                    End Try
                    t_mCurrentEmployee.DeviceExpiryRule = 0
                    t_mCurrentEmployee.DeviceExpirySartDate = ""
                    t_mCurrentEmployee.DeviceExpiryEndDate = ""
                    Try

                        ' Expiry uses fixed positions 9 to 11. With fewer fields, the index error
                        ' is caught and the defaults set above remain: rule 0 and empty dates.
                        ' Only rule 1 reads the start and end dates; any other value is forced to
                        ' 0.
                        t_mCurrentEmployee.DeviceExpiryRule = Trim(singleuserdetailStr(9).Replace("Expires=", ""))
                        If (t_mCurrentEmployee.DeviceExpiryRule = 1) Then
                            t_mCurrentEmployee.DeviceExpirySartDate = Trim(singleuserdetailStr(10).Replace("StartDatetime=", ""))
                            t_mCurrentEmployee.DeviceExpiryEndDate = Trim(singleuserdetailStr(11).Replace("EndDatetime=", ""))
                        Else
                            t_mCurrentEmployee.DeviceExpiryRule = 0
                        End If
                    Catch ex As Exception

                    End Try
                    Dim PrimaryKey As Integer = 0

                    ' The Pri text is converted to Integer implicitly. A non-numeric value throws,
                    ' and the outer Catch returns False.
                    Dim intPrivilege As Integer = strPrivilege
                    Dim ActualPrivilege As Integer = strPrivilege
                    ' ActualPrivilege is passed into the lookup. When it differs from the device's
                    ' Pri value after the call, the device value is saved below and is also the
                    ' privilege sent to linked devices.
                    ServiceManagement.getEmployeeIdbyDeviceCodeForWeb(sSource, t_mCurrentEmployee.DeviceCode, 1, PrimaryKey, objErrorObj, ActualPrivilege, DeviceId, MasterId, "", 0)
                    objErrorObj = New ErrorObj()
                    ServiceManagement.InsertToDeviceUsers(sSource, DeviceId, PrimaryKey, strUserGroup, objErrorObj)
                    objErrorObj = New ErrorObj()
                    ServiceManagement.SaveEmployeeBioForWeb(sSource, PrimaryKey, t_mCurrentEmployee.EmployeeName, strPassword, strCard, strUserGroup, lst, strPrimaryKey, strStatus, objErrorObj, cur, t_mCurrentEmployee.DeviceCode, t_mCurrentEmployee.DeviceExpiryRule.ToString(), t_mCurrentEmployee.DeviceExpirySartDate, t_mCurrentEmployee.DeviceExpiryEndDate, -1)

                    Dim iNewPrevilege As Integer = ActualPrivilege
                    If (intPrivilege <> ActualPrivilege) Then
                        strPrivilege = CStr(intPrivilege)
                        iNewPrevilege = intPrivilege
                        ServiceManagement.SaveEmployeePrivilege(PrimaryKey, strPrivilege, objErrorObj, sSource)
                    End If
                    ' Forwarding needs both a resolved employee (PrimaryKey above 0) and at least
                    ' one linked device. A failure while queuing is caught and does not fail the
                    ' line.
                    If (PrimaryKey > 0) Then
                        Try
                            If (cur.Count > 0) Then
                                ExecuteDeviceCommands_AddUser(t_mCurrentEmployee.DeviceCode, t_mCurrentEmployee.EmployeeName, iNewPrevilege, strPassword, strCard, strUserGroup, cur, sSource, t_mCurrentEmployee.DeviceExpiryRule.ToString(), t_mCurrentEmployee.DeviceExpirySartDate, t_mCurrentEmployee.DeviceExpiryEndDate)
                            End If
                        Catch ex As Exception

                        End Try
                    End If
                    ' Primary key errors are tolerated, and any other error stops the whole upload
                    ' with False.
                    If ErrorOccured(objErrorObj, strSplitChars(nDirtycount) & "/" & strData, SerialNo, sSource, "AddUsers", DirPath) Then
                        Return False
                    End If
                End If
            Next
        Catch ex As Exception
            ' The error message gets the method name as a prefix. nDirtycount still points at the
            ' failing line, so that line is reported along with the whole upload.
            objErrorObj = New ErrorObj
            objErrorObj.Message = "AddUser: " & ex.Message
            ErrorOccured(objErrorObj, strSplitChars(nDirtycount) & "/" & strData, SerialNo, sSource, "AddUsers", DirPath)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Queues one "DATA USER" command per device row in objdataview, carrying PIN, name, privilege,
    ''' password, card, group and expiry. Each command is addressed to that row's SerialNumber. It
    ''' always returns True. Rows with an empty serial are skipped.
    ''' </summary>
    Public Function ExecuteDeviceCommands_AddUser(UserPin As String, UserName As String, Privilege As String, Password As String, Card As String, UserGroup As String, ByVal objdataview As DataView, ByVal sSource As String, ByVal DeviceExpiryRule As String, ByVal DeviceExpiryStartDate As String, ByVal DeviceExpiryEndDate As String) As Boolean
        Dim strSource As String = sSource
        Dim strNow As String
        Dim strExpiryDate As String
        Dim objErrorObj As ErrorObj
        For Each drv As DataRowView In objdataview
            Dim oc As New DeviceCommand

            Dim CardNo As String = ""
            If Card <> "" Then
                ' The pattern matches as soon as any letter or digit appears anywhere in Card, and
                ' such a card number is copied unchanged.
                If System.Text.RegularExpressions.Regex.IsMatch(Card, "[a-zA-Z0-9]") Then
                    CardNo = Card
                Else
                    CommonFunctions.ConvertToHex(CInt(Card), CardNo)
                End If
            End If

            oc.DeviceCommand = "C:UniqueId:DATA USER PIN=" & UserPin & vbTab & "Name=" & UserName & vbTab & "Pri=" & Privilege & vbTab & "Passwd=" & Password & vbTab & "Card=" & CardNo & vbTab & "Grp=" & UserGroup & vbTab & "Verify=0"

            Try
                ' A non-zero rule adds both dates in "yyyy-MM-dd" form. If either date does not
                ' parse, the exception is caught, and the command goes out without any Expires
                ' field.
                If (DeviceExpiryRule <> "0") Then
                    oc.DeviceCommand = oc.DeviceCommand & vbTab & "Expires=" & DeviceExpiryRule & vbTab & "StartDatetime=" & CDate(DeviceExpiryStartDate).ToString("yyyy-MM-dd") & vbTab & "EndDatetime=" & CDate(DeviceExpiryEndDate).ToString("yyyy-MM-dd")
                Else
                    oc.DeviceCommand = oc.DeviceCommand & vbTab & "Expires=" & DeviceExpiryRule
                End If
            Catch ex As Exception

            End Try
            ' The command text ends with a single LF. A fixed expiry string and the current time
            ' to the minute are passed with it to AddDeviceCommand.
            oc.DeviceCommand = oc.DeviceCommand & vbLf
            oc.Type = "Add User"
            strExpiryDate = "1900-01-01"
            strNow = Now.ToString("yyyy-MM-dd HH:mm")
            oc.Title = oc.Type & " " & UserPin
            objErrorObj = New ErrorObj()
            Dim sDeviceSerialNumber As String = CStr(drv("SerialNumber"))
            If sDeviceSerialNumber <> "" Then
                ServiceManagement.AddDeviceCommand(sDeviceSerialNumber, oc, strNow, strExpiryDate, objErrorObj, strSource, 0)
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Handles "FP PIN" fingerprint lines, with fields at fixed positions: 0 PIN, 1 FID, 2 Size, 4
    ''' TMP. Each line's single template is saved with FID as its index, through the same
    ''' SaveEmployeeBioForWeb call used for users, with an empty name and expiry rule "-1".
    ''' </summary>
    Public Function AddUserFPs(SerialNo As String, strData As String, ByVal sSource As String, ByVal DirPath As String, DeviceId As String, MasterId As String) As Boolean
        Dim objErrorObj As New ErrorObj()
        Dim strPassword As String = ""
        Dim strPrivilege As String = "0"
        Dim strCard As String = ""
        Dim intUserGroup As Integer = 0
        Dim strPrimaryKey As String = ""
        Dim strStatus = "9"
        Dim strBioData As String = ""
        Dim intTemplateSize As Integer = 0
        Dim strFingerPrintIndex As String = ""
        Dim arrListBioData As ArrayList
        Dim strSplitChars() As String
        Dim nDirtycount As Integer
        strData = strData.Replace(ControlChars.Lf, vbCrLf)
        strSplitChars = strData.Split(vbCrLf)
        Dim cur = New DataView
        If MasterId = 1 Then
            ServiceManagement.GetSlaveDeviceListByMaster(cur, DeviceId, objErrorObj, sSource)
        End If
        Try
            For nDirtycount = 0 To strSplitChars.Length - 1
                Dim commandstring = strSplitChars(nDirtycount).Split("=")
                If commandstring(0).Contains("FP PIN") Then
                    arrListBioData = New ArrayList()
                    Dim t_mCurrentEmployee As New Employee
                    objErrorObj = New ErrorObj()

                    strSplitChars(nDirtycount) = strSplitChars(nDirtycount).Replace(vbTab, Chr(9))
                    Dim singleuserdetailStr = strSplitChars(nDirtycount).Split(Chr(9))
                    t_mCurrentEmployee.DeviceCode = singleuserdetailStr(0).Replace("FP PIN=", "")
                    t_mCurrentEmployee.DeviceCode = Trim(t_mCurrentEmployee.DeviceCode.Replace(Chr(10), ""))

                    strFingerPrintIndex = singleuserdetailStr(1).Replace("FID=", "")
                    ' A non-numeric Size throws and ends the method through the Catch with False.
                    ' The size only chooses the status passed to the save call.
                    intTemplateSize = CInt(singleuserdetailStr(2).Replace("Size=", ""))
                    ' Sizes below 700 give status "9", and larger ones give "10". For example,
                    ' Size=512 gives "9" and Size=1200 gives "10".
                    If (intTemplateSize < 700) Then
                        strStatus = "9"
                    Else
                        strStatus = "10"
                    End If
                    strBioData = singleuserdetailStr(4).Replace("TMP=", "")
                    arrListBioData.Add(strBioData)

                    Dim PrimaryKey As Integer = 0

                    Dim intPrivilege As Integer = strPrivilege
                    ServiceManagement.getEmployeeIdbyDeviceCodeForWeb(sSource, t_mCurrentEmployee.DeviceCode, 1, PrimaryKey, objErrorObj, intPrivilege, DeviceId, MasterId, "", 0)
                    ' Add Biodata to userbio
                    objErrorObj = New ErrorObj()

                    ServiceManagement.SaveEmployeeBioForWeb(sSource, PrimaryKey, "", strPassword, strCard, intUserGroup, arrListBioData, strPrimaryKey, strStatus, objErrorObj, cur, t_mCurrentEmployee.DeviceCode, "-1", "", "", CInt(strFingerPrintIndex))
                    If ErrorOccured(objErrorObj, strSplitChars(nDirtycount) & "/" & strData, SerialNo, sSource, "AddUserFPs", DirPath) Then
                        Return False
                    End If
                End If
            Next
        Catch ex As Exception
            objErrorObj = New ErrorObj
            objErrorObj.Message = "AddUserFPs: " & ex.Message
            ErrorOccured(objErrorObj, strSplitChars(nDirtycount) & "/" & strData, SerialNo, sSource, "AddUserFPs", DirPath)
            Return False
        End Try
        Return True
    End Function
    Public Function DeleteUsersByUserpin(SerialNo As String, strData As String, ByVal sSource As String, ByVal DirPath As String, DeviceId As String, MasterId As String) As Boolean

        Dim strCmd As String
        Dim strSplitChars() As String
        strData = strData.Replace(ControlChars.Lf, vbCrLf)
        strSplitChars = strData.Split(vbCrLf)
        For Each strCmd In strSplitChars
            Dim commandstring = strCmd.Split(Chr(9))
            If commandstring(0) <> "" Then
                Dim objErrorObj As New ErrorObj
                Dim strUserId = Trim(commandstring(3))

                Dim userunqid As Integer = 0
                objErrorObj = New ErrorObj()
                If ErrorOccured(objErrorObj, strCmd & "/" & strData, SerialNo, sSource, "DeleteUsersByUserpin", DirPath) Then
                    Return False
                End If
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Stores face templates. "FACE PIN" lines use fields 1 FID, 2 SIZE and 4 TMP and are saved
    ''' with SaveEmployeeFace. "BIOPHOTO PIN" lines use a fixed index, field 3 Size and field 4
    ''' Content, and are saved with SaveEmployeeAndroidFace. In both cases the template text is
    ''' encrypted with Encryption64.Encrypt and the literal key before saving, and the size chooses
    ''' Version "9" or "10" by the 700 threshold.
    ''' </summary>
    Public Function AddUserFaces(SerialNo As String, strData As String, ByVal sSource As String, ByVal DirPath As String, DeviceId As String, MasterId As String) As Boolean
        Dim objErrorObj As New ErrorObj()
        Dim strPassword As String = ""
        Dim strPrivilege As String = "0"
        Dim strCard As String = ""
        Dim intUserGroup As Integer = 0
        Dim strPrimaryKey As String = ""
        Dim strStatus = "9"
        Dim strBioData As String = ""
        Dim intTemplateSize As Integer = 0
        Dim arrListBioData As ArrayList = Nothing
        Dim strFingerPrintIndex As String = ""
        Dim strSplitChars() As String
        Dim nDirtycount As Integer


        strData = strData.Replace(ControlChars.Lf, vbCrLf)
        strSplitChars = strData.Split(vbCrLf)
        Dim cur = New DataView
        If MasterId = 1 Then
            ServiceManagement.GetSlaveDeviceListByMaster(cur, DeviceId, objErrorObj, sSource)
        End If
        Try
            For nDirtycount = 0 To strSplitChars.Length - 1
                Dim commandstring = strSplitChars(nDirtycount).Split("=")
                If commandstring(0).Contains("FACE PIN") Then
                    Dim arrListFaceData As New List(Of BioDataBioTemplate)
                    Dim t_mFaceData As New BioDataBioTemplate
                    Dim t_mCurrentEmployee As New Employee
                    objErrorObj = New ErrorObj()


                    strSplitChars(nDirtycount) = strSplitChars(nDirtycount).Replace(vbTab, Chr(9))
                    Dim singleuserdetailStr = strSplitChars(nDirtycount).Split(Chr(9))
                    t_mCurrentEmployee.DeviceCode = singleuserdetailStr(0).Replace("FACE PIN=", "")
                    t_mCurrentEmployee.DeviceCode = Trim(t_mCurrentEmployee.DeviceCode.Replace(Chr(10), ""))

                    strFingerPrintIndex = singleuserdetailStr(1).Replace("FID=", "")

                    Try
                        ' The key is matched in upper case as "SIZE=". If the text cannot be
                        ' converted, 1648 is used instead, which gives Version "10".
                        intTemplateSize = CInt(singleuserdetailStr(2).Replace("SIZE=", ""))
                    Catch ex As Exception
                        intTemplateSize = 1648
                    End Try
                    If (intTemplateSize < 700) Then
                        strStatus = "9"
                    Else
                        strStatus = "10"
                    End If
                    strBioData = singleuserdetailStr(4).Replace("TMP=", "")
                    ' Only the encrypted form is stored in BiodataTemplate. Anything that later
                    ' reads it back must decrypt it with the same key.
                    Dim strBio = Encryption64.Encrypt(strBioData, "YOUR_ENCRYPTION_KEY")

                    t_mFaceData.Biotype = "Face"
                    t_mFaceData.Version = strStatus
                    t_mFaceData.BiodataIndex = CInt(strFingerPrintIndex)
                    t_mFaceData.BiodataTemplate = strBio
                    arrListFaceData.Add(t_mFaceData)
                    Dim PrimaryKey As Integer = 0
                    Dim intPrivilege As Integer = strPrivilege

                    ServiceManagement.getEmployeeIdbyDeviceCodeForWeb(sSource, t_mCurrentEmployee.DeviceCode, 1, PrimaryKey, objErrorObj, intPrivilege, DeviceId, MasterId, "", 0)

                    ' Add Biodata to userbio
                    objErrorObj = New ErrorObj()

                    ServiceManagement.SaveEmployeeFace(sSource, PrimaryKey, arrListFaceData, objErrorObj, cur, t_mCurrentEmployee.DeviceCode)
                    If ErrorOccured(objErrorObj, strSplitChars(nDirtycount) & "/" & strData, SerialNo, sSource, "AddUserFaces", DirPath) Then
                        Return False
                    End If
                ElseIf commandstring(0).Contains("BIOPHOTO PIN") Then ' for android type
                    Dim arrListFaceData As New List(Of BioDataBioTemplate)
                    Dim t_mFaceData As New BioDataBioTemplate
                    Dim t_mCurrentEmployee As New Employee
                    objErrorObj = New ErrorObj()


                    strSplitChars(nDirtycount) = strSplitChars(nDirtycount).Replace(vbTab, Chr(9))
                    Dim singleuserdetailStr = strSplitChars(nDirtycount).Split(Chr(9))
                    t_mCurrentEmployee.DeviceCode = singleuserdetailStr(0).Replace("BIOPHOTO PIN=", "")
                    t_mCurrentEmployee.DeviceCode = Trim(t_mCurrentEmployee.DeviceCode.Replace(Chr(10), ""))

                    ' An Integer assigned to a String becomes "121", which CInt turns back into
                    ' the index further down.
                    strFingerPrintIndex = 121

                    Try
                        intTemplateSize = CInt(singleuserdetailStr(3).Replace("Size=", ""))
                    Catch ex As Exception
                        ' Without a readable Size field, 309520 is used, which gives Version "10".
                        intTemplateSize = 309520
                    End Try
                    If (intTemplateSize < 700) Then
                        strStatus = "9"
                    Else
                        strStatus = "10"
                    End If
                    strBioData = singleuserdetailStr(4).Replace("Content=", "")
                    Dim strBio = Encryption64.Encrypt(strBioData, "YOUR_ENCRYPTION_KEY")

                    t_mFaceData.Biotype = "Face"
                    t_mFaceData.Version = strStatus
                    t_mFaceData.BiodataIndex = CInt(strFingerPrintIndex)
                    t_mFaceData.BiodataTemplate = strBio
                    arrListFaceData.Add(t_mFaceData)
                    Dim PrimaryKey As Integer = 0
                    Dim intPrivilege As Integer = strPrivilege

                    ServiceManagement.getEmployeeIdbyDeviceCodeForWeb(sSource, t_mCurrentEmployee.DeviceCode, 1, PrimaryKey, objErrorObj, intPrivilege, DeviceId, MasterId, "", 0)

                    ' Add Biodata to userbio
                    objErrorObj = New ErrorObj()

                    ServiceManagement.SaveEmployeeAndroidFace(sSource, PrimaryKey, arrListFaceData, objErrorObj, cur, t_mCurrentEmployee.DeviceCode)
                    If ErrorOccured(objErrorObj, strSplitChars(nDirtycount) & "/" & strData, SerialNo, sSource, "AddUserFaces", DirPath) Then
                        Return False
                    End If
                End If

            Next
        Catch ex As Exception
            objErrorObj = New ErrorObj
            objErrorObj.Message = "AddUserFaces: " & ex.Message
            ErrorOccured(objErrorObj, strSplitChars(nDirtycount) & "/" & strData, SerialNo, sSource, "AddUserFaces", DirPath)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Handles "BIODATA Pin" lines. The PIN comes from field 0 after its "=", the index from field
    ''' 2 (or from field 1 "No=" on Android face devices), Valid from field 3, MajorVer from field 6
    ''' and Tmp from field 9. The type is chosen by searching the whole upload text, so "Type=1"
    ''' marks a fingerprint and otherwise "Type=8" marks a palm. Errors are reported under the name
    ''' "AddUserPalms".
    ''' </summary>
    Public Function AddUserBiodata(SerialNo As String, strData As String, ByVal sSource As String, ByVal DirPath As String, DeviceId As String, MasterId As String, FaceDeviceType As String) As Boolean
        Dim objErrorObj As New ErrorObj()
        Dim strPassword As String = ""
        Dim strPrivilege As String = "0"
        Dim strCard As String = ""
        Dim intUserGroup As Integer = 0
        Dim strPrimaryKey As String = ""
        Dim strVersion As String = "5.0"
        Dim strBioData As String = ""
        Dim strFingerPrintIndex As String = ""
        Dim strSearchStr As String
        Dim strSplitChars() As String
        Dim nDirtycount As Integer
        strData = strData.Replace(ControlChars.Lf, vbCrLf)
        strSplitChars = strData.Split(vbCrLf)
        Dim cur = New DataView

        If MasterId = 1 Then
            ServiceManagement.GetSlaveDeviceListByMaster(cur, DeviceId, objErrorObj, sSource)
        End If

        Try
            For nDirtycount = 0 To strSplitChars.Length - 1
                Dim commandstring = strSplitChars(nDirtycount).Split("=")
                If commandstring(0).Contains("BIODATA Pin") Then
                    Dim arrListFingerData As New List(Of BioDataBioTemplate)
                    Dim t_mFingerData As New BioDataBioTemplate
                    Dim t_mCurrentEmployee As New Employee
                    objErrorObj = New ErrorObj()


                    strSplitChars(nDirtycount) = strSplitChars(nDirtycount).Replace(vbTab, Chr(9))
                    Dim singleuserdetailStr = strSplitChars(nDirtycount).Split(Chr(9))
                    strSearchStr = singleuserdetailStr(0).Trim().ToString
                    Dim singleuserdetailStrPin = strSearchStr.Split("=")


                    t_mCurrentEmployee.DeviceCode = singleuserdetailStrPin(1).ToString()
                    t_mCurrentEmployee.DeviceCode = Trim(t_mCurrentEmployee.DeviceCode.Replace(Chr(10), ""))

                    strFingerPrintIndex = singleuserdetailStr(2).Replace("Index=", "")
                    ' For a FaceDeviceType of "Android", a "No=" field in position 1 replaces the
                    ' Index value.
                    If ((FaceDeviceType = "Android") AndAlso (singleuserdetailStr(1).ToString().Contains("No"))) Then
                        strFingerPrintIndex = singleuserdetailStr(1).Replace("No=", "")
                    End If

                    strVersion = singleuserdetailStr(6).Replace("MajorVer=", "")
                    ' A major version without a dot gets ".0" appended, so "10" becomes "10.0",
                    ' while "12.1" stays as it is.
                    If (strVersion.Contains(".")) Then
                    Else
                        strVersion = strVersion & ".0"
                    End If
                    strBioData = singleuserdetailStr(9).Replace("Tmp=", "")

                    t_mFingerData.Biotype = ""
                    t_mFingerData.BiodataType = ""
                    ' When neither type marker is found, Biotype and BiodataType stay empty
                    ' strings and the template is saved anyway.
                    If (strData.Contains("Type=1")) Then
                        t_mFingerData.Biotype = "Fingerprint"
                        t_mFingerData.BiodataType = "1"
                    ElseIf (strData.Contains("Type=8")) Then
                        t_mFingerData.Biotype = "Palm"
                        t_mFingerData.BiodataType = "8"

                    End If
                    t_mFingerData.Version = strVersion
                    t_mFingerData.Valid = CInt(singleuserdetailStr(3).Replace("Valid=", ""))
                    t_mFingerData.BiodataIndex = CInt(strFingerPrintIndex)
                    t_mFingerData.BiodataTemplate = strBioData
                    arrListFingerData.Add(t_mFingerData)
                    Dim PrimaryKey As Integer = 0
                    ' The save is skipped when the extracted device code still contains the line
                    ' prefix, which means no PIN value was split out.
                    If Not t_mCurrentEmployee.DeviceCode.Contains("BIODATA Pin") Then
                        Dim intPrivilege As Integer = strPrivilege

                        ServiceManagement.getEmployeeIdbyDeviceCodeForWeb(sSource, t_mCurrentEmployee.DeviceCode, 1, PrimaryKey, objErrorObj, intPrivilege, DeviceId, MasterId, "", 0)
                        ' Add Biodata to userbio
                        objErrorObj = New ErrorObj()

                        ServiceManagement.SaveEmployeeBioData(sSource, PrimaryKey, arrListFingerData, objErrorObj, cur, t_mCurrentEmployee.DeviceCode)
                        If ErrorOccured(objErrorObj, strSplitChars(nDirtycount) & "/" & strData, SerialNo, sSource, "AddUserPalms", DirPath) Then
                            Return False
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            objErrorObj = New ErrorObj
            objErrorObj.Message = "AddUserPalms: " & ex.Message
            ErrorOccured(objErrorObj, strSplitChars(nDirtycount) & "/" & strData, SerialNo, sSource, "AddUserPalms", DirPath)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Handles "USERPIC PIN" user pictures: field 0 is the PIN, 2 is Size and 3 is Content. The
    ''' picture is saved only when its content is non-empty. A non-numeric Size is converted
    ''' implicitly to the Integer strSize, throws and ends the method with False.
    ''' </summary>
    Public Function AddUserPic(SerialNo As String, strData As String, ByVal sSource As String, ByVal DirPath As String, DeviceId As String, MasterId As String) As Boolean
        Dim objErrorObj As New ErrorObj()
        Dim strContent As String = ""
        Dim strSize As Integer = 0
        Dim strSplitChars() As String
        Dim nDirtycount As Integer
        strData = strData.Replace(ControlChars.Lf, vbCrLf)
        strSplitChars = strData.Split(vbCrLf)

        Dim cur = New DataView

        If MasterId = 1 Then
            ServiceManagement.GetSlaveDeviceListByMaster(cur, DeviceId, objErrorObj, sSource)
        End If

        Try
            For nDirtycount = 0 To strSplitChars.Length - 1
                ' Unlike the other handlers, the line-type test splits on tab, so element 0 is the
                ' whole "USERPIC PIN=<pin>" field.
                Dim commandstring = strSplitChars(nDirtycount).Split(Chr(9))
                If commandstring(0).Contains("USERPIC PIN") Then
                    Dim t_mCurrentEmployee As New Employee
                    objErrorObj = New ErrorObj()


                    strSplitChars(nDirtycount) = strSplitChars(nDirtycount).Replace(vbTab, Chr(9))
                    Dim singleuserdetailStr = strSplitChars(nDirtycount).Split(Chr(9))
                    t_mCurrentEmployee.DeviceCode = singleuserdetailStr(0).Replace("USERPIC PIN=", "")
                    t_mCurrentEmployee.DeviceCode = Trim(t_mCurrentEmployee.DeviceCode.Replace(Chr(10), ""))
                    strSize = singleuserdetailStr(2).Replace("Size=", "")
                    strContent = singleuserdetailStr(3).Replace("Content=", "")

                    Dim PrimaryKey As Integer = 0
                    Dim intPrivilege As Integer = 0

                    ServiceManagement.getEmployeeIdbyDeviceCodeForWeb(sSource, t_mCurrentEmployee.DeviceCode, 1, PrimaryKey, objErrorObj, intPrivilege, DeviceId, MasterId, "", 0)
                    ' Add Biodata to userbio
                    objErrorObj = New ErrorObj()
                    If (strContent <> "") Then
                        ServiceManagement.SaveEmployeeBioPic(sSource, PrimaryKey, strContent, objErrorObj, cur, t_mCurrentEmployee.DeviceCode)
                        If ErrorOccured(objErrorObj, strSplitChars(nDirtycount) & "/" & strData, SerialNo, sSource, "AddUserPic", DirPath) Then
                            Return False
                        End If
                    End If
                End If

            Next
        Catch ex As Exception
            objErrorObj = New ErrorObj
            objErrorObj.Message = "AddUserPic: " & ex.Message
            ErrorOccured(objErrorObj, strSplitChars(nDirtycount) & "/" & strData, SerialNo, sSource, "AddUserPic", DirPath)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Loads the details into a new object and publishes it to the shared field together with its
    ''' error message. If the call throws, both shared values keep what the previous pass left.
    ''' </summary>
    Public Sub GetParallelDatabaseExportDetails(sSource As String)
        Dim ObjParallelDatabaseDetails_Service As New ParallelDatabaseDetails
        Dim objErrorObjJunk As New ErrorObj
        Try
            ServiceManagement.GetParallelDatabaseDetailsForWeb(ObjParallelDatabaseDetails_Service, objErrorObjJunk, sSource)
            oParallelDatabaseDetails = ObjParallelDatabaseDetails_Service
            ErrorMessage = objErrorObjJunk.Message
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Stores operation-log lines as pairs of number and time for the given device serial. "OPLOG
    ''' 4" gives number 4, and field 2 is reformatted as "yyyy-MM-dd HH:mm:ss". The first line that
    ''' fails to parse or store returns False, and the lines after it are not processed. As in
    ''' ExecuteOperation, the last piece after the final line break is skipped.
    ''' </summary>
    Public Function AddDeviceOperationLogs(strdata As String, SerialNo As String, ByVal sSource As String, ByVal DirPath As String) As Boolean
        Dim objErrorObj As New ErrorObj()
        Dim intNo As Integer = 0
        Dim strTime As String = ""
        Dim strSearchvalue As String = ""
        Dim strSplitChars() As String
        Dim strFields() As String
        Dim intRow As Integer
        strdata = strdata.Replace(ControlChars.Lf, vbCrLf)
        strSplitChars = strdata.Split(vbCrLf)
        For intRow = 0 To strSplitChars.Length - 2
            strFields = strSplitChars(intRow).Split(vbTab)
            If strFields(0).Contains("OPLOG") Then
                Try
                    intNo = CInt(strFields(0).Replace("OPLOG ", ""))
                    strTime = CDate(strFields(2)).ToString("yyyy-MM-dd HH:mm:ss")
                    ServiceManagement.AddDeviceOperationLogs(intNo, strTime, SerialNo, objErrorObj, sSource)
                    If ErrorOccured(objErrorObj, strSplitChars(intRow) & "/" & strdata, SerialNo, sSource, "AddDeviceOperationLogs", DirPath) Then
                        Return False
                    End If
                Catch ex As Exception
                    Return False
                End Try
            End If
        Next intRow
        Return True
    End Function
    Public Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Code that runs on application shutdown

    End Sub

    ''' <summary>
    ''' Copies the message and stack trace of the last unhandled exception into Message's fields.
    ''' The error is not cleared, so ASP.NET's normal error handling still runs.
    ''' </summary>
    Public Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)
        ' Code that runs when an error occurs
        Dim ex As Exception = Server.GetLastError()
        If ex IsNot Nothing Then
            Message.strError = ex.Message
            Message.strErrorStack = ex.StackTrace
        End If
    End Sub

    Public Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Code that runs when a new session is started

    End Sub

    Public Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Code that runs when a session ends. 
        ' Note: The Session_End event is raised only when the sessionstate mode
        ' is set to InProc in the Web.config file. If session mode is set to StateServer 
        ' or SQLServer, the event is not raised.

    End Sub
    ''' <summary>
    ''' Same success rule as the other stamp updates, applied to the attendance-photo stamp.
    ''' </summary>
    Public Function UpdateDeviceAttendancePhotoStamp(SerialNumber As String, PhotoStamp As String, ByVal sSource As String) As Boolean
        Dim objErrorObj As New ErrorObj
        ServiceManagement.UpdateDevicePhotoStampBySerialNumber(SerialNumber, PhotoStamp, objErrorObj, sSource)
        If objErrorObj.Message <> "" Then
            Return False
        End If
        Return True
    End Function
    Public Function AddAttendancePhoto(SerialNumber As String, strData As String, ByVal sSource As String, ByVal DirPath As String, Buffer As Byte()) As Boolean
        strData = strData.Replace(ControlChars.Lf, vbCrLf)
        Dim strSplitChars() As String = strData.Split(vbCrLf)
        Dim objErrorObj As New ErrorObj()

        ' A header with fewer than four lines throws here, outside the Try. The exception reaches
        ' the per-row Catch in ProcessDeviceLogs, and the row stays queued.
        If (strSplitChars(3).Contains("CMD=uploadphoto")) Then
            Try

                objErrorObj = New ErrorObj()
                Dim bytLength As Integer
                Dim oDeviceLog As New DeviceLogs
                Dim strPIN() As String = (strSplitChars(0).Replace("PIN=", "")).Split("-")
                If (strPIN.Length = 2) Then
                    bytLength = CInt(strSplitChars(2).Replace("size=", ""))
                    oDeviceLog.DeviceEmpCode = strPIN(1).ToString.Replace(".jpg", "")
                    ' The stamp must be exactly "yyyyMMddHHmmss". Any other form throws and
                    ' returns False through the Catch.
                    Dim strdatetimen As Date = Date.ParseExact(strPIN(0).ToString(), "yyyyMMddHHmmss", CultureInfo.InvariantCulture)
                    oDeviceLog.LogDateInString = strdatetimen.ToString("yyyy-MM-dd HH:mm:ss")
                    oDeviceLog.FileName = strSplitChars(0).Replace("PIN=", "")
                    Dim strContent As String = ""
                    ' The image is assumed to sit at the end of the blob. For example, with a
                    ' 5000-byte buffer and size=4200, the copy starts at offset 800 and takes 4200
                    ' bytes. A size larger than the buffer gives a negative offset, so Array.Copy
                    ' throws and the method returns False.
                    Dim indexreg As Integer = Buffer.Length - bytLength
                    Dim bfIndex() As Byte = New Byte((Buffer.Length - indexreg) - 1) {}
                    Array.Copy(Buffer, indexreg, bfIndex, 0, bfIndex.Length)
                    ServiceManagement.UpdateAttendancePhoto(oDeviceLog, bfIndex, objErrorObj, sSource)

                    ' The result of ErrorOccured is not used, so the method goes on to return True
                    ' even if the update reported an error.
                    ErrorOccured(objErrorObj, strSplitChars(0) & "/" & strData, SerialNumber, sSource, "AddAttendancePhoto", DirPath)

                Else
                    Return True
                End If

            Catch ex As Exception
                objErrorObj = New ErrorObj
                objErrorObj.Message = "AddUser: " & ex.Message
                ErrorOccured(objErrorObj, strSplitChars(0) & "/" & strData, SerialNumber, sSource, "AddAttendancePhoto", DirPath)
                Return False
            End Try

        End If
        Return True
    End Function
    ''' <summary>
    ''' Describes the fields of a webhook payload. They match the names written into RawString in
    ''' ProcessLogsForWebHook.
    ''' </summary>
    Public Class PostData
        Public Property UserId As String
        Public Property LogDateTime As String
        Public Property SerialNumber As String
        Public Property TransactionMode As String
        Public Property Direction As String
    End Class

    ''' <summary>
    ''' Target type for the webhook endpoint's JSON reply. Only Message is checked, against
    ''' "success" in any letter case.
    ''' </summary>
    Public Class ResponseStatus
        Public Property StatusCode As String
        Public Property Message As String
    End Class
End Class
End Namespace
