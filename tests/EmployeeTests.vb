Imports System.Text.RegularExpressions

Public Class EmployeeTests

    ''' <summary>A new employee row of its own; returns its EmployeeId.</summary>
    Private Shared Function NewEmployee(ByVal name As String) As Integer
        ' NewCode is called once and bound to @c for both EmployeeCode and EmployeeCodeInDevice,
        ' so every such row has equal codes, and codes from different tests or runs do not
        ' collide; RETURNING hands the generated id back through Db.Scalar.
        Return CInt(Db.Scalar("INSERT INTO Employees (EmployeeName, EmployeeCode, EmployeeCodeInDevice) VALUES (@n, @c, @c) RETURNING EmployeeId", "@n", name, "@c", NewCode()))
    End Function

    ''' <summary>The value of the input with this id.</summary>
    Private Shared Function ValueOf(ByVal b As Browser, ByVal id As String) As String
        ' Two steps: first the whole input tag carrying this id, with other attributes allowed on
        ' either side, then its value attribute; if either match fails, Groups(1).Value is "", so
        ' a missing input or value reads as "" rather than throwing.
        Dim tag = Regex.Match(b.Html, "<input[^>]*id=""" & id & """[^>]*>").Value
        ' HtmlDecode turns entities such as &quot; back into the characters the page meant, so
        ' assertions compare plain text.
        Return Net.WebUtility.HtmlDecode(Regex.Match(tag, "value=""([^""]*)""").Groups(1).Value)
    End Function

    ''' <summary>
    ''' Joins the employee's Fingerprint rows as BioId:Bio pairs in BioId order, e.g. rows (6,'t1')
    ''' and (7,'t2') give "6:t1,7:t2"; rows of other types such as Face are left out, and coalesce
    ''' turns the NULL string_agg gives for no rows into "".
    ''' </summary>
    Private Shared Function Fingers(ByVal employeeId As Integer) As String
        Return Db.Scalar("SELECT coalesce(string_agg(BioId || ':' || Bio, ',' ORDER BY BioId), '') FROM EmployeesBio WHERE EmployeeId=@id AND BioType='Fingerprint'", "@id", employeeId).ToString()
    End Function

    ''' <summary>
    ''' The name travels in the query string with + for the space; the registration test checks that
    ''' the page shows it back as "Finger Owner".
    ''' </summary>
    Private Shared Function OpenRegisterFinger(ByVal employeeId As Integer) As Browser
        Dim b = Browser.SignedIn()
        b.Open("Manage/RegisterEmployeeFinger.aspx?EmployeeId=" & employeeId & "&EmployeeName=Finger+Owner")
        Return b
    End Function

    ''' <summary>
    ''' The "N" format is 32 hex digits without dashes; the first 12 are enough to keep codes from
    ''' colliding between tests and runs.
    ''' </summary>
    Private Shared Function NewCode() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 12)
    End Function

    ''' <summary>Turns the grid (50 rows a page, in EmployeeId order) to its last page, where the newest employees are.</summary>
    Private Shared Sub ShowLastPage(ByVal b As Browser)
        ' Page index is zero-based and uses integer division: 101 employees give (101 - 1) \ 50 =
        ' 2, the third page, holding rows 101 on; exactly 100 give 99 \ 50 = 1, so a full last
        ' page is not skipped. The count is taken at call time, so an employee added earlier in
        ' the test is included.
        b.PostBack("Dg_Employee$page", ((CLng(Db.Scalar("SELECT count(*) FROM Employees")) - 1) \ 50).ToString())
    End Sub

    ''' <summary>Posts the employee form through the grid command, as the page's Save and Delete buttons do.</summary>
    Private Shared Sub PostEmployee(ByVal b As Browser, ByVal command As String, ByVal employeeId As Integer, ByVal ParamArray fields() As String)
        ' The hidden id, grid command and an empty record come first and the caller's pairs are
        ' appended; Browser.PostBack posts every pair, so a caller that passes Dg_Employee$record
        ' again sends both values, the empty one first.
        b.PostBack({"Hdn_EmployeeId", employeeId.ToString(), "Dg_Employee$command", command, "Dg_Employee$record", ""}.Concat(fields).ToArray())
    End Sub

    <Fact>
    Public Sub EmployeesPageListsEmployeesWithExpiryDatesAndFingerprintLink()
        Dim code = NewCode()
        ' The expiry rule is switched on with fixed dates so the grid row must show both of them.
        Dim id = CInt(Db.Scalar("INSERT INTO Employees (EmployeeName, EmployeeCode, EmployeeCodeInDevice, DeviceExpiryRule, DeviceExpiryStartDate, DeviceExpiryEndDate)" &
            " VALUES ('Listed Person', @c, @c, 1, '2024-03-01', '2024-09-30') RETURNING EmployeeId", "@c", code))
        Dim b = Browser.SignedIn()
        b.Open("Manage/Manage_Employees.aspx")
        ShowLastPage(b)
        ' Isolates the one table row whose cell holds this test's code: the tempered
        ' (?:(?!</tr>).)*? stops the match from starting in an earlier row and running into this
        ' one, and Singleline lets . cross line breaks inside the row.
        Dim row = Regex.Match(b.Html, "<tr>(?:(?!</tr>).)*?<td>" & code & "</td>.*?</tr>", RegexOptions.Singleline).Value
        Assert.Contains("<td>Listed Person</td>", row)
        Assert.Contains("2024-03-01", row)
        Assert.Contains("2024-09-30", row)
        ' The & between query parameters is written as &amp; in the HTML attribute, and the space
        ' in the name as +.
        Assert.Contains("href=""RegisterEmployeeFinger.aspx?EmployeeId=" & id & "&amp;EmployeeName=Listed+Person""", row)
    End Sub

    <Fact>
    Public Sub AddEmployeeFromTheForm()
        Dim code = NewCode()
        Dim b = Browser.SignedIn()
        b.Open("Manage/Manage_Employees.aspx")
        ' No row exists yet, so the insert command is posted with employee id 0.
        PostEmployee(b, "insert", 0, "txt_employeeName", "New Person", "txt_Employeecode", code, "txt_DeviceCode", code & "d",
            "txt_CardNumber", "12345", "txt_EmpDevicePassword", "77")
        Assert.Equal("Employee Added Successfully.", b.TextOf("Dg_Employee_error"))
        ShowLastPage(b)
        Assert.Contains("<td>" & code & "</td><td>New Person</td>", b.Html)
        Dim dr = Db.Query("SELECT * FROM Employees WHERE EmployeeCode=@c", "@c", code).Rows(0)
        ' Each listed column is read from the stored row and joined with |; with the expiry box
        ' unticked the row holds rule 0 with dates 2000-01-01 and 2025-01-01, c7 reads 0 and
        ' lastmodifiedby is admin, the login Browser.SignedIn uses.
        Assert.Equal("New Person|" & code & "d|12345|77|0|0|2000-01-01|2025-01-01|admin",
            String.Join("|", {"employeename", "employeecodeindevice", "employeerfidnumber", "employeedevicepassword", "c7", "deviceexpiryrule", "deviceexpirystartdate", "deviceexpiryenddate", "lastmodifiedby"}.Select(Function(c) dr(c).ToString())))
    End Sub

    <Fact>
    Public Sub EditEmployeeFromTheForm()
        Dim id = NewEmployee("Old Name")
        Dim code = NewCode()
        Dim b = Browser.SignedIn()
        b.Open("Manage/Manage_Employees.aspx")
        ' The card number is empty and the device password is a single space, which the check
        ' below expects stored as an empty value; 29 February 2024 is a real leap day, unlike the
        ' 2023 date the refusal test posts.
        PostEmployee(b, "update", id, "txt_employeeName", "New Name", "txt_Employeecode", code, "txt_DeviceCode", code, "txt_CardNumber", "",
            "txt_EmpDevicePassword", " ", "chk_DeviceExpiryRule", "on", "drp_StartYear", "2024", "drp_Startmonth", "02", "drp_Startday", "29",
            "drp_EndYear", "2026", "drp_EndMonth", "12", "drp_Endday", "31")
        Assert.Equal("Employee Updated Successfully.", b.TextOf("Dg_Employee_error"))
        Dim dr = Db.Query("SELECT * FROM Employees WHERE EmployeeId=@id", "@id", id).Rows(0)
        Assert.Equal("New Name|" & code & "||1|2024-02-29|2026-12-31",
            String.Join("|", {"employeename", "employeecodeindevice", "employeedevicepassword", "deviceexpiryrule", "deviceexpirystartdate", "deviceexpiryenddate"}.Select(Function(c) dr(c).ToString())))
    End Sub

    <Fact>
    Public Sub DeleteEmployeeRemovesTheirTemplates()
        Dim id = NewEmployee("Leaving Person")
        ' A fingerprint row and a face row, so the delete must remove templates of every type, not
        ' just fingerprints.
        Db.Query("INSERT INTO EmployeesBio (EmployeeId, BioId, BioType, Bio) VALUES (@id, 1, 'Fingerprint', 'fp1'), (@id, 0, 'Face', 'face0')", "@id", id)
        Dim b = Browser.SignedIn()
        b.Open("Manage/Manage_Employees.aspx")
        ' This second record value carries the row key as EmployeeId=...&EmployeeCodeInDevice=...;
        ' PostEmployee has already added an empty one before it.
        PostEmployee(b, "delete", id, "Dg_Employee$record", "EmployeeId=" & id & "&EmployeeCodeInDevice=x")
        Assert.Equal("Employee Deleted Successfully. ", b.TextOf("Dg_Employee_error"))
        Assert.DoesNotContain("data-id=""" & id & """", b.Html)
        Assert.Equal(0L, Db.Scalar("SELECT count(*) FROM Employees WHERE EmployeeId=@id", "@id", id))
        Assert.Equal(0L, Db.Scalar("SELECT count(*) FROM EmployeesBio WHERE EmployeeId=@id", "@id", id))
    End Sub

    <Fact>
    Public Sub SavingRefusesAnImpossibleExpiryDateAndATakenCode()
        Dim code = NewCode()
        Dim b = Browser.SignedIn()
        b.Open("Manage/Manage_Employees.aspx")
        ' 2023 is not a leap year, so 2023-02-29 is refused before any row is written, as the
        ' count check confirms.
        PostEmployee(b, "insert", 0, "txt_employeeName", "Bad Date", "txt_Employeecode", code, "txt_DeviceCode", code,
            "chk_DeviceExpiryRule", "on", "drp_StartYear", "2023", "drp_Startmonth", "02", "drp_Startday", "29")
        Assert.Equal("Please select valid date. ", b.TextOf("Dg_Employee_error"))
        Assert.Equal(0L, Db.Scalar("SELECT count(*) FROM Employees WHERE EmployeeCode=@c", "@c", code))

        Dim other = NewEmployee("Other Person")
        Dim taken = Db.Scalar("SELECT EmployeeCode FROM Employees WHERE EmployeeId=@id", "@id", other).ToString()
        ' Reusing the refused row's device code is fine because that row was never written; only
        ' the employee code clashes here.
        PostEmployee(b, "insert", 0, "txt_employeeName", "Copy", "txt_Employeecode", taken, "txt_DeviceCode", code)
        Assert.Equal("Employee Code already exists.", b.TextOf("Dg_Employee_error"))
        Dim id = NewEmployee("Third Person")
        ' NewEmployee stores one code in both columns, so taken is also Other Person's device
        ' code, and this update clashes on the device code alone.
        PostEmployee(b, "update", id, "txt_employeeName", "Copy", "txt_Employeecode", code, "txt_DeviceCode", taken)
        Assert.Equal("Device Code already exists.", b.TextOf("Dg_Employee_error"))
        ' The refused update leaves the stored name unchanged.
        Assert.Equal("Third Person", Db.Scalar("SELECT EmployeeName FROM Employees WHERE EmployeeId=@id", "@id", id))
    End Sub

    <Fact>
    Public Sub RegisterFingerprintsReplacesStoredTemplates()
        Dim id = NewEmployee("Finger Owner")
        ' Two fingerprints plus a face; the page should list only the fingerprints, as two
        ' parallel comma lists in BioId order.
        Db.Query("INSERT INTO EmployeesBio (EmployeeId, BioId, BioType, Bio) VALUES (@id, 1, 'Fingerprint', 'old1'), (@id, 3, 'Fingerprint', 'old3'), (@id, 0, 'Face', 'face0')", "@id", id)
        Dim b = OpenRegisterFinger(id)
        Assert.Equal("Finger Owner", b.TextOf("lbl_EmpName"))
        Assert.Equal("old1,old3", ValueOf(b, "fingerTemplate10DB"))
        Assert.Equal("1,3", ValueOf(b, "fingerIdDB"))
        ' The bracketed lists pair by position, t1 with finger 6 and t2 with finger 7, and the
        ' stored rows 1 and 3 are replaced rather than merged.
        b.PostBack("fingerTemplate10", "[t1,t2]", "fingerId", "[6,7]", "btn_Save", "Save")
        Assert.Equal("Finger templates saved successfully.", b.TextOf("lblResult"))
        Assert.Equal("6:t1,7:t2", Fingers(id))
        Assert.Equal("t1,t2", ValueOf(b, "fingerTemplate10DB"))
        Assert.Equal("6,7", ValueOf(b, "fingerIdDB"))
        Assert.Equal(1L, Db.Scalar("SELECT count(*) FROM EmployeesBio WHERE EmployeeId=@id AND BioType='Face'", "@id", id))
        ' Two templates but only one finger id: the whole save is refused and the stored pairs
        ' stay as they were.
        b.PostBack("fingerTemplate10", "[t3,t4]", "fingerId", "[8]", "btn_Save", "Save")
        Assert.Equal("Finger templates were not saved: each needs a finger id.", b.TextOf("lblResult"))
        Assert.Equal("6:t1,7:t2", Fingers(id))
    End Sub

    <Fact>
    Public Sub SavingNoFingerprintsClearsThem()
        Dim id = NewEmployee("Finger Owner")
        Db.Query("INSERT INTO EmployeesBio (EmployeeId, BioId, BioType, Bio) VALUES (@id, 2, 'Fingerprint', 'old2')", "@id", id)
        Dim b = OpenRegisterFinger(id)
        ' Empty lists on both sides clear the stored fingerprints instead of being refused as a
        ' mismatch.
        b.PostBack("fingerTemplate10", "[]", "fingerId", "[]", "btn_Save", "Save")
        Assert.Equal("Finger templates got cleared from DB.", b.TextOf("lblResult"))
        Assert.Equal("", Fingers(id))
        Assert.Equal("", ValueOf(b, "fingerTemplate10DB"))
    End Sub

End Class
