Imports System.Text.RegularExpressions
Imports eBioServerLibrary.Utilities

Public Class UploadTests

    ''' <summary>
    ''' xUnit creates a new instance of the class for each test, so each test gets its own Tag and
    ''' its terminals and employees carry names no other test uses.
    ''' </summary>
    Private ReadOnly Tag As String = Guid.NewGuid().ToString("N").Substring(0, 8)

    ''' <summary>A terminal of the test's own; returns its DeviceId.</summary>
    Private Function NewDevice(ByVal name As String, Optional ByVal faceType As String = "", Optional ByVal masterId As Integer = 0) As Integer
        ' Name plus Tag is stored as both short name and serial number, which is how Commands
        ' finds a terminal's queue by the same name; tests pass 1 for a terminal used as master
        ' and the master's DeviceId for a slave.
        Return CInt(Db.Scalar("INSERT INTO Devices (DeviceSName, SerialNumber, FaceDeviceType, MasterId) VALUES (@n, @n, @f, @m) RETURNING DeviceId",
            "@n", name & Tag, "@f", faceType, "@m", masterId))
    End Function

    ''' <summary>An employee with a card, an expiry rule and a fingerprint (finger 6); returns its EmployeeId.</summary>
    Private Function NewEmployee(ByVal pin As String) As Integer
        ' The employee code is pin plus Tag; the card, device password and expiry dates stored
        ' here are what the queued user lines carry.
        Dim id = CInt(Db.Scalar("INSERT INTO Employees (EmployeeName, EmployeeCode, EmployeeCodeInDevice, EmployeeRFIDNumber, EmployeeDevicePassword, DeviceExpiryRule, DeviceExpiryStartDate, DeviceExpiryEndDate) " &
            "VALUES ('Ann', @c, @c, '12345', '77', 1, '2026-01-01', '2026-12-31') RETURNING EmployeeId", "@c", pin & Tag))
        ' Finger 6 with BioVersion '10.0'; the Android upload expects MajorVer=10 and MinorVer=0
        ' for it.
        Db.Query("INSERT INTO EmployeesBio (EmployeeId, BioId, BioType, Bio, BioVersion) VALUES (@id, 6, 'Fingerprint', 'FPTMPL', '10.0')", "@id", id)
        Return id
    End Function

    Private Function Commands(ByVal name As String) As String()
        ' Commands come back in DeviceCommandId order, the order they were queued in.
        Return Db.Query("SELECT DeviceCommand FROM DeviceCommands WHERE SerialNumber=@s ORDER BY DeviceCommandId", "@s", name & Tag).
            Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray()
    End Function

    ''' <summary>The tick-box value of the grid row that shows this text in one of its cells.</summary>
    Friend Shared Function RowOf(ByVal b As Browser, ByVal grid As String, ByVal text As String) As String
        ' Each grid row opens with a tick box named grid$sel whose value is the row key, and the
        ' lazy (.*?)</tr> takes the rest of that row only; Regex.Escape keeps the $ in the grid
        ' name literal.
        For Each m As Match In Regex.Matches(b.Html, "name=""" & Regex.Escape(grid) & "\$sel"" value=""(\d+)""[^>]*/></td>(.*?)</tr>", RegexOptions.Singleline)
            ' The text must fill a whole cell, between > and <, so a cell that merely contains it
            ' does not match.
            If m.Groups(2).Value.Contains(">" & text & "<") Then Return m.Groups(1).Value
        Next
        ' Fails the test with a message naming the text and the grid.
        Throw New Xunit.Sdk.XunitException(text & " is not in " & grid)
    End Function

    Private Shared Function Alerted(ByVal b As Browser) As String
        ' These pages report their outcome through a script alert; only the first alert's message
        ' is read.
        Return Regex.Match(b.Html, "alert\('([^']*)'\)").Groups(1).Value
    End Function

    <Fact>
    Public Sub UploadQueuesUserWithCardAndExpiryAndFingerprintInEachTerminalsForm()
        Dim plain = NewDevice("UP"), android = NewDevice("UA", "Android")
        NewEmployee("P")
        Dim b = Browser.SignedIn()
        ' Each terminal field is a comma list with a trailing comma, paired by position: UP has an
        ' empty face type and UA has Android.
        b.Open("Manage/UploadUsersToDevice.aspx?DeviceId=" & plain & "," & android & ",&SerialNumber=UP" & Tag & ",UA" & Tag & ",&DeviceName=a,b,&MasterId=0,0,&DeviceFaceType=,Android,")
        ' Card and fingerprints are ticked and verification 1 is chosen, which shows up as
        ' Card=12345 and Verify=1 in the user line.
        b.PostBack("Dg_Employees$sel", RowOf(b, "Dg_Employees", "P" & Tag), "chk_Card", "on", "chk_FingerPrints", "on", "ddl_Verification", "1", "btn_Upload", "Upload")
        Assert.Equal("Command Added Successfully.", Alerted(b))
        ' Passwd is empty here although the employee has password 77, while the slave test below
        ' queues the same employee with Passwd=77.
        Dim user = "C:UniqueId:DATA USER PIN=P" & Tag & vbTab & "Name=Ann" & vbTab & "Pri=0" & vbTab & "Passwd=" & vbTab & "Card=12345" & vbTab & "Grp=1" & vbTab &
            "Verify=1" & vbTab & "Expires=1" & vbTab & "StartDatetime=2026-01-01" & vbTab & "EndDatetime=2026-12-31" & vbLf
        Assert.Equal({user, "C:UniqueId:DATA FP PIN=P" & Tag & vbTab & "FID=6" & vbTab & "Valid=1" & vbTab & "Size=6" & vbTab & "TMP=FPTMPL" & vbLf}, Commands("UP"))
        ' The Android terminal gets the same user line but the fingerprint as DATA UPDATE BIODATA,
        ' with Type=1 and the version split into MajorVer=10 and MinorVer=0.
        Assert.Equal({user, "C:UniqueId:DATA UPDATE BIODATA Pin=P" & Tag & vbTab & "No=6" & vbTab & "Index=0" & vbTab & "Valid=1" & vbTab & "Duress=0" & vbTab &
            "Type=1" & vbTab & "MajorVer=10" & vbTab & "MinorVer=0" & vbTab & "Format=0" & vbTab & "Tmp=FPTMPL" & vbLf}, Commands("UA"))
    End Sub

    <Fact>
    Public Sub UploadQueuesEveryTickedTemplateKind()
        Dim dev = NewDevice("UK")
        Dim id = NewEmployee("K")
        ' The face row is stored through Encryption64.Encrypt, yet the queued face command below
        ' carries FACETMPL as plain text.
        Db.Query("INSERT INTO EmployeesBio (EmployeeId, BioId, BioType, Bio, BioVersion) VALUES (@id, 2, 'Palm', 'PALMTMPL', '10.0'), (@id, 3, 'Face', @b, '9')",
            "@id", id, "@b", Encryption64.Encrypt("FACETMPL", "YOUR_ENCRYPTION_KEY"))
        Dim b = Browser.SignedIn()
        b.Open("Manage/UploadUsersToDevice.aspx?DeviceId=" & dev & ",&SerialNumber=UK" & Tag & ",&DeviceName=k,&MasterId=0,&DeviceFaceType=,")
        b.PostBack("Dg_Employees$sel", RowOf(b, "Dg_Employees", "K" & Tag), "chk_FingerPrints", "on", "chk_Palms", "on", "chk_Face", "on", "btn_Upload", "Upload")
        Dim queued = Commands("UK")
        ' One user line plus one line per ticked kind, in the order fingerprint, palm, face.
        Assert.Equal(4, queued.Length)
        Assert.Contains("TMP=FPTMPL", queued(1))
        Assert.Contains("Tmp=PALMTMPL", queued(2))
        Assert.Contains("TMP=FACETMPL", queued(3))
    End Sub

    <Fact>
    Public Sub FaceStoredByTheBackgroundReachesMasterAndSlave()
        ' The master is stored with MasterId 1 and the slave with the master's DeviceId.
        Dim master = NewDevice("FM", "", 1)
        NewDevice("FS", "", master)
        Dim id = NewEmployee("F")
        Db.Query("INSERT INTO EmployeesBio (EmployeeId, BioId, BioType, Bio, BioVersion) VALUES (@id, 3, 'Face', @b, '9')",
            "@id", id, "@b", Encryption64.Encrypt("FACETMPL", "YOUR_ENCRYPTION_KEY"))
        Dim b = Browser.SignedIn()
        ' Only the master is chosen in the query string; the slave's queue is checked as well
        ' below.
        b.Open("Manage/UploadUsersToDevice.aspx?DeviceId=" & master & ",&SerialNumber=FM" & Tag & ",&DeviceName=m,&MasterId=1,&DeviceFaceType=,")
        b.PostBack("Dg_Employees$sel", RowOf(b, "Dg_Employees", "F" & Tag), "chk_Face", "on", "btn_Upload", "Upload")
        Dim face = "C:UniqueId:DATA UPDATE FACE PIN=F" & Tag & vbTab & "FID=3" & vbTab & "SIZE=1648" & vbTab & "Valid=1" & vbTab & "TMP=FACETMPL" & vbLf
        ' Last() skips the user line queued before the face command.
        Assert.Equal(face, Commands("FM").Last())
        Assert.Equal(face, Commands("FS").Last())
    End Sub

    <Fact>
    Public Sub UploadToMultipleTerminalsNeedsAnEmployeeAndATerminal()
        NewDevice("MD")
        NewEmployee("M")
        Dim b = Browser.SignedIn()
        b.Open("Manage/UploadUsersToMultipleDevice.aspx")
        b.PostBack("btn_Upload", "Upload")
        Assert.Equal("Please select any employee to upload", Alerted(b))
        b.PostBack("Dg_Employees$sel", RowOf(b, "Dg_Employees", "M" & Tag), "btn_Upload", "Upload")
        Assert.Equal("Please select any device to upload", Alerted(b))
        ' The terminals grid lists 50 a page in DeviceId order: the new terminal is on its last page.
        b.PostBack("grid_Devices$page", ((CLng(Db.Scalar("SELECT count(*) FROM Devices")) - 1) \ 50).ToString())
        b.PostBack("Dg_Employees$sel", RowOf(b, "Dg_Employees", "M" & Tag), "grid_Devices$sel", RowOf(b, "grid_Devices", "MD" & Tag), "btn_Upload", "Upload")
        Assert.Equal("Command Added Successfully.", Alerted(b))
        ' Single() also asserts that exactly one command was queued for this terminal.
        Assert.StartsWith("C:UniqueId:DATA USER PIN=M" & Tag & vbTab & "Name=Ann", Commands("MD").Single())
    End Sub

    <Fact>
    Public Sub DeleteUsersQueuesDelUserOnTerminalAndItsSlaves()
        Dim master = NewDevice("DM", "", 1)
        NewDevice("DS", "", master)
        NewEmployee("D")
        Dim b = Browser.SignedIn()
        b.Open("Manage/DeleteUsersFromDevice.aspx?DeviceId=" & master & ",&SerialNumber=DM" & Tag & ",&DeviceName=m,&MasterId=1,")
        b.PostBack("Dg_Employees$sel", RowOf(b, "Dg_Employees", "D" & Tag), "btn_Delete", "Delete")
        ' DEL_USER is queued on the master and on its slave, though only the master was chosen.
        Assert.Equal({"C:UniqueId:DATA DEL_USER PIN=D" & Tag & vbLf}, Commands("DM"))
        Assert.Equal({"C:UniqueId:DATA DEL_USER PIN=D" & Tag & vbLf}, Commands("DS"))
    End Sub

    <Fact>
    Public Sub AddSlaveLinksTerminalAndQueuesMastersEmployees()
        Dim master = NewDevice("AM")
        Dim slave = NewDevice("AS")
        Dim emp = NewEmployee("A")
        ' Linking the employee to the master is what makes adding a slave queue that employee on
        ' the slave.
        Db.Query("INSERT INTO DeviceUsers (DeviceId, EmployeeId) VALUES (@d, @e)", "@d", master, "@e", emp)
        Dim b = Browser.SignedIn()
        b.Open("Manage/AddSlaveDevices.aspx?DeviceSName=AM" & Tag & "&DeviceId=" & master)
        b.PostBack("btn_AddDevice", "Add")
        ' Adding with nothing ticked is refused; the message keeps its trailing space.
        Assert.Equal("Please Select Atleast One Device. ", b.TextOf("lbl_Message"))
        ' On this page Dg_Employees lists terminals, so RowOf finds the slave by its name.
        b.PostBack("Dg_Employees$sel", RowOf(b, "Dg_Employees", "AS" & Tag), "btn_AddDevice", "Add")
        Assert.Equal("Slave device added successfully. ", b.TextOf("lbl_Message"))
        Assert.Equal(master, CInt(Db.Scalar("SELECT MasterId FROM Devices WHERE DeviceId=@id", "@id", slave)))
        ' The master, stored with MasterId 0 by NewDevice, reads 1 once a slave is linked.
        Assert.Equal(1, CInt(Db.Scalar("SELECT MasterId FROM Devices WHERE DeviceId=@id", "@id", master)))
        Dim queued = Commands("AS")
        ' The slave gets the master's employee with Passwd=77, unlike the plain upload test above.
        Assert.StartsWith("C:UniqueId:DATA USER PIN=A" & Tag & vbTab & "Name=Ann" & vbTab & "Pri=0" & vbTab & "Passwd=77" & vbTab & "Card=12345", queued(0))
        Assert.Equal("C:UniqueId:DATA FP PIN=A" & Tag & vbTab & "FID=6" & vbTab & "Valid=1" & vbTab & "Size=6" & vbTab & "TMP=FPTMPL" & vbLf, queued(1))
    End Sub

    <Fact>
    Public Sub AddSlaveReportsAFailedLinkOrAFailedQueue()
        Dim master = NewDevice("RM")
        NewDevice("RL")
        NewDevice("RQ")
        Db.Query("INSERT INTO DeviceUsers (DeviceId, EmployeeId) VALUES (@d, @e)", "@d", master, "@e", NewEmployee("R"))
        Dim b = Browser.SignedIn()
        b.Open("Manage/AddSlaveDevices.aspx?DeviceSName=RM" & Tag & "&DeviceId=" & master)
        ' NOT VALID skips checking existing rows, so the constraint only refuses new writes: RL
        ' can no longer get a non-zero MasterId, and no command can be queued for RQ.
        Db.Query("ALTER TABLE Devices ADD CONSTRAINT refused_link CHECK (SerialNumber <> 'RL" & Tag & "' OR MasterId = 0) NOT VALID")
        Db.Query("ALTER TABLE DeviceCommands ADD CONSTRAINT refused_queue CHECK (SerialNumber <> 'RQ" & Tag & "') NOT VALID")
        Try
            ' RL fails at the link step and RQ at the queue step, and both must report the same
            ' error message.
            For Each slave In {"RL", "RQ"}
                b.PostBack("Dg_Employees$sel", RowOf(b, "Dg_Employees", slave & Tag), "btn_AddDevice", "Add")
                Assert.Equal("Error while adding slave devices.You can see by click on Display Error", b.TextOf("lbl_Message"))
            Next
        Finally
            ' The constraints are dropped even when an assertion fails, so later tests can link
            ' and queue again.
            Db.Query("ALTER TABLE Devices DROP CONSTRAINT refused_link")
            Db.Query("ALTER TABLE DeviceCommands DROP CONSTRAINT refused_queue")
        End Try
    End Sub

    <Fact>
    Public Sub AddSlaveShowsTheMastersNameAsText()
        Dim b = Browser.SignedIn()
        ' TextOf decodes entities and stops at a raw <, so it reads Gate<1 only if the page writes
        ' the < encoded; a raw one would leave just Gate.
        b.Open("Manage/AddSlaveDevices.aspx?DeviceSName=" & Uri.EscapeDataString("Gate<1") & "&DeviceId=0")
        Assert.Equal("Gate<1", b.TextOf("lbl_DeviceName"))
    End Sub

    <Fact>
    Public Sub ViewSlavesListsAndUnlinksASlave()
        Dim master = NewDevice("VM", "", 1)
        Dim slave = NewDevice("VS", "", master)
        Dim b = Browser.SignedIn()
        b.Open("Manage/ViewSlaveDeviceList.aspx?DeviceSName=VM" & Tag & "&DeviceId=" & master)
        Assert.Contains(">VS" & Tag & "<", b.Html)
        ' Unlinking goes through the grid's delete command with the slave's key, and afterwards
        ' the slave's MasterId reads 0 again.
        b.PostBack("hdn_DeleteDeviceId", slave.ToString(), "grid_Devices$command", "delete", "grid_Devices$record", "DeviceId=" & slave)
        Assert.Contains("Slave device deleted successfully. ", b.Html)
        Assert.Equal(0, CInt(Db.Scalar("SELECT MasterId FROM Devices WHERE DeviceId=@id", "@id", slave)))
    End Sub

End Class
