Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' The served program's own loops (Global.asax ProcessDeviceLogs and ProcessLogsForWebHook, every ~100 ms) file
''' what the tests put in the dump tables; the tests wait for the outcome in the database.
''' </summary>
Public Class BackgroundTests
    Implements IDisposable

    ''' <summary>
    ''' The settings row as it was before the constructor raised the licence limits; Dispose writes
    ''' these five columns back. Tests also change the limit and the webhook settings, and restoring
    ''' them here keeps one test's changes from reaching the next.
    ''' </summary>
    Private ReadOnly Saved As DataRow

    ''' <summary>
    ''' xUnit builds a new instance for each Fact, so this runs before every test. A page is
    ''' requested first so the served program is up before the tests wait on its loops.
    ''' </summary>
    Public Sub New()
        Call New Browser().Open("Default.aspx")
        Saved = Db.Query("SELECT LDevices, LEmployees, WebhookURL, WebhookEncryptionPassword, WebhookBackMonthProcess FROM MasterSettings").Rows(0)
        ' These limits are set high so the test terminals and employees stay under them.
        ' LogsWaitWhileTerminalsExceedTheLicenceLimit shows that while LDevices is exceeded, dump
        ' rows are held back.
        Db.Query("UPDATE MasterSettings SET LDevices=1000, LEmployees=100000")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Db.Query("UPDATE MasterSettings SET LDevices=@d, LEmployees=@e, WebhookURL=@u, WebhookEncryptionPassword=@p, WebhookBackMonthProcess=@b",
            "@d", Saved("LDevices"), "@e", Saved("LEmployees"), "@u", Saved("WebhookURL"), "@p", Saved("WebhookEncryptionPassword"), "@b", Saved("WebhookBackMonthProcess"))
    End Sub

    ''' <summary>
    ''' Shared by every test, so serials and pins vary from call to call. Each test finds its own
    ''' rows by these codes.
    ''' </summary>
    Private Shared ReadOnly Rnd As New Random()

    ''' <summary>
    ''' Adds six digits from 100000 to 999998, because the upper bound of Next is exclusive. For
    ''' example, NewCode("BGA") could give "BGA482913", and NewCode("") gives a bare six-digit pin.
    ''' </summary>
    Private Shared Function NewCode(ByVal prefix As String) As String
        Return prefix & Rnd.Next(100000, 999999).ToString()
    End Function

    ''' <summary>A terminal of the test's own; activated when a DeviceActivation row matches its code.</summary>
    Private Shared Function Terminal(ByVal serial As String, Optional ByVal activated As Boolean = True, Optional ByVal masterId As Integer = 0) As Integer
        ' The activation row carries the same code, 'ACT-' followed by the serial, as the Devices
        ' row below, so the two match. With activated False, the device holds the code but has no
        ' row to match, which is the case the W-Error tests need.
        If activated Then Db.Query("INSERT INTO DeviceActivation (SerialNumber, ActivationCode) VALUES (@s, 'ACT-' || @s)", "@s", serial)
        ' RETURNING hands back the new DeviceId in the same statement. MasterId stays 0 unless
        ' given; the master/slave test sets the slave's MasterId to the master's DeviceId.
        Return CInt(Db.Scalar("INSERT INTO Devices (SerialNumber, DeviceActivationCode, MasterId) VALUES (@s, 'ACT-' || @s, @m) RETURNING DeviceId", "@s", serial, "@m", masterId))
    End Function

    Private Shared Function LogTable(ByVal d As Date) As String
        ' The database function names the log table for the month and year of d, and only those
        ' two parts are used. The name is concatenated into the tests' SQL, so it must come from
        ' here and not from test input.
        Return CStr(Db.Scalar("SELECT DeviceLogTable(@m, @y)", "@m", d.Month, "@y", d.Year))
    End Function

    ''' <summary>
    ''' Polls every 100 ms until check passes, and returns False on timeout so the caller's Assert
    ''' fails. The extra check after the deadline catches an outcome that lands during the last
    ''' sleep. With the default of 15 seconds, check runs about 150 times.
    ''' </summary>
    Private Shared Function WaitFor(ByVal check As Func(Of Boolean), Optional ByVal seconds As Integer = 15) As Boolean
        Dim until = Now.AddSeconds(seconds)
        While Now < until
            If check() Then Return True
            Threading.Thread.Sleep(100)
        End While
        Return check()
    End Function

    ''' <summary>
    ''' True once no row with that id remains, because Scalar gives Nothing when the query returns
    ''' no row. The table and column names are concatenated, so only the tests' own constants are
    ''' passed.
    ''' </summary>
    Private Shared Function Gone(ByVal table As String, ByVal idColumn As String, ByVal id As Object) As Boolean
        Return WaitFor(Function() Db.Scalar("SELECT 1 FROM " & table & " WHERE " & idColumn & "=@id", "@id", id) Is Nothing)
    End Function

    ''' <summary>The first row of the query once it equals expected (or whatever it is after 15 s): the loops update a
    ''' terminal's stamps and status just after they delete its dump row.</summary>
    Private Shared Function Settled(ByVal expected As Object(), ByVal sql As String, ByVal ParamArray args() As Object) As Object()
        ' Holds the row from the latest poll, so after a timeout the caller's Assert.Equal
        ' compares against the real values and reports the difference.
        Dim row As Object() = Nothing
        WaitFor(Function()
                    Dim dt = Db.Query(sql, args)
                    row = If(dt.Rows.Count = 0, Nothing, dt.Rows(0).ItemArray)
                    ' SequenceEqual compares each item with Equals, so types must match as well as
                    ' text. The string "0" is not equal to the integer 0, which is why the
                    ' expected arrays mix strings and numbers.
                    Return row IsNot Nothing AndAlso row.SequenceEqual(expected)
                End Function)
        Return row
    End Function

    ''' <summary>
    ''' The dump name is built from the stamp and the serial, for example "ATTLOG_5001_BGA482913".
    ''' The tests expect the terminal's TransactionStamp to become that stamp once the row is filed.
    ''' The data is one log per LF-terminated line of tab-separated fields, starting with pin and
    ''' time.
    ''' </summary>
    Private Shared Function PushLogs(ByVal serial As String, ByVal stamp As String, ByVal data As String) As Object
        Return Db.Scalar("INSERT INTO DeviceTransactionDump (DeviceTransactionName, DeviceTransactionData) VALUES (@n, @d) RETURNING DeviceTransactionId",
            "@n", "ATTLOG_" & stamp & "_" & serial, "@d", data)
    End Function

    ''' <summary>
    ''' Works like PushLogs for the operation dump, with the name "OPERLOG_{stamp}_{serial}". Its
    ''' stamp is expected to end up in the terminal's OpStamp.
    ''' </summary>
    Private Shared Function PushOperations(ByVal serial As String, ByVal stamp As String, ByVal data As String) As Object
        Return Db.Scalar("INSERT INTO DeviceUserDump (DeviceUserName, DeviceUserData) VALUES (@n, @d) RETURNING DeviceUserId",
            "@n", "OPERLOG_" & stamp & "_" & serial, "@d", data)
    End Function

    <Fact>
    Public Sub AttendanceLinesLandInTheMonthTableAndLeaveTheDump()
        Dim serial = NewCode("BGA"), pin = NewCode("")
        Dim deviceId = Terminal(serial)
        ' The third field decides the direction and is stored in C4, and the fourth is stored in
        ' C5. In the first line, 0 and 1 give "in", "0" and "1"; in the second, 1 and 15 give
        ' "out", "1" and "15".
        Dim dump = PushLogs(serial, "5001", pin & vbTab & "2025-03-10 08:00:00" & vbTab & "0" & vbTab & "1" & vbTab & "0" & vbTab & "0" & vbLf &
                                            pin & vbTab & "2025-03-10 17:30:00" & vbTab & "1" & vbTab & "15" & vbTab & "0" & vbTab & "0" & vbLf)
        Assert.True(Gone("DeviceTransactionDump", "DeviceTransactionId", dump))
        Dim logs = Db.Query("SELECT LogDate, C1, C4, C5, UpdateFlag FROM " & LogTable(#3/10/2025#) & " WHERE DeviceId=@d AND UserId=@u ORDER BY LogDate", "@d", deviceId, "@u", pin)
        Assert.Equal(2, logs.Rows.Count)
        ' UpdateFlag 0 marks a log not yet acknowledged by a webhook; the webhook test sees it
        ' turn 1 after a success answer.
        Assert.Equal({#3/10/2025 8:00:00 AM#, "in", "0", "1", 0}, logs.Rows(0).ItemArray)
        Assert.Equal({#3/10/2025 5:30:00 PM#, "out", "1", "15", 0}, logs.Rows(1).ItemArray)
        Dim device As Object() = {"5001", "Valid"}
        ' Settled and not a plain read, because the stamps and status are written just after the
        ' dump row is deleted, so Gone can pass before they change.
        Assert.Equal(device, Settled(device, "SELECT TransactionStamp, ActivationStatus FROM Devices WHERE DeviceId=@d", "@d", deviceId))
    End Sub

    <Fact>
    Public Sub LogsOnATerminalSetToOutAreOutAndALogFiledTwiceIsKeptOnce()
        Dim serial = NewCode("BGO"), pin = NewCode("")
        Dim deviceId = Terminal(serial)
        ' The terminal's direction overrides the line: the third field 0 would give "in", but the
        ' stored C1 is "out".
        Db.Query("UPDATE Devices SET DeviceDirection='out' WHERE DeviceId=@d", "@d", deviceId)
        Dim line = pin & vbTab & "2025-03-11 08:00:00" & vbTab & "0" & vbTab & "1" & vbTab & "0" & vbTab & "0" & vbLf
        Assert.True(Gone("DeviceTransactionDump", "DeviceTransactionId", PushLogs(serial, "6001", line)))
        Assert.True(Gone("DeviceTransactionDump", "DeviceTransactionId", PushLogs(serial, "6002", line)))
        ' The same line arrives twice under stamps 6001 and 6002. string_agg returns "out" and not
        ' "out,out", which shows a single row was kept, while the stamp still moves to the later
        ' one.
        Assert.Equal("out", Db.Scalar("SELECT string_agg(C1, ',') FROM " & LogTable(#3/11/2025#) & " WHERE DeviceId=@d", "@d", deviceId))
        Assert.Equal("6002", Db.Scalar("SELECT TransactionStamp FROM Devices WHERE DeviceId=@d", "@d", deviceId))
    End Sub

    <Fact>
    Public Sub LogsWaitWhileTerminalsExceedTheLicenceLimit()
        Dim serial = NewCode("BGL"), pin = NewCode("")
        Dim deviceId = Terminal(serial)
        ' With LDevices at 0, the count of terminals is over the limit, so the dump row must stay
        ' unfiled.
        Db.Query("UPDATE MasterSettings SET LDevices=0")
        Dim dump = PushLogs(serial, "7001", pin & vbTab & "2025-03-12 08:00:00" & vbTab & "0" & vbTab & "1" & vbTab & "0" & vbTab & "0" & vbLf)
        ' 1.5 seconds gives the loops about fifteen rounds, at the ~100 ms noted above, to wrongly
        ' file the row before the two checks below.
        Threading.Thread.Sleep(1500)
        Assert.NotNull(Db.Scalar("SELECT 1 FROM DeviceTransactionDump WHERE DeviceTransactionId=@id", "@id", dump))
        Assert.Null(Db.Scalar("SELECT 1 FROM " & LogTable(#3/12/2025#) & " WHERE DeviceId=@d", "@d", deviceId))
        ' Raising the limit again releases the waiting row; no new push is made, so the same dump
        ' id is expected to go.
        Db.Query("UPDATE MasterSettings SET LDevices=1000")
        Assert.True(Gone("DeviceTransactionDump", "DeviceTransactionId", dump))
        Assert.NotNull(Db.Scalar("SELECT 1 FROM " & LogTable(#3/12/2025#) & " WHERE DeviceId=@d AND UserId=@u", "@d", deviceId, "@u", pin))
    End Sub

    <Fact>
    Public Sub ADumpRowWithoutStampAndSerialHoldsUpNoLaterLogs()
        Dim serial = NewCode("BGM"), pin = NewCode("")
        Dim deviceId = Terminal(serial)
        ' A name with no stamp or serial part, and empty data. The test needs only the later,
        ' valid row below to be filed; whether this row is removed is not checked.
        Dim bad = Db.Scalar("INSERT INTO DeviceTransactionDump (DeviceTransactionName, DeviceTransactionData) VALUES ('ATTLOG', '') RETURNING DeviceTransactionId")
        Try
            Assert.True(Gone("DeviceTransactionDump", "DeviceTransactionId", PushLogs(serial, "9001", pin & vbTab & "2025-03-14 08:00:00" & vbTab & "0" & vbTab & "1" & vbTab & "0" & vbTab & "0" & vbLf)))
            Assert.NotNull(Db.Scalar("SELECT 1 FROM " & LogTable(#3/14/2025#) & " WHERE DeviceId=@d AND UserId=@u", "@d", deviceId, "@u", pin))
        Finally
            ' Removed here in any case, so a row the loops may leave behind does not reach later
            ' tests.
            Db.Query("DELETE FROM DeviceTransactionDump WHERE DeviceTransactionId=@id", "@id", bad)
        End Try
    End Sub

    <Fact>
    Public Sub DumpsOfTerminalsWithoutActivationOrUnknownAreDropped()
        Dim serial = NewCode("BGW"), pin = NewCode("")
        Dim deviceId = Terminal(serial, activated:=False)
        Dim logs = PushLogs(serial, "8001", pin & vbTab & "2025-03-13 08:00:00" & vbTab & "0" & vbTab & "1" & vbTab & "0" & vbTab & "0" & vbLf)
        Dim ops = PushOperations(serial, "8002", "USER PIN=" & pin & vbTab & "Name=Nobody" & vbLf)
        ' The serial comes from a new code and is never inserted into Devices, so the loops know
        ' no terminal for it.
        Dim unknown = PushLogs(NewCode("BGX"), "8003", pin & vbTab & "2025-03-13 09:00:00" & vbTab & "0" & vbTab & "1" & vbTab & "0" & vbTab & "0" & vbLf)
        Assert.True(Gone("DeviceTransactionDump", "DeviceTransactionId", logs))
        Assert.True(Gone("DeviceUserDump", "DeviceUserId", ops))
        Assert.True(Gone("DeviceTransactionDump", "DeviceTransactionId", unknown))
        ' All three dump rows are gone, yet no log and no employee were made from them: the rows
        ' are dropped, not filed.
        Assert.Null(Db.Scalar("SELECT 1 FROM " & LogTable(#3/13/2025#) & " WHERE UserId=@u", "@u", pin))
        Assert.Null(Db.Scalar("SELECT 1 FROM Employees WHERE EmployeeCodeInDevice=@u", "@u", pin))
        ' The stamps stay "0" because nothing was filed for them, and the terminal without a
        ' matching activation is marked W-Error.
        Dim device As Object() = {"W-Error", "0", "0"}
        Assert.Equal(device, Settled(device, "SELECT ActivationStatus, TransactionStamp, OpStamp FROM Devices WHERE DeviceId=@d", "@d", deviceId))
    End Sub

    <Fact>
    Public Sub APhotoOfATerminalWithoutActivationMarksItWError()
        Dim serial = NewCode("BGP"), pin = NewCode("")
        Dim deviceId = Terminal(serial, activated:=False)
        ' The photo dump name is "photostamp" plus the stamp and serial, here "photostamp9001_"
        ' followed by the serial.
        Dim photo = Db.Scalar("INSERT INTO AttendancePhotoDump (AttendancePhotoName, AttendancePhotoData) VALUES (@n, @d) RETURNING AttendancePhotoId",
            "@n", "photostamp9001_" & serial, "@d", PhotoData("20250314080000-" & pin & ".jpg", serial, {1, 2, 3}))
        Assert.True(Gone("AttendancePhotoDump", "AttendancePhotoId", photo))
        ' As with logs, the photo is dropped and AttPhotoStamp stays "0".
        Dim device As Object() = {"W-Error", "0"}
        Assert.Equal(device, Settled(device, "SELECT ActivationStatus, AttPhotoStamp FROM Devices WHERE DeviceId=@d", "@d", deviceId))
    End Sub

    ''' <summary>An uploaded photo as the terminal posts it: its header lines, then the JPEG bytes.</summary>
    Private Shared Function PhotoData(ByVal fileName As String, ByVal serial As String, ByVal jpeg As Byte()) As Byte()
        Dim header = Encoding.ASCII.GetBytes("PIN=" & fileName & vbLf & "SN=" & serial & vbLf & "size=" & jpeg.Length & vbLf & "CMD=uploadphoto" & vbLf)
        Return header.Concat(jpeg).ToArray()
    End Function

    <Fact>
    Public Sub APhotoIsKeptWithItsLog()
        Dim serial = NewCode("BGF"), pin = NewCode("")
        Dim deviceId = Terminal(serial)
        ' The log is filed first, because the photo is stored on an existing log row whose time
        ' and pin match the photo's file name.
        Assert.True(Gone("DeviceTransactionDump", "DeviceTransactionId", PushLogs(serial, "9101", pin & vbTab & "2025-04-11 09:15:00" & vbTab & "0" & vbTab & "15" & vbTab & "0" & vbTab & "0" & vbLf)))
        ' The bytes include &HA and &HD (LF and CR). The check on AttendancePhoto below therefore
        ' shows that the bytes after the header are stored exactly, not split or trimmed at line
        ' ends.
        Dim jpeg As Byte() = {&HFF, &HD8, &HFF, &HE0, &HA, &HD, &HFF, &HD9}
        Dim photo = Db.Scalar("INSERT INTO AttendancePhotoDump (AttendancePhotoName, AttendancePhotoData) VALUES (@n, @d) RETURNING AttendancePhotoId",
            "@n", "photostamp9102_" & serial, "@d", PhotoData("20250411091500-" & pin & ".jpg", serial, jpeg))
        Assert.True(Gone("AttendancePhotoDump", "AttendancePhotoId", photo))
        Dim log = Db.Query("SELECT FileName, AttendancePhoto FROM " & LogTable(#4/11/2025#) & " WHERE DeviceId=@d AND UserId=@u", "@d", deviceId, "@u", pin).Rows(0)
        Assert.Equal("20250411091500-" & pin & ".jpg", log("FileName"))
        Assert.Equal(jpeg, CType(log("AttendancePhoto"), Byte()))
        Dim device As Object() = {"9102", "Valid"}
        Assert.Equal(device, Settled(device, "SELECT AttPhotoStamp, ActivationStatus FROM Devices WHERE DeviceId=@d", "@d", deviceId))
    End Sub

    <Fact>
    Public Sub UserAndFingerprintMakeAnEmployeeAndAreQueuedToTheSlave()
        Dim master = NewCode("BGM"), slave = NewCode("BGS"), pin = NewCode("")
        ' The master gets MasterId 1, and the slave's MasterId is the master's DeviceId. Lines
        ' pushed by the master are expected to be queued for the slave only, as the check on the
        ' master's serial shows.
        Dim masterId = Terminal(master, masterId:=1)
        Terminal(slave, masterId:=masterId)
        Dim ops = PushOperations(master, "9201",
            "USER PIN=" & pin & vbTab & "Name=Ann Lee" & vbTab & "Pri=14" & vbTab & "Passwd=123" & vbTab & "Card=4567" & vbTab & "Grp=2" & vbTab & "TZ=0000000000000000" & vbTab &
            "Verify=0" & vbTab & "ViceCard=" & vbTab & "Expires=1" & vbTab & "StartDatetime=2026-01-01" & vbTab & "EndDatetime=2026-12-31" & vbLf &
            "FP PIN=" & pin & vbTab & "FID=6" & vbTab & "Size=8" & vbTab & "Valid=1" & vbTab & "TMP=QUJDREVGR0g=" & vbLf)
        Assert.True(Gone("DeviceUserDump", "DeviceUserId", ops))
        Dim emp = Db.Query("SELECT EmployeeId, EmployeeName, EmployeeDevicePassword, EmployeeRFIDNumber, EmployeeDeviceGroup, C7, DeviceExpiryRule, DeviceExpiryStartDate, DeviceExpiryEndDate " &
            "FROM Employees WHERE EmployeeCodeInDevice=@p", "@p", pin).Rows(0)
        ' Skip(1) drops the generated EmployeeId. The fields map as Passwd to the password, Card
        ' to the RFID number, Grp to the device group, Pri to C7 ("14") and Expires to
        ' DeviceExpiryRule (1), and the start and end dates are kept as text.
        Assert.Equal({"Ann Lee", "123", "4567", "2", "14", 1, "2026-01-01", "2026-12-31"}, emp.ItemArray.Skip(1).ToArray())
        Assert.Equal("2", Db.Scalar("SELECT DeviceGroup FROM DeviceUsers WHERE DeviceId=@d AND EmployeeId=@e", "@d", masterId, "@e", emp("EmployeeId")))
        ' FID becomes BioId 6 and TMP is stored as given. BioVersion is "9", a value that appears
        ' nowhere in the pushed line.
        Assert.Equal({6, "QUJDREVGR0g=", "9"}, Db.Query("SELECT BioId, Bio, BioVersion FROM EmployeesBio WHERE EmployeeId=@e AND BioType='Fingerprint'", "@e", emp("EmployeeId")).Rows(0).ItemArray)
        Dim commands = Db.Query("SELECT Title, Type, DeviceCommand, Status FROM DeviceCommands WHERE SerialNumber=@s ORDER BY DeviceCommandId", "@s", slave)
        Assert.Equal(2, commands.Rows.Count)
        ' The queued USER line drops the TZ and ViceCard fields of the pushed line, keeps the rest
        ' in their order and is prefixed with "C:UniqueId:DATA ".
        Assert.Equal({"Add User " & pin, "Add User", "C:UniqueId:DATA USER PIN=" & pin & vbTab & "Name=Ann Lee" & vbTab & "Pri=14" & vbTab & "Passwd=123" & vbTab & "Card=4567" & vbTab & "Grp=2" & vbTab &
            "Verify=0" & vbTab & "Expires=1" & vbTab & "StartDatetime=2026-01-01" & vbTab & "EndDatetime=2026-12-31" & vbLf, "Pending"}, commands.Rows(0).ItemArray)
        ' In the queued FP line, Valid comes before Size, and Size is 12, the length in characters
        ' of the TMP text, where the pushed line said 8.
        Assert.Equal({"Add User " & pin & " Fingerprint 6", "Add User Fingerprint", "C:UniqueId:DATA FP PIN=" & pin & vbTab & "FID=6" & vbTab & "Valid=1" & vbTab & "Size=12" & vbTab & "TMP=QUJDREVGR0g=" & vbLf, "Pending"},
            commands.Rows(1).ItemArray)
        Assert.Null(Db.Scalar("SELECT 1 FROM DeviceCommands WHERE SerialNumber=@s", "@s", master))
        Dim device As Object() = {"9201", "Valid"}
        Assert.Equal(device, Settled(device, "SELECT OpStamp, ActivationStatus FROM Devices WHERE DeviceId=@d", "@d", masterId))
    End Sub

    <Fact>
    Public Sub AUserLineUpdatesAKnownEmployeeAndAStandaloneTerminalQueuesNothing()
        Dim serial = NewCode("BGU"), pin = NewCode("")
        Dim deviceId = Terminal(serial)
        ' An employee with this device code already exists, so the USER line must update it rather
        ' than add a second one, as the COUNT below checks.
        Dim empId = Db.Scalar("INSERT INTO Employees (EmployeeName, EmployeeCode, EmployeeCodeInDevice, C7) VALUES ('Old', @c, @c, '0') RETURNING EmployeeId", "@c", pin)
        Dim ops = PushOperations(serial, "9301", "USER PIN=" & pin & vbTab & "Name=New" & vbTab & "Pri=14" & vbTab & "Passwd=" & vbTab & "Card=" & vbTab & "Grp=1" & vbLf)
        Assert.True(Gone("DeviceUserDump", "DeviceUserId", ops))
        ' The name and Pri are taken from the line. With no Expires field, DeviceExpiryRule comes
        ' out 0.
        Assert.Equal({"New", "14", 0}, Db.Query("SELECT EmployeeName, C7, DeviceExpiryRule FROM Employees WHERE EmployeeId=@e", "@e", empId).Rows(0).ItemArray)
        Assert.Equal(1L, Db.Scalar("SELECT COUNT(*) FROM Employees WHERE EmployeeCodeInDevice=@c", "@c", pin))
        Assert.NotNull(Db.Scalar("SELECT 1 FROM DeviceUsers WHERE DeviceId=@d AND EmployeeId=@e", "@d", deviceId, "@e", empId))
        ' The tab after the pin in the pattern keeps it from matching a longer pin that starts
        ' with the same digits. No command appears because this terminal is standalone and has no
        ' slaves.
        Assert.Null(Db.Scalar("SELECT 1 FROM DeviceCommands WHERE DeviceCommand LIKE @p", "@p", "%PIN=" & pin & vbTab & "%"))
    End Sub

    <Fact>
    Public Sub AnOperationLogLineIsKept()
        Dim serial = NewCode("BGK")
        Terminal(serial)
        ' An OPLOG line: the number after OPLOG becomes OperationNo (4), and the third tab field
        ' becomes OperationTime.
        Dim ops = PushOperations(serial, "9401", "OPLOG 4" & vbTab & "0" & vbTab & "2025-05-06 10:20:30" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbLf)
        Assert.True(Gone("DeviceUserDump", "DeviceUserId", ops))
        Assert.Equal({4, #5/6/2025 10:20:30 AM#}, Db.Query("SELECT OperationNo, OperationTime FROM DeviceOperationLogs WHERE SerialNumber=@s", "@s", serial).Rows(0).ItemArray)
        Dim device As Object() = {"9401"}
        Assert.Equal(device, Settled(device, "SELECT OpStamp FROM Devices WHERE SerialNumber=@s", "@s", serial))
    End Sub

    ''' <summary>A webhook of the test's own on 127.0.0.1: records each body and answers with reply(body). No thread waits on it.</summary>
    Private Class Hook
        Implements IDisposable
        Public ReadOnly Url As String
        Public ReadOnly Bodies As New List(Of String)
        ''' <summary>
        ''' Answers arrive on thread-pool callbacks while the test thread reads Bodies, which is why
        ''' every use of Bodies takes its lock.
        ''' </summary>
        Private ReadOnly Listener As New HttpListener
        Private ReadOnly Reply As Func(Of String, String)

        Public Sub New(ByVal reply As Func(Of String, String))
            Me.Reply = reply
            ' A listener on port 0 makes the system pick a free loopback port. It is stopped at
            ' once, so HttpListener can register that port. The prefix ends in a slash, as
            ' HttpListener requires.
            Dim probe As New TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            Url = "http://127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port & "/hook/"
            probe.Stop()
            Listener.Prefixes.Add(Url)
            Listener.Start()
            ' Only one BeginGetContext is started here; each Answer starts the next one, so
            ' requests are taken one after another for the life of the hook.
            Listener.BeginGetContext(AddressOf Answer, Nothing)
        End Sub

        Private Sub Answer(ByVal ar As IAsyncResult)
            Try
                Dim ctx = Listener.EndGetContext(ar)
                ' The next wait is started before this request is handled, so a slow reply does
                ' not keep the following post from being accepted.
                Listener.BeginGetContext(AddressOf Answer, Nothing)
                Dim body = New StreamReader(ctx.Request.InputStream).ReadToEnd()
                SyncLock Bodies
                    Bodies.Add(body)
                End SyncLock
                ' The reply function picks the answer from the body, which is how a test makes
                ' some logs succeed and others fail.
                Dim bytes = Encoding.UTF8.GetBytes(Reply(body))
                ctx.Response.ContentType = "application/json"
                ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
                ctx.Response.Close()
            Catch ex As Exception
            End Try
        End Sub

        Public Function Received(ByVal match As Func(Of String, Boolean)) As Integer
            SyncLock Bodies
                ' Counts every matching post, including retries, which lets the tests tell a log
                ' sent once from one sent repeatedly.
                Return Bodies.Where(match).Count()
            End SyncLock
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Listener.Close()
        End Sub
    End Class

    ''' <summary>
    ''' Reads the UpdateFlag of the log for this terminal and pin in the given month table: 0
    ''' before, and 1 after, a webhook answered success.
    ''' </summary>
    Private Shared Function FlagOf(ByVal table As String, ByVal deviceId As Integer, ByVal pin As String) As Object
        Return Db.Scalar("SELECT UpdateFlag FROM " & table & " WHERE DeviceId=@d AND UserId=@u", "@d", deviceId, "@u", pin)
    End Function

    <Fact>
    Public Sub TheWebhookMarksALogSentOnlyWhenItsAnswerIsSuccess()
        Dim serial = NewCode("BGH"), pinOk = NewCode(""), pinNo = NewCode("")
        Dim deviceId = Terminal(serial)
        ' The current time cut to the whole minute, so seconds are zero and at.ToString gives
        ' exactly the LogDateTime text expected in the posted body.
        Dim at = Now.Date.AddHours(Now.Hour).AddMinutes(Now.Minute)
        Dim table = LogTable(at)
        Using hook As New Hook(Function(body) If(body.Contains("""UserId"": """ & pinOk & """"), "{""Message"":""success""}", "{""Message"":""failed""}"))
            Assert.True(Gone("DeviceTransactionDump", "DeviceTransactionId", PushLogs(serial, "9501",
                pinOk & vbTab & at.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & "0" & vbTab & "1" & vbTab & "0" & vbTab & "0" & vbLf &
                pinNo & vbTab & at.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & "1" & vbTab & "15" & vbTab & "0" & vbTab & "0" & vbLf)))
            ' No URL: nothing is sent.
            Db.Query("UPDATE MasterSettings SET WebhookURL=''")
            ' With WebhookURL empty, one second of loop rounds must post nothing, so both flags
            ' stay 0.
            Threading.Thread.Sleep(1000)
            Assert.Equal(0, FlagOf(table, deviceId, pinOk))
            Assert.Equal(0, FlagOf(table, deviceId, pinNo))

            Db.Query("UPDATE MasterSettings SET WebhookURL=@u, WebhookEncryptionPassword='', WebhookBackMonthProcess=0", "@u", hook.Url)
            Assert.True(WaitFor(Function() CInt(FlagOf(table, deviceId, pinOk)) = 1))
            ' The failing log is posted at least twice because its flag stays 0 after a failed
            ' answer, while the successful log is posted exactly once, as the next checks show.
            Assert.True(WaitFor(Function() hook.Received(Function(b) b.Contains(pinNo)) >= 2))
            Assert.Equal(0, FlagOf(table, deviceId, pinNo))
            ' The pattern fixes the exact body text, including the spacing after some commas and
            ' not after others. Fourth field 1 gives TransactionMode Fingerprint, and third field
            ' 0 gives Direction in.
            Assert.Equal(1, hook.Received(Function(b) Text.RegularExpressions.Regex.IsMatch(b, "^\{""UserId"": """ & pinOk & """, ""LogDateTime"": """ & at.ToString("yyyy-MM-dd HH:mm:ss") &
                """, ""SerialNumber"": """ & serial & """,""TransactionMode"": ""Fingerprint"",""Direction"": ""in""\}$")))
            ' For the other log, fourth field 15 gives Face, and third field 1 gives out.
            Assert.True(WaitFor(Function() hook.Received(Function(b) b.Contains("""UserId"": """ & pinNo & """") AndAlso b.Contains("""TransactionMode"": ""Face"",""Direction"": ""out""}")) >= 1))
        End Using
    End Sub

    <Fact>
    Public Sub WithAPasswordTheWebhookGetsTheLogEncrypted()
        Dim serial = NewCode("BGE"), pin = NewCode("")
        Dim deviceId = Terminal(serial)
        Dim at = Now.Date.AddHours(Now.Hour).AddMinutes(Now.Minute)
        ' An encrypted log is posted as a single "data" member holding Base64 text, with a space
        ' before the closing brace. Group 1 captures that text for Decrypt.
        Dim wrapped = "^\{""data"": ""([^""]+)"" \}$"
        ' The hook answers success only when the decrypted body contains the pin. If the body has
        ' no wrapper or does not decrypt, Decrypt returns "" and the answer is failed.
        Using hook As New Hook(Function(body) If(Decrypt("hook-secret", Text.RegularExpressions.Regex.Match(body, wrapped).Groups(1).Value).Contains(pin), "{""Message"":""success""}", "{""Message"":""failed""}"))
            Db.Query("UPDATE MasterSettings SET WebhookURL=@u, WebhookEncryptionPassword=@p, WebhookBackMonthProcess=0",
                "@u", hook.Url, "@p", eBioServerLibrary.Utilities.EncryptPassword.getEncryptedPassword("hook-secret"))
            Assert.True(Gone("DeviceTransactionDump", "DeviceTransactionId", PushLogs(serial, "9601",
                pin & vbTab & at.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & "0" & vbTab & "1" & vbTab & "0" & vbTab & "0" & vbLf)))
            Assert.True(WaitFor(Function() CInt(FlagOf(LogTable(at), deviceId, pin)) = 1))
            Dim plain As New List(Of String)
            SyncLock hook.Bodies
                For Each body In hook.Bodies
                    Dim m = Text.RegularExpressions.Regex.Match(body, wrapped)
                    ' Every post must be wrapped. The body is passed as the assertion's message,
                    ' so a plain post shows up in the failure.
                    Assert.True(m.Success, body)
                    plain.Add(Decrypt("hook-secret", m.Groups(1).Value))
                Next
            End SyncLock
            Assert.Contains(plain, Function(p) Text.RegularExpressions.Regex.IsMatch(p, "^\{""UserId"": """ & pin & """, ""LogDateTime"": """ & at.ToString("yyyy-MM-dd HH:mm:ss") &
                """, ""SerialNumber"": """ & serial & """,""TransactionMode"": ""Fingerprint"",""Direction"": ""in""\}$"))
        End Using
    End Sub

    ''' <summary>AES-256-CBC under SHA-256 of the password; Base64 of the IV followed by the cipher text ("" for anything else).</summary>
    Private Shared Function Decrypt(ByVal password As String, ByVal data As String) As String
        ' Any failure, such as bad Base64, data too short for an IV, or a wrong key or padding, is
        ' caught and gives "".
        Try
            Dim bytes = Convert.FromBase64String(data)
            Using aes As Aes = Aes.Create(), sha As SHA256 = SHA256.Create()
                ' SHA-256 turns the UTF-8 password into 32 bytes, which makes this AES-256.
                ' Aes.Create defaults to CBC with PKCS7 padding.
                aes.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(password))
                ' The first 16 bytes are the IV, and TransformFinalBlock decrypts everything from
                ' byte 16 on. For 48 bytes of data, that is 32 bytes of cipher text, or two
                ' blocks.
                aes.IV = bytes.Take(16).ToArray()
                Return Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(bytes, 16, bytes.Length - 16))
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function

End Class
