Imports System.Net
Imports System.Text.RegularExpressions

Public Class DeviceListTests

    ''' <summary>
    ''' Appends the first ten hex digits of a new GUID to the tag, so each test's serials and
    ''' locations differ from every other test's rows. For example, Unique("Hall ") yields "Hall "
    ''' plus ten hex characters. Tests then filter the grid by such a location and see only their
    ''' own terminals.
    ''' </summary>
    Private Shared Function Unique(ByVal tag As String) As String
        Return tag & Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    ''' <summary>A terminal of the test's own, with stamps that the reset commands should zero.</summary>
    Private Shared Function NewDevice(ByVal location As String, Optional ByVal shortName As String = Nothing, Optional ByVal serialTag As String = "SN") As String
        Dim sn = Unique(serialTag)
        Db.Query("INSERT INTO Devices (DeviceFName, DeviceSName, SerialNumber, DeviceLocation, IpAddress, TimeOut, TransactionStamp, OpStamp, AttPhotoStamp) " &
            "VALUES (@f, @s, @sn, @l, '10.1.1.1', '60', '55', '66', '77')", "@f", "Gate " & sn, "@s", If(shortName, sn), "@sn", sn, "@l", location)
        Return sn
    End Function

    Private Shared Function Commands(ByVal sn As String) As DataTable
        ' Ordering by DeviceCommandId makes Rows(0), Rows(1) the commands in the order they were
        ' queued, which the multi-command tests index on.
        Return Db.Query("SELECT * FROM DeviceCommands WHERE SerialNumber=@s ORDER BY DeviceCommandId", "@s", sn)
    End Function

    ''' <summary>The page filtered to one location, as a user picks it in the location list.</summary>
    Private Shared Function OpenAt(ByVal location As String) As Browser
        Dim b = Browser.SignedIn()
        b.Open("Manage/DeviceList.aspx")
        ' Posting the list's own name as __EVENTTARGET makes the page handle the request as the
        ' location list's change event rather than a button click.
        b.PostBack("__EVENTTARGET", "drp_FilterLocation", "drp_FilterLocation", location)
        Return b
    End Function

    ''' <summary>The tick-box value of the grid row that shows this serial number.</summary>
    Private Shared Function RowOf(ByVal b As Browser, ByVal sn As String) As String
        ' Group 1 captures the row's checkbox value and group 2 the rest of the row. Singleline
        ' lets the lazy .*? cross line breaks while stopping at the row's first </tr>. Requiring
        ' ">sn<" means the cell text must equal sn, so a serial that is a prefix of another cannot
        ' match.
        For Each m As Match In Regex.Matches(b.Html, "<tr><td><input type=""checkbox"" name=""grid_Devices\$sel"" value=""(\d+)""[^>]*/></td>(.*?)</tr>", RegexOptions.Singleline)
            If m.Groups(2).Value.Contains(">" & sn & "<") Then Return m.Groups(1).Value
        Next
        ' Failing here names the missing serial instead of letting a test post an empty selection
        ' and fail on a vaguer assertion.
        Throw New Xunit.Sdk.XunitException(sn & " is not in the grid")
    End Function

    Private Shared Function Alerted(ByVal b As Browser) As String
        ' Takes the first alert('...') in the page and undoes backslash escapes with
        ' Regex.Unescape. With no alert the result is an empty string, so the caller's
        ' Assert.Equal fails rather than throwing.
        Return Regex.Unescape(Regex.Match(b.Html, "alert\('([^']*)'\)").Groups(1).Value)
    End Function

    ''' <summary>
    ''' Posts every form field together with a grid command: "insert" with device id "0" adds a
    ''' terminal, and "update" with a real id changes it. The record field repeats location, type
    ''' and activation code as a query string, with the location escaped by Uri.EscapeDataString, so
    ''' a space becomes %20.
    ''' </summary>
    Private Shared Sub SaveDevice(ByVal b As Browser, ByVal command As String, ByVal sn As String, ByVal location As String, ByVal deviceId As String)
        b.PostBack("txt_DeviceFName", "Front door " & sn, "txt_DeviceShortName", sn, "txt_SerialNo", sn,
            "drp_ConnectionType", "Tcp/IP", "txt_IpAddress", "10.0.0.5", "drp_Location", location, "txt_TimeZone", "+05:30",
            "txt_TimeOut", "60", "drp_DeviceDiretion", "Out Device", "drp_FaceDeviceType", "Android", "rbtn_DeviceType", "Access Control",
            "txt_DeviceActivationCode", "AC-" & sn, "Hdn_DeviceId", deviceId,
            "grid_Devices$command", command, "grid_Devices$record", "Location=" & Uri.EscapeDataString(location) & "&ShiftType=Access%20Control&DeviceActivationCode=AC-" & sn)
    End Sub

    <Fact>
    Public Sub AddTerminalFromTheForm()
        Dim b = Browser.SignedIn()
        b.Open("Manage/DeviceList.aspx")
        Dim sn = Unique("ADD"), location = Unique("Hall ")
        ' Device id "0" together with the insert command is the new-terminal path.
        SaveDevice(b, "insert", sn, location, "0")
        Assert.Equal("Device Added Successfully", b.TextOf("grid_Devices_error"))
        Dim row = Db.Query("SELECT * FROM Devices WHERE SerialNumber=@s", "@s", sn).Rows(0)
        Assert.Equal(location, row("DeviceLocation"))
        Assert.Equal("Access Control", row("DeviceType"))
        ' The form posts "Out Device" and the row is expected to store "out".
        Assert.Equal("out", row("DeviceDirection"))
        Assert.Equal("Android", row("FaceDeviceType"))
        Assert.Equal("10.0.0.5", row("IpAddress"))
        Assert.Equal("AC-" & sn, row("DeviceActivationCode"))
        ' A fresh signed-in browser filtered to the new location checks that the row persisted and
        ' that the location became an option in the filter list.
        b = OpenAt(location)
        Assert.Contains(">" & sn & "<", b.Html)
        Assert.Contains("<option value=""" & location & """>", b.Html)
    End Sub

    <Fact>
    Public Sub EditFillsTheFormFromTheRowAndUpdatesTheTerminal()
        Dim location = Unique("Edit "), sn = NewDevice(location)
        Dim id = Db.Scalar("SELECT DeviceId FROM Devices WHERE SerialNumber=@s", "@s", sn).ToString()
        Dim b = OpenAt(location)
        ' Anchoring on this device's data-id picks its own edit button and captures the data-fname
        ' attribute that fills the form.
        Dim edit = Regex.Match(b.Html, "onclick=""return EditDevice\(this\)"" data-id=""" & id & """\s+data-fname=""([^""]*)""").Groups(1).Value
        Assert.Equal("Gate " & sn, edit)
        ' The raw markup HTML-encodes the ampersand in the link, hence &amp;.
        Assert.Contains("AddSlaveDevices.aspx?DeviceSName=" & sn & "&amp;DeviceId=" & id, b.Html)
        Assert.Contains("ViewSlaveDeviceList.aspx?DeviceSName=" & sn & "&amp;DeviceId=" & id, b.Html)
        ' Updating with the real id should rename the terminal from "Gate ..." to "Front door
        ' ...", both in the row and in the re-rendered grid.
        SaveDevice(b, "update", sn, location, id)
        Assert.Equal("Device Updated Successfully", b.TextOf("grid_Devices_error"))
        Assert.Equal("Front door " & sn, Db.Scalar("SELECT DeviceFName FROM Devices WHERE DeviceId=@id", "@id", CInt(id)))
        Assert.Contains(">Front door " & sn & "<", b.Html)
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheTerminal()
        Dim location = Unique("Del "), sn = NewDevice(location)
        Dim id = Db.Scalar("SELECT DeviceId FROM Devices WHERE SerialNumber=@s", "@s", sn).ToString()
        Dim b = OpenAt(location)
        ' The id goes both in the hidden field and in the grid record of the delete command.
        b.PostBack("Hdn_DeviceId", id, "grid_Devices$command", "delete", "grid_Devices$record", "DeviceId=" & id)
        Assert.Equal("Device deleted successfully.", b.TextOf("grid_Devices_error"))
        ' The count is compared as a Long, the type the scalar comes back as.
        Assert.Equal(0L, Db.Scalar("SELECT count(*) FROM Devices WHERE SerialNumber=@s", "@s", sn))
        Assert.DoesNotContain(">" & sn & "<", b.Html)
    End Sub

    <Fact>
    Public Sub LocationListFiltersTheGridAndPageSizeApplies()
        ' The apostrophe in "O'Hare" checks that a location containing a quote still filters
        ' correctly.
        Dim here = Unique("O'Hare "), there = Unique("There ")
        Dim a = NewDevice(here), c = NewDevice(here), elsewhere = NewDevice(there)
        Dim b = OpenAt(here)
        Assert.Contains(">" & a & "<", b.Html)
        Assert.Contains(">" & c & "<", b.Html)
        Assert.DoesNotContain(">" & elsewhere & "<", b.Html)
        ' With a page size of 1, the test expects a (inserted first) alone on the first page.
        b.PostBack("txtPageSize", "1", "grid_Devices$command", "rebind")
        Assert.Contains(">" & a & "<", b.Html)
        Assert.DoesNotContain(">" & c & "<", b.Html)
        ' The page size must be posted again with the page change. Page index 1 is expected to
        ' show c, the second row, so the index counts from zero.
        b.PostBack("txtPageSize", "1", "grid_Devices$page", "1")
        Assert.Contains(">" & c & "<", b.Html)
    End Sub

    <Fact>
    Public Sub CommandWindowQueuesTheCommandForTickedTerminals()
        Dim location = Unique("Cmd ")
        Dim ticked = NewDevice(location), other = NewDevice(location)
        Dim b = OpenAt(location)
        ' chkSelected "on" applies the command to ticked rows only, and only the ticked terminal's
        ' row value is posted.
        b.PostBack("hidSelectedCommand", "Clear Logs From Device", "chkSelected", "on", "grid_Devices$sel", RowOf(b, ticked), "btnOk", "OK")
        Assert.Equal("Command Added Succesfully.", Alerted(b))
        Dim cmd = Commands(ticked).Rows.Cast(Of DataRow).Single()
        Assert.Equal("Clear Logs", cmd("Title"))
        ' The stored title "Clear Logs" differs from the menu text, and the command text ends with
        ' a line feed.
        Assert.Equal("C:UniqueId:CLEAR LOG" & vbLf, cmd("DeviceCommand"))
        Assert.Equal("Pending", cmd("Status"))
        ' The window of two minutes before to one minute after now allows for the time between the
        ' post and the check.
        Assert.InRange(CDate(cmd("CreationDate")), Now.AddMinutes(-2), Now.AddMinutes(1))
        Assert.Equal(0, Commands(other).Rows.Count)
    End Sub

    <Fact>
    Public Sub SelectAllQueuesForEveryListedTerminalAndZeroesTheStamp()
        Dim location = Unique("All ")
        Dim a = NewDevice(location), c = NewDevice(location), elsewhere = NewDevice(Unique("Not "))
        Dim b = OpenAt(location)
        ' chkAll with no ticked rows targets every terminal the filter lists, so both a and c get
        ' the command while elsewhere does not.
        b.PostBack("hidSelectedCommand", "Reset Transaction Stamp", "chkAll", "on", "btnOk", "OK")
        Assert.Equal("Command Added Succesfully.", Alerted(b))
        For Each sn In {a, c}
            Assert.Equal("Reset Transaction Stamp", Commands(sn).Rows(0)("Type"))
            ' The stamp goes from NewDevice's "55" to "0" only on listed terminals.
            Assert.Equal("0", Db.Scalar("SELECT TransactionStamp FROM Devices WHERE SerialNumber=@s", "@s", sn))
        Next
        Assert.Equal(0, Commands(elsewhere).Rows.Count)
        Assert.Equal("55", Db.Scalar("SELECT TransactionStamp FROM Devices WHERE SerialNumber=@s", "@s", elsewhere))
    End Sub

    <Fact>
    Public Sub CommandWindowRefusesWithoutBoxOrTickedRow()
        Dim location = Unique("None ")
        Dim sn = NewDevice(location)
        Dim b = OpenAt(location)
        ' A ticked row with neither chkSelected nor chkAll is refused with its own message.
        b.PostBack("hidSelectedCommand", "Reset AttPhoto Stamp", "grid_Devices$sel", RowOf(b, sn), "btnOk", "OK")
        Assert.Equal("Checkbox not selected", Alerted(b))
        ' The reverse case: chkSelected with no ticked row is refused, including for Upload Users,
        ' which would otherwise redirect.
        b.PostBack("hidSelectedCommand", "Restart Device", "chkSelected", "on", "btnOk", "OK")
        Assert.Equal("Please select atleast one device.", Alerted(b))
        b.PostBack("hidSelectedCommand", "Upload Users To Device", "chkSelected", "on", "btnOk", "OK")
        Assert.Equal("Please select atleast one device.", Alerted(b))
        Assert.Equal(0, Commands(sn).Rows.Count)
    End Sub

    <Fact>
    Public Sub ClearAdminPrivilegeWithoutATickedRowAsksForOne()
        Dim location = Unique("Admin ")
        Dim sn = NewDevice(location)
        Dim b = OpenAt(location)
        ' Only the event target is posted, so no row is ticked.
        b.PostBack("__EVENTTARGET", "A1")
        Assert.Equal("Please select atleast one device.", Alerted(b))
        Assert.Equal(0, Commands(sn).Rows.Count)
    End Sub

    <Fact>
    Public Sub RefusedCommandsNameTheTerminalInTheAlert()
        Dim location = Unique("Refused ")
        ' The "Refused'" tag starts the serial with "Refused" and puts an apostrophe in it. The
        ' separate short name lets RowOf find the row by name.
        Dim name = Unique("Gate"), sn = NewDevice(location, name, "Refused'")
        Dim b = OpenAt(location)
        ' NOT VALID skips checking existing rows, so only the new command insert for this serial
        ' fails. For sn to match, the apostrophe must reach the alert in an escaped form that
        ' Regex.Unescape restores, because a bare quote would end Alerted's match.
        Db.Query("ALTER TABLE DeviceCommands ADD CONSTRAINT refused CHECK (SerialNumber NOT LIKE 'Refused%') NOT VALID")
        Try
            b.PostBack("hidSelectedCommand", "Clear Logs From Device", "chkSelected", "on", "grid_Devices$sel", RowOf(b, name), "btnOk", "OK")
            Assert.Equal(sn & " Error occured to add command for these serialnumber.", Alerted(b))
            ' The enrol path reports the same failure message for the refused serial.
            b.PostBack("hidSelectedCommand", "Enroll User FP", "txtDeviceCode", "1001", "txtFingerId", "6", "grid_Devices$sel", RowOf(b, name), "btnEnrollOk", "OK")
            Assert.Equal(sn & " Error occured to add command for these serialnumber.", Alerted(b))
        Finally
            ' Dropping the constraint in Finally keeps later tests able to queue commands even
            ' when an assertion above fails.
            Db.Query("ALTER TABLE DeviceCommands DROP CONSTRAINT refused")
        End Try
        Assert.Equal(0, Commands(sn).Rows.Count)
    End Sub

    <Fact>
    Public Sub UserCommandsRedirectWithTheDeviceLists()
        Dim location = Unique("Up ")
        Dim sn = NewDevice(location)
        Dim id = Db.Scalar("SELECT DeviceId FROM Devices WHERE SerialNumber=@s", "@s", sn).ToString()
        Dim b = OpenAt(location)
        b.PostBack("hidSelectedCommand", "Upload Users To Device", "chkSelected", "on", "grid_Devices$sel", RowOf(b, sn), "btnOk", "OK")
        ' Each value in the redirect is followed by a comma. For id 42 and serial X, the query is
        ' DeviceId=42,&SerialNumber=X,&DeviceName=X,&MasterId=0,&DeviceFaceType=, and DeviceName
        ' equals the serial because the short name defaulted to it.
        Assert.EndsWith("/UploadUsersToDevice.aspx?DeviceId=" & id & ",&SerialNumber=" & sn & ",&DeviceName=" & sn & ",&MasterId=0,&DeviceFaceType=,", b.Redirect)
        b = OpenAt(location)
        ' chkAll picks the single listed terminal. This redirect carries no DeviceFaceType.
        b.PostBack("hidSelectedCommand", "Delete Users From Device", "chkAll", "on", "btnOk", "OK")
        Assert.EndsWith("/DeleteUsersFromDevice.aspx?DeviceId=" & id & ",&SerialNumber=" & sn & ",&DeviceName=" & sn & ",&MasterId=0,", b.Redirect)
    End Sub

    <Fact>
    Public Sub MenuUploadUsersQueuesTheTickedEmployee()
        Dim location = Unique("MenuUp ")
        Dim sn = NewDevice(location)
        Dim pin = Unique("P")
        ' A unique pin as both codes lets the employee grid row be found by it.
        Db.Query("INSERT INTO Employees (EmployeeName, EmployeeCode, EmployeeCodeInDevice) VALUES ('Ann', @c, @c)", "@c", pin)
        Dim b = OpenAt(location)
        ' The first post opens the employee window with the terminal ticked; the second ticks the
        ' employee and uploads card and fingerprint data.
        b.PostBack("__EVENTTARGET", "A2", "grid_Devices$sel", RowOf(b, sn))
        b.PostBack("Dg_Employees$sel", UploadTests.RowOf(b, "Dg_Employees", pin), "chk_Card", "on", "chk_FingerPrints", "on", "btn_Upload", "Upload")
        ' Only the start is checked: the PIN and name, separated by a tab.
        Assert.StartsWith("C:UniqueId:DATA USER PIN=" & pin & vbTab & "Name=Ann", Commands(sn).Rows(0)("DeviceCommand"))
    End Sub

    <Fact>
    Public Sub SettingsWindowQueuesSetOptionAndStoresTheNewIp()
        Dim location = Unique("Ip ")
        Dim sn = NewDevice(location)
        Dim b = OpenAt(location)
        ' hdn_DeviceComm picks which setting to change, and chkSelected1/chkAll1 are this window's
        ' own selection boxes.
        b.PostBack("hdn_DeviceComm", "Ip Address", "txt_ChangeIpAddress", "192.168.7.20", "chkSelected1", "on", "grid_Devices$sel", RowOf(b, sn), "btn_SaveChange", "Save")
        Assert.Equal("Command Added Succesfully.", Alerted(b))
        ' "Ip Address" is sent as option IPAddress, and the new address is also written to the
        ' terminal's row.
        Assert.Equal("C:UniqueId:SET OPTION IPAddress=192.168.7.20" & vbLf, Commands(sn).Rows(0)("DeviceCommand"))
        Assert.Equal("192.168.7.20", Db.Scalar("SELECT IpAddress FROM Devices WHERE SerialNumber=@s", "@s", sn))
        ' GateWay queues GATEIPAddress but leaves the stored IpAddress at the earlier value. Being
        ' the second command, it is read as Rows(1).
        b.PostBack("hdn_DeviceComm", "GateWay", "txt_ChangeIpAddress", "192.168.7.1", "chkAll1", "on", "btn_SaveChange", "Save")
        Assert.Equal("C:UniqueId:SET OPTION GATEIPAddress=192.168.7.1" & vbLf, Commands(sn).Rows(1)("DeviceCommand"))
        Assert.Equal("192.168.7.20", Db.Scalar("SELECT IpAddress FROM Devices WHERE SerialNumber=@s", "@s", sn))
    End Sub

    <Fact>
    Public Sub SettingsWindowRefusesAnEmptyValue()
        Dim location = Unique("NoIp ")
        Dim sn = NewDevice(location)
        Dim b = OpenAt(location)
        b.PostBack("hdn_DeviceComm", "Ip Address", "txt_ChangeIpAddress", "", "chkSelected1", "on", "grid_Devices$sel", RowOf(b, sn), "btn_SaveChange", "Save")
        Assert.Equal("Please Enter Ip Address.", Alerted(b))
        Assert.Equal(0, Commands(sn).Rows.Count)
        ' After the refusal the IP is still NewDevice's 10.1.1.1.
        Assert.Equal("10.1.1.1", Db.Scalar("SELECT IpAddress FROM Devices WHERE SerialNumber=@s", "@s", sn))
    End Sub

    <Fact>
    Public Sub EnrolQueuesEnrollFpOnTheOneTickedTerminal()
        Dim location = Unique("Enrol ")
        Dim sn = NewDevice(location)
        Dim b = OpenAt(location)
        b.PostBack("hidSelectedCommand", "Enroll User FP", "txtDeviceCode", "1001", "txtFingerId", "6", "chkOverwrite", "on", "grid_Devices$sel", RowOf(b, sn), "btnEnrollOk", "OK")
        Assert.Equal("Command Added Succesfully.", Alerted(b))
        ' Fields are tab-separated. RETRY=2 appears although nothing in the post sets it, and
        ' chkOverwrite "on" gives OVERWRITE=1.
        Assert.Equal("C:UniqueId:ENROLL_FP PIN=1001" & vbTab & "FID=6" & vbTab & "RETRY=2" & vbTab & "OVERWRITE=1" & vbLf, Commands(sn).Rows(0)("DeviceCommand"))
    End Sub

    <Fact>
    Public Sub EnrolRefusesNoneTwoOrTheMobileTerminal()
        Dim location = Unique("Two ")
        Dim a = NewDevice(location), c = NewDevice(location), mobile = NewDevice(location, "Mobile")
        Dim b = OpenAt(location)
        ' The base name/value pairs are reused. Concat adds one or two grid_Devices$sel entries,
        ' and posting the field twice ticks two rows.
        Dim enrol = {"hidSelectedCommand", "Enroll User FP", "txtDeviceCode", "1001", "txtFingerId", "6", "btnEnrollOk", "OK"}
        b.PostBack(enrol)
        Assert.Equal("Please select one device.", Alerted(b))
        b.PostBack(enrol.Concat({"grid_Devices$sel", RowOf(b, a), "grid_Devices$sel", RowOf(b, c)}).ToArray())
        Assert.Equal("Please select one device at a time.", Alerted(b))
        b.PostBack(enrol.Concat({"grid_Devices$sel", RowOf(b, mobile)}).ToArray())
        ' The terminal whose short name is "Mobile" is refused by name.
        Assert.Equal("Do not select device named Mobile", Alerted(b))
        ' A zero sum shows that none of the three refused attempts queued anything.
        Assert.Equal(0, Commands(a).Rows.Count + Commands(c).Rows.Count + Commands(mobile).Rows.Count)
    End Sub

    <Fact>
    Public Sub MenuLinksRunTheOlderRoutines()
        Dim location = Unique("Menu ")
        Dim sn = NewDevice(location)
        Dim b = OpenAt(location)
        ' Posting the control name as __EVENTTARGET acts as a click on the menu link. This one
        ' zeroes OpStamp from NewDevice's "66".
        b.PostBack("__EVENTTARGET", "btn_ResetOpStamp", "grid_Devices$sel", RowOf(b, sn))
        Assert.Equal("Command Added Succesfully.", Alerted(b))
        Assert.Equal("Reset OpStamp", Commands(sn).Rows(0)("Title"))
        Assert.Equal("0", Db.Scalar("SELECT OpStamp FROM Devices WHERE SerialNumber=@s", "@s", sn))
        b.PostBack("__EVENTTARGET", "btn_UnlockDoor", "grid_Devices$sel", RowOf(b, sn))
        Assert.Equal("C:UniqueId:AC_UNLOCK" & vbLf, Commands(sn).Rows(1)("DeviceCommand"))
        b.PostBack("__EVENTTARGET", "A4", "grid_Devices$sel", RowOf(b, sn))
        ' This menu item redirects instead of queueing, and ends its query with CommandType=Block.
        Assert.EndsWith("&DeviceName=" & sn & ",&CommandType=Block", b.Redirect)
    End Sub

    <Fact>
    Public Sub ClearSelectionUnticksTheRows()
        Dim location = Unique("Clear ")
        Dim sn = NewDevice(location)
        Dim b = OpenAt(location)
        Dim row = RowOf(b, sn)
        ' HiddenSelectedCommandWindow keeps the window open across the postback, and the posted
        ' row comes back rendered as checked.
        b.PostBack("HiddenSelectedCommandWindow", "WndClearLogs", "grid_Devices$sel", row, "chkSelected", "on")
        Assert.Contains("value=""" & row & """ checked=""checked""", b.Html)
        ' The clear-selection button unticks the row even though its value is still posted.
        b.PostBack("HiddenSelectedCommandWindow", "WndClearLogs", "grid_Devices$sel", row, "btnClearGridSelection", "Clear selection")
        Assert.DoesNotContain("value=""" & row & """ checked", b.Html)
    End Sub

End Class
