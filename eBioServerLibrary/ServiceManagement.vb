Imports System.Globalization
Imports eBioServerLibrary.Data.Admin
Imports eBioServerLibrary.Data.Common
Imports eBioServerLibrary.Data.Master
Imports eBioServerLibrary.Utilities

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
            ' Scalar's Nothing is taken as no DeviceActivation row for the serial number; when
            ' several rows match, the first value Scalar returns is used.
            Dim code As Object = DatabaseConnection.Scalar("", "SELECT ActivationCode FROM DeviceActivation WHERE SerialNumber=@s", "@s", SerialNumber)
            ' A new GUID is made on each call, so two calls for the same unknown serial number
            ' give different codes, and a comparison with a terminal's stored code cannot succeed
            ' by chance.
            ActivationCode = If(code Is Nothing, Guid.NewGuid().ToString(), CStr(code))
        End Sub

        ''' <summary>
        ''' Fills the caller's dictionary keyed by Code; an existing key is overwritten rather than
        ''' raising, and entries not in the table are left as they were. Errors are not caught here.
        ''' </summary>
        Public Shared Sub GetVerificationMode(ByVal dictVerifyMode As Dictionary(Of String, String), ByVal sSource As String)
            For Each dr As DataRow In DatabaseConnection.Query(sSource, "SELECT Code, Name FROM VerificationModes").Rows
                dictVerifyMode(CStr(dr("Code"))) = CStr(dr("Name"))
            Next
        End Sub

        ''' <summary>Nothing here configures a parallel export database: the holder stays empty.</summary>
        Public Shared Sub GetParallelDatabaseDetailsForWeb(ByRef objDetails As ParallelDatabaseDetails, ByVal objErrorObj As ErrorObj, ByVal sSource As String)
            ' Replaces whatever instance the caller passed with a new, empty one, and objErrorObj
            ' is never set.
            objDetails = New ParallelDatabaseDetails
        End Sub

        ''' <summary>
        ''' Adds the whole dump to the caller's DataSet, oldest id first, so the rows can be
        ''' processed in order and each removed afterwards by DeleteTransaction with the same id.
        ''' </summary>
        Public Shared Sub GetDeviceTransactionDump(ByVal dsDump As DataSet, ByVal sSource As String)
            dsDump.Tables.Add(DatabaseConnection.Query(sSource, "SELECT DeviceTransactionId, DeviceTransactionName, DeviceTransactionData FROM DeviceTransactionDump ORDER BY DeviceTransactionId"))
        End Sub

        ''' <summary>
        ''' Same pattern as the transaction dump: rows in id order, each later removed by
        ''' DeleteUser.
        ''' </summary>
        Public Shared Sub GetDeviceUserDump(ByVal dsDump As DataSet, ByVal sSource As String)
            dsDump.Tables.Add(DatabaseConnection.Query(sSource, "SELECT DeviceUserId, DeviceUserName, DeviceUserData FROM DeviceUserDump ORDER BY DeviceUserId"))
        End Sub

        ''' <summary>
        ''' Same pattern again: rows in id order, each later removed by DeleteAttendancePhoto.
        ''' </summary>
        Public Shared Sub GetAttendancePhotoDump(ByVal dsDump As DataSet, ByVal sSource As String)
            dsDump.Tables.Add(DatabaseConnection.Query(sSource, "SELECT AttendancePhotoId, AttendancePhotoName, AttendancePhotoData FROM AttendancePhotoDump ORDER BY AttendancePhotoId"))
        End Sub

        ''' <summary>
        ''' Removes only the row with that id; an id that is already gone deletes nothing and raises
        ''' no error.
        ''' </summary>
        Public Shared Sub DeleteTransaction(ByVal DeviceTransactionId As Integer, ByVal sSource As String)
            DatabaseConnection.Execute(sSource, "DELETE FROM DeviceTransactionDump WHERE DeviceTransactionId=@id", "@id", DeviceTransactionId)
        End Sub

        Public Shared Sub DeleteUser(ByVal DeviceUserId As Integer, ByVal sSource As String)
            DatabaseConnection.Execute(sSource, "DELETE FROM DeviceUserDump WHERE DeviceUserId=@id", "@id", DeviceUserId)
        End Sub

        Public Shared Sub DeleteAttendancePhoto(ByVal AttendancePhotoId As Integer, ByVal sSource As String)
            DatabaseConnection.Execute(sSource, "DELETE FROM AttendancePhotoDump WHERE AttendancePhotoId=@id", "@id", AttendancePhotoId)
        End Sub

        ''' <summary>DeviceId stays 0 for an unknown serial number; DeviceActivationCode is the code the terminal holds.</summary>
        Public Shared Sub GetDeviceIdBySerialNumber(ByVal SerialNumber As String, ByRef DeviceId As Integer, ByVal objErrorObj As ErrorObj, ByVal sSource As String, ByRef MasterId As Integer, ByRef FaceDeviceType As String, ByRef DeviceActivationCode As String)
            ' Every ByRef output keeps the value the caller passed until its own column has been
            ' read.
            Try
                Dim dt As DataTable = DatabaseConnection.Query(sSource, "SELECT DeviceId, MasterId, FaceDeviceType, DeviceActivationCode FROM Devices WHERE SerialNumber=@s", "@s", SerialNumber)
                ' No device with this serial number: all four outputs keep the caller's values.
                If dt.Rows.Count = 0 Then Exit Sub
                ' When several rows share the serial number, only the first is used. A NULL column
                ' makes its CInt or CStr throw; outputs assigned before it stay set. For example,
                ' a NULL FaceDeviceType leaves DeviceId and MasterId filled and the other two
                ' unchanged.
                DeviceId = CInt(dt.Rows(0)("DeviceId"))
                MasterId = CInt(dt.Rows(0)("MasterId"))
                FaceDeviceType = CStr(dt.Rows(0)("FaceDeviceType"))
                DeviceActivationCode = CStr(dt.Rows(0)("DeviceActivationCode"))
            Catch ex As Exception
                ' The exception is swallowed and only its message kept, so callers must check
                ' objErrorObj.Message to tell failure from an unknown device.
                objErrorObj.Message = ex.Message
            End Try
        End Sub

        Public Shared Sub UpdateDeviceValidActivationStaus(ByVal SerialNumber As String, ByVal Status As String, ByVal sSource As String)
            ' Status is stored as given. An unknown serial number updates no row without error,
            ' and exceptions reach the caller.
            DatabaseConnection.Execute(sSource, "UPDATE Devices SET ActivationStatus=@st WHERE SerialNumber=@s", "@st", Status, "@s", SerialNumber)
        End Sub

        Public Shared Sub getEmployeeAndDeviceCount(ByRef EmployeeCount As Integer, ByRef DeviceCount As Integer, ByVal objErrorObj As ErrorObj, ByVal sSource As String)
            Try
                ' Both counts come in one round trip; a SELECT with no FROM always returns exactly
                ' one row, so Rows(0) exists.
                Dim dr As DataRow = DatabaseConnection.Query(sSource, "SELECT (SELECT COUNT(*) FROM Employees) AS e, (SELECT COUNT(*) FROM Devices) AS d").Rows(0)
                EmployeeCount = CInt(dr("e"))
                DeviceCount = CInt(dr("d"))
            Catch ex As Exception
                objErrorObj.Message = ex.Message
            End Try
        End Sub

        ''' <summary>The month's log table (DeviceLogTable creates it when missing).</summary>
        Private Shared Function LogTable(ByVal sSource As String, ByVal LogDate As Date) As String
            ' The database function is given the month and year (a log in March passes @m=3) and
            ' returns the table's name. That name is spliced into SQL text by the callers, because
            ' a table name cannot be a parameter.
            Return CStr(DatabaseConnection.Scalar(sSource, "SELECT DeviceLogTable(@m, @y)", "@m", LogDate.Month, "@y", LogDate.Year))
        End Function

        ''' <summary>
        ''' Files each attendance line (PIN, yyyy-MM-dd HH:mm:ss, state, verify mode, …) in its month's table, not yet
        ''' sent. The direction is the terminal's when it is "in" or "out", otherwise "out" for the out states.
        ''' A log already filed is skipped.
        ''' </summary>
        Public Shared Sub AddDeviceLogsForWebMonthwise(ByVal DeviceId As Integer, ByVal strData As String, ByRef isDirty As Boolean, ByVal objErrorObj As ErrorObj, ByVal objParallelDatabaseDetails As ParallelDatabaseDetails, ByVal sSource As String, ByVal SerialNumber As String, ByVal objMasterSettings As MasterSettings, ByVal EmployeeCount As Integer, ByVal DeviceCount As Integer, ByVal MasterId As Integer)
            Try
                ' Removing CR first makes CRLF and LF input split alike. A trailing newline yields
                ' an empty last line, which the field-count check below skips.
                For Each sLine As String In strData.Replace(vbCr, "").Split(ControlChars.Lf)
                    Dim f() As String = sLine.Split(ControlChars.Tab)
                    ' Lines with fewer than four tab-separated fields are dropped silently; fields
                    ' past the fourth are ignored.
                    If f.Length < 4 Then Continue For
                    ' Any other time format throws FormatException. The Catch then records it and
                    ' stops the batch, while lines already inserted stay, since no transaction
                    ' wraps the loop.
                    Dim d As Date = Date.ParseExact(f(1).Trim(), "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
                    ' Each line picks its own month's table, so a batch spanning a month end fills
                    ' two tables. Selecting from Devices means an unknown DeviceId inserts
                    ' nothing. Direction for a terminal whose DeviceDirection is neither value:
                    ' state "1" gives 'out' and state "0" gives 'in'. ON CONFLICT DO NOTHING skips
                    ' a line only if the log table has a unique constraint it breaks.
                    DatabaseConnection.Execute(sSource, "INSERT INTO " & LogTable(sSource, d) & " (DeviceId, UserId, LogDate, C1, C4, C5) " &
                        "SELECT DeviceId, @u, @d, CASE WHEN DeviceDirection IN ('in','out') THEN DeviceDirection WHEN @st IN ('1','2','5') THEN 'out' ELSE 'in' END, @st, @v " &
                        "FROM Devices WHERE DeviceId=@id ON CONFLICT DO NOTHING",
                        "@u", f(0).Trim(), "@d", d, "@st", f(2).Trim(), "@v", f(3).Trim(), "@id", DeviceId)
                    ' Set for every parsed line, even when the insert was skipped by the conflict
                    ' clause or by an unknown device; it is never reset to False here.
                    isDirty = True
                Next
            Catch ex As Exception
                objErrorObj.Message = ex.Message
            End Try
        End Sub

        Private Shared Sub UpdateDeviceColumn(ByVal Column As String, ByVal SerialNumber As String, ByVal Value As String, ByVal objErrorObj As ErrorObj, ByVal sSource As String)
            ' Column is spliced into the SQL text; only the fixed column names passed by the three
            ' wrappers below reach it.
            DatabaseConnection.TryExecute(objErrorObj, sSource, "UPDATE Devices SET " & Column & "=@v WHERE SerialNumber=@s", "@v", Value, "@s", SerialNumber)
        End Sub

        Public Shared Sub UpdateDeviceTransactionStampBySerialNumber(ByVal SerialNumber As String, ByVal Stamp As String, ByVal objErrorObj As ErrorObj, ByVal sSource As String)
            ' Stamp is stored as the text received; an unknown serial number updates no row.
            UpdateDeviceColumn("TransactionStamp", SerialNumber, Stamp, objErrorObj, sSource)
        End Sub

        Public Shared Sub UpdateDeviceOpStampBySerialNumber(ByVal SerialNumber As String, ByVal Stamp As String, ByVal objErrorObj As ErrorObj, ByVal sSource As String)
            UpdateDeviceColumn("OpStamp", SerialNumber, Stamp, objErrorObj, sSource)
        End Sub

        Public Shared Sub UpdateDevicePhotoStampBySerialNumber(ByVal SerialNumber As String, ByVal Stamp As String, ByVal objErrorObj As ErrorObj, ByVal sSource As String)
            UpdateDeviceColumn("AttPhotoStamp", SerialNumber, Stamp, objErrorObj, sSource)
        End Sub

        Public Shared Sub AddDeviceOperationLogs(ByVal OperationNo As Integer, ByVal OperationTime As String, ByVal SerialNumber As String, ByVal objErrorObj As ErrorObj, ByVal sSource As String)
            ' OperationTime is cast to timestamp by the database, so text it cannot parse fails
            ' the insert.
            DatabaseConnection.TryExecute(objErrorObj, sSource, "INSERT INTO DeviceOperationLogs (SerialNumber, OperationNo, OperationTime) VALUES (@s, @n, @t::timestamp)",
                "@s", SerialNumber, "@n", OperationNo, "@t", OperationTime)
        End Sub

        ''' <summary>The slaves of the master whose DeviceId is given.</summary>
        Public Shared Sub GetSlaveDeviceListByMaster(ByRef dvDevices As DataView, ByVal MasterId As String, ByVal objErrorObj As ErrorObj, ByVal sSource As String)
            Try
                ' CInt throws for a non-numeric MasterId; the Catch then leaves dvDevices as the
                ' caller passed it, which QueueToSlaves accepts when it is Nothing. DeviceId<>@m
                ' keeps the master itself out of its own slave list.
                dvDevices = DatabaseConnection.Query(sSource, "SELECT DeviceId, DeviceSName, SerialNumber, FaceDeviceType, MasterId FROM Devices WHERE MasterId=@m AND DeviceId<>@m ORDER BY DeviceId",
                    "@m", CInt(MasterId)).DefaultView
            Catch ex As Exception
                objErrorObj.Message = ex.Message
            End Try
        End Sub

        ''' <summary>Finds the employee the terminals know by DeviceCode, creating them when CreateIfMissing is 1; Privilege returns the stored one.</summary>
        Public Shared Sub getEmployeeIdbyDeviceCodeForWeb(ByVal sSource As String, ByVal DeviceCode As String, ByVal CreateIfMissing As Integer, ByRef EmployeeId As Integer, ByVal objErrorObj As ErrorObj, ByRef Privilege As Integer, ByVal DeviceId As Integer, ByVal MasterId As Integer, ByVal EmployeeName As String, ByVal CompanyId As Integer)
            Try
                ' C7 holds the privilege as text, and CInt below converts it; a non-numeric value
                ' throws after EmployeeId has been set.
                Dim dt As DataTable = DatabaseConnection.Query(sSource, "SELECT EmployeeId, C7 FROM Employees WHERE EmployeeCodeInDevice=@c", "@c", DeviceCode)
                If dt.Rows.Count = 0 AndAlso CreateIfMissing = 1 Then
                    ' The new employee gets DeviceCode as both codes and the caller's Privilege.
                    ' RETURNING gives the same two columns as the lookup, so the code below serves
                    ' both paths.
                    dt = DatabaseConnection.Query(sSource, "INSERT INTO Employees (EmployeeName, EmployeeCode, EmployeeCodeInDevice, C7) VALUES (@n, @c, @c, @p) RETURNING EmployeeId, C7",
                        "@n", EmployeeName, "@c", DeviceCode, "@p", Privilege.ToString())
                End If
                ' No employee and no creation: EmployeeId and Privilege keep the caller's values.
                If dt.Rows.Count = 0 Then Exit Sub
                EmployeeId = CInt(dt.Rows(0)("EmployeeId"))
                ' The stored privilege overrides the caller's, so a passed Privilege only takes
                ' effect for a newly created employee.
                Privilege = CInt(dt.Rows(0)("C7"))
            Catch ex As Exception
                objErrorObj.Message = ex.Message
            End Try
        End Sub

        Public Shared Sub InsertToDeviceUsers(ByVal sSource As String, ByVal DeviceId As Integer, ByVal EmployeeId As Integer, ByVal UserGroup As String, ByVal objErrorObj As ErrorObj)
            ' One row per device and employee; sending the same pair again only changes its group.
            DatabaseConnection.TryExecute(objErrorObj, sSource, "INSERT INTO DeviceUsers (DeviceId, EmployeeId, DeviceGroup) VALUES (@d, @e, @g) ON CONFLICT (DeviceId, EmployeeId) DO UPDATE SET DeviceGroup=@g",
                "@d", DeviceId, "@e", EmployeeId, "@g", UserGroup)
        End Sub

        Friend Shared Sub SaveBio(ByVal sSource As String, ByVal EmployeeId As Integer, ByVal BioType As String, ByVal BioId As Integer, ByVal Bio As String, ByVal Version As String, ByVal Valid As Integer)
            ' Keyed on employee, type and index, so resending a template for the same finger or
            ' face index replaces the stored one. Errors are not caught here but by each public
            ' caller's Catch.
            DatabaseConnection.Execute(sSource, "INSERT INTO EmployeesBio (EmployeeId, BioId, BioType, Bio, BioVersion, Valid) VALUES (@e, @i, @t, @b, @v, @ok) " &
                "ON CONFLICT (EmployeeId, BioType, BioId) DO UPDATE SET Bio=@b, BioVersion=@v, Valid=@ok",
                "@e", EmployeeId, "@i", BioId, "@t", BioType, "@b", Bio, "@v", Version, "@ok", Valid)
        End Sub

        ''' <summary>
        ''' Queues a command to each slave in dvSlaves; CommandFor gives the command text for a slave's FaceDeviceType
        ''' ("" queues nothing to it).
        ''' </summary>
        Private Shared Sub QueueToSlaves(ByVal sSource As String, ByVal dvSlaves As DataView, ByVal Title As String, ByVal Type As String, ByVal CommandFor As Func(Of String, String), ByVal objErrorObj As ErrorObj, Optional ByVal FaceBio As String = "", Optional ByVal FaceBioId As String = "0")
            ' Callers may pass a view that GetSlaveDeviceListByMaster left as Nothing; then no
            ' command is queued.
            If dvSlaves Is Nothing OrElse dvSlaves.Table Is Nothing Then Exit Sub
            For Each drv As DataRowView In dvSlaves
                ' CommandFor runs once per slave. A NULL FaceDeviceType reaches it as "", since
                ' DBNull.ToString returns "".
                Dim oc As New DeviceCommand With {.Title = Title, .Type = Type, .DeviceCommand = CommandFor(drv("FaceDeviceType").ToString()), .DeviceFaceBio = FaceBio, .DeviceFaceBioId = FaceBioId}
                ' Every command gets the current time to the minute as CreationDate, the fixed
                ' ExecutionDate text and priority 0. An empty command text, as SaveEmployeeFace
                ' produces for Android slaves, queues nothing.
                If oc.DeviceCommand <> "" Then AddDeviceCommand(CStr(drv("SerialNumber")), oc, Now.ToString("yyyy-MM-dd HH:mm"), "1900-01-01", objErrorObj, sSource, 0)
            Next
        End Sub

        Private Shared Function FingerprintCommand(ByVal Pin As String, ByVal FID As Integer, ByVal Template As String, ByVal Version As String, ByVal FaceDeviceType As String) As String
            If FaceDeviceType = "Android" Then
                ' MajorVer drops every ".0" from the version, so "10.0" becomes "10". Fields are
                ' tab-separated and the line ends with LF.
                Return "C:UniqueId:DATA UPDATE BIODATA Pin=" & Pin & vbTab & "No=" & FID & vbTab & "Index=0" & vbTab & "Valid=1" & vbTab & "Duress=0" & vbTab & "Type=1" & vbTab & "MajorVer=" & Version.Replace(".0", "") & vbTab & "MinorVer=0" & vbTab & "Format=0" & vbTab & "Tmp=" & Template & vbLf
            End If
            ' Size is the template's character count, so a 1000-character Base64 template sends
            ' Size=1000.
            Return "C:UniqueId:DATA FP PIN=" & Pin & vbTab & "FID=" & FID & vbTab & "Valid=1" & vbTab & "Size=" & Template.Length & vbTab & "TMP=" & Template & vbLf
        End Function

        ''' <summary>
        ''' With FingerIndex -1 (a USER line): stores the employee's name, password, card, group and expiry. Otherwise
        ''' stores each fingerprint template in lstBio under that finger (Status its version) and queues it to the slaves.
        ''' </summary>
        Public Shared Sub SaveEmployeeBioForWeb(ByVal sSource As String, ByVal EmployeeId As Integer, ByVal EmployeeName As String, ByVal Password As String, ByVal Card As String, ByVal UserGroup As String, ByVal lstBio As ArrayList, ByRef PrimaryKey As String, ByVal Status As String, ByVal objErrorObj As ErrorObj, ByVal dvSlaves As DataView, ByVal DeviceCode As String, ByVal DeviceExpiryRule As String, ByVal DeviceExpiryStartDate As String, ByVal DeviceExpiryEndDate As String, ByVal FingerIndex As Integer)
            Try
                If FingerIndex = -1 Then
                    ' CInt throws for an empty DeviceExpiryRule and the Catch reports it.
                    ' Non-empty dates are parsed by CDate and rewritten as yyyy-MM-dd, while empty
                    ' dates are stored as "".
                    DatabaseConnection.Execute(sSource, "UPDATE Employees SET EmployeeName=@n, EmployeeDevicePassword=@p, EmployeeRFIDNumber=@c, EmployeeDeviceGroup=@g, " &
                        "DeviceExpiryRule=@r, DeviceExpiryStartDate=@s, DeviceExpiryEndDate=@e WHERE EmployeeId=@id",
                        "@n", EmployeeName, "@p", Password, "@c", Card, "@g", UserGroup, "@r", CInt(DeviceExpiryRule),
                        "@s", If(DeviceExpiryStartDate = "", "", CDate(DeviceExpiryStartDate).ToString("yyyy-MM-dd")),
                        "@e", If(DeviceExpiryEndDate = "", "", CDate(DeviceExpiryEndDate).ToString("yyyy-MM-dd")), "@id", EmployeeId)
                    ' A USER line never touches lstBio.
                    Exit Sub
                End If
                ' Every template is stored under the same FingerIndex, so with several entries
                ' each upsert replaces the previous one in EmployeesBio while all of them are
                ' still queued.
                For Each sTemplate As String In lstBio
                    SaveBio(sSource, EmployeeId, "Fingerprint", FingerIndex, sTemplate, Status, 1)
                    ' The lambda runs inside QueueToSlaves before the next iteration, so it always
                    ' sees this iteration's sTemplate.
                    QueueToSlaves(sSource, dvSlaves, "Add User " & DeviceCode & " Fingerprint " & FingerIndex, "Add User Fingerprint",
                        Function(t) FingerprintCommand(DeviceCode, FingerIndex, sTemplate, Status, t), objErrorObj)
                Next
            Catch ex As Exception
                objErrorObj.Message = ex.Message
            End Try
        End Sub

        Public Shared Sub SaveEmployeePrivilege(ByVal EmployeeId As Integer, ByVal Privilege As String, ByVal objErrorObj As ErrorObj, ByVal sSource As String)
            DatabaseConnection.TryExecute(objErrorObj, sSource, "UPDATE Employees SET C7=@p WHERE EmployeeId=@id", "@p", Privilege, "@id", EmployeeId)
        End Sub

        ''' <summary>Stores BIODATA fingerprints (Type=1) and palms (Type=8) and queues them to the slaves.</summary>
        Public Shared Sub SaveEmployeeBioData(ByVal sSource As String, ByVal EmployeeId As Integer, ByVal lstBio As List(Of BioDataBioTemplate), ByVal objErrorObj As ErrorObj, ByVal dvSlaves As DataView, ByVal DeviceCode As String)
            Try
                For Each b As BioDataBioTemplate In lstBio
                    ' An entry with no type is neither stored nor queued.
                    If b.Biotype = "" Then Continue For
                    SaveBio(sSource, EmployeeId, b.Biotype, b.BiodataIndex, b.BiodataTemplate, b.Version, b.Valid)
                    ' Only "Palm" gets the Type=8 line, which goes to every slave type. Any other
                    ' non-empty type is sent as a fingerprint command.
                    If b.Biotype = "Palm" Then
                        QueueToSlaves(sSource, dvSlaves, "Add User " & DeviceCode & " Palm " & b.BiodataIndex, "Add User Palm",
                            Function(t) "C:UniqueId:DATA UPDATE BIODATA Pin=" & DeviceCode & vbTab & "No=0" & vbTab & "Index=" & b.BiodataIndex & vbTab & "Valid=1" & vbTab & "Duress=0" & vbTab & "Type=8" & vbTab & "MajorVer=" & b.Version.Replace(".0", "") & vbTab & "MinorVer=0" & vbTab & "Format=0" & vbTab & "Tmp=" & b.BiodataTemplate & vbLf, objErrorObj)
                    Else
                        QueueToSlaves(sSource, dvSlaves, "Add User " & DeviceCode & " Fingerprint " & b.BiodataIndex, "Add User Fingerprint",
                            Function(t) FingerprintCommand(DeviceCode, b.BiodataIndex, b.BiodataTemplate, b.Version, t), objErrorObj)
                    End If
                Next
            Catch ex As Exception
                objErrorObj.Message = ex.Message
            End Try
        End Sub

        ''' <summary>Stores FACE templates (kept encrypted as given) and queues them, decrypted with the pages' face key, to the slaves that are not Android.</summary>
        Public Shared Sub SaveEmployeeFace(ByVal sSource As String, ByVal EmployeeId As Integer, ByVal lstFace As List(Of BioDataBioTemplate), ByVal objErrorObj As ErrorObj, ByVal dvSlaves As DataView, ByVal DeviceCode As String)
            Try
                For Each b As BioDataBioTemplate In lstFace
                    ' The stored template stays as received; only the queued command carries the
                    ' decrypted text.
                    SaveBio(sSource, EmployeeId, "Face", b.BiodataIndex, b.BiodataTemplate, b.Version, b.Valid)
                    ' Decrypt returns "" on failure, and the command is then still queued to
                    ' non-Android slaves with an empty TMP.
                    Dim sFace As String = Encryption64.Decrypt(b.BiodataTemplate, "YOUR_ENCRYPTION_KEY")
                    ' SIZE is always 1648, whatever the template's length.
                    QueueToSlaves(sSource, dvSlaves, "Add User " & DeviceCode & " Face " & b.BiodataIndex, "Add User Face",
                        Function(t) If(t = "Android", "", "C:UniqueId:DATA UPDATE FACE PIN=" & DeviceCode & vbTab & "FID=" & b.BiodataIndex & vbTab & "SIZE=1648" & vbTab & "Valid=1" & vbTab & "TMP=" & sFace & vbLf), objErrorObj)
                Next
            Catch ex As Exception
                objErrorObj.Message = ex.Message
            End Try
        End Sub

        ''' <summary>Stores BIOPHOTO faces (index 121) and queues them, decrypted with the pages' face key, to the Android slaves.</summary>
        Public Shared Sub SaveEmployeeAndroidFace(ByVal sSource As String, ByVal EmployeeId As Integer, ByVal lstFace As List(Of BioDataBioTemplate), ByVal objErrorObj As ErrorObj, ByVal dvSlaves As DataView, ByVal DeviceCode As String)
            Try
                For Each b As BioDataBioTemplate In lstFace
                    ' Stored under the entry's own index, while the queued command's
                    ' DeviceFaceBioId is always "121".
                    SaveBio(sSource, EmployeeId, "Face", b.BiodataIndex, b.BiodataTemplate, b.Version, b.Valid)
                    Dim sFace As String = Encryption64.Decrypt(b.BiodataTemplate, "YOUR_ENCRYPTION_KEY")
                    ' The decrypted face is also passed as DeviceFaceBio, so the command row
                    ' carries it in two columns. SIZE is always 309520.
                    QueueToSlaves(sSource, dvSlaves, "Add User " & DeviceCode & " Face " & b.BiodataIndex, "Add User Face",
                        Function(t) If(t <> "Android", "", "C:UniqueId:DATA UPDATE BIOPHOTO PIN=" & DeviceCode & vbTab & "FileName=" & DeviceCode & ".jpg" & vbTab & "Type=2" & vbTab & "SIZE=309520" & vbTab & "Content=" & sFace & vbLf), objErrorObj, sFace, "121")
                Next
            Catch ex As Exception
                objErrorObj.Message = ex.Message
            End Try
        End Sub

        ''' <summary>Stores the user's picture (Base64) and queues it to the slaves.</summary>
        Public Shared Sub SaveEmployeeBioPic(ByVal sSource As String, ByVal EmployeeId As Integer, ByVal Content As String, ByVal objErrorObj As ErrorObj, ByVal dvSlaves As DataView, ByVal DeviceCode As String)
            ' The slaves are queued whatever the update's outcome, since nothing checks
            ' objErrorObj between the two calls.
            DatabaseConnection.TryExecute(objErrorObj, sSource, "UPDATE Employees SET BIOPhoto1=@c WHERE EmployeeId=@id", "@c", Content, "@id", EmployeeId)
            ' SIZE is the Base64 character count of Content, and the same line goes to every slave
            ' type.
            QueueToSlaves(sSource, dvSlaves, "Add User Pic " & DeviceCode, "Add User Pic",
                Function(t) "C:UniqueId:DATA UPDATE USERPIC PIN=" & DeviceCode & vbTab & "FileName=" & DeviceCode & ".jpg" & vbTab & "SIZE=" & Content.Length & vbTab & "Content=" & Content & vbLf, objErrorObj)
        End Sub

        ''' <summary>Queues a command for the terminal, Pending. Priority is not kept: the queue is handed out in order.</summary>
        Public Shared Sub AddDeviceCommand(ByVal SerialNumber As String, ByVal objDeviceCommand As DeviceCommand, ByVal CreationDate As String, ByVal ExecutionDate As String, ByVal objErrorObj As ErrorObj, ByVal sSource As String, ByVal Priority As Integer)
            Try
                With objDeviceCommand
                    ' Both date strings are cast to timestamp by the database; text it cannot
                    ' parse fails the insert, and only the message is recorded.
                    DatabaseConnection.Execute(sSource, "INSERT INTO DeviceCommands (SerialNumber, Title, Type, DeviceCommand, DeviceFaceBio, DeviceFaceBioId, CreationDate, ExecutionDate, Status) " &
                        "VALUES (@s, @ti, @ty, @c, @fb, @fi, @cd::timestamp, @ed::timestamp, 'Pending')",
                        "@s", SerialNumber, "@ti", .Title, "@ty", .Type, "@c", .DeviceCommand, "@fb", .DeviceFaceBio, "@fi", .DeviceFaceBioId, "@cd", CreationDate, "@ed", ExecutionDate)
                End With
            Catch ex As Exception
                objErrorObj.Message = ex.Message
            End Try
        End Sub

        ''' <summary>Keeps the photo (and its file name) with the log of that employee code and time.</summary>
        Public Shared Sub UpdateAttendancePhoto(ByVal objDeviceLog As DeviceLogs, ByVal bytPhoto As Byte(), ByVal objErrorObj As ErrorObj, ByVal sSource As String)
            Try
                ' The time text must match this format exactly; otherwise FormatException is
                ' caught and the photo is not stored.
                Dim d As Date = Date.ParseExact(objDeviceLog.LogDateInString, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
                ' Every log with that user and exact time gets the photo, including logs from
                ' different terminals; no match updates nothing.
                DatabaseConnection.Execute(sSource, "UPDATE " & LogTable(sSource, d) & " SET FileName=@f, AttendancePhoto=@p WHERE UserId=@u AND LogDate=@d",
                    "@f", objDeviceLog.FileName, "@p", bytPhoto, "@u", objDeviceLog.DeviceEmpCode, "@d", d)
            Catch ex As Exception
                objErrorObj.Message = ex.Message
            End Try
        End Sub

        ''' <summary>The logs of MonthDate's month not yet sent to the webhook, with their terminal's serial number.</summary>
        Public Shared Sub GetDeviceLogsToSendToClient(ByVal dsLogs As DataSet, ByVal MonthDate As String, ByVal sSource As String)
            ' Only the month and year of MonthDate matter, and CDate parses it by the current
            ' culture. The LEFT JOIN keeps logs whose device row is gone, with a NULL
            ' SerialNumber. Each row sent should then be marked with UpdateDeviceLogUpdateFlag.
            dsLogs.Tables.Add(DatabaseConnection.Query(sSource, "SELECT l.DeviceLogId, l.UserId, l.LogDate, d.SerialNumber, l.C1, l.C4, l.C5 FROM " &
                LogTable(sSource, CDate(MonthDate)) & " l LEFT JOIN Devices d ON d.DeviceId=l.DeviceId WHERE l.UpdateFlag=0 ORDER BY l.DeviceLogId"))
        End Sub

        Public Shared Sub UpdateDeviceLogUpdateFlag(ByVal DeviceLogId As String, ByVal MonthDate As String, ByVal sSource As String)
            ' MonthDate must name the same month used when fetching; another month updates a
            ' different table, where that id may be another log.
            DatabaseConnection.Execute(sSource, "UPDATE " & LogTable(sSource, CDate(MonthDate)) & " SET UpdateFlag=1 WHERE DeviceLogId=@id", "@id", CInt(DeviceLogId))
        End Sub

    End Class

End Namespace
