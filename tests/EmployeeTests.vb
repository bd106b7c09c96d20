Imports System.Text.RegularExpressions

Public Class EmployeeTests

    ''' <summary>A new employee row of its own; returns its EmployeeId.</summary>
    Private Shared Function NewEmployee(ByVal name As String) As Integer
        Dim code = Guid.NewGuid().ToString("N").Substring(0, 12)
        Return CInt(Db.Scalar("INSERT INTO Employees (EmployeeName, EmployeeCode, EmployeeCodeInDevice) VALUES (@n, @c, @c) RETURNING EmployeeId", "@n", name, "@c", code))
    End Function

    ''' <summary>The value of the input with this id.</summary>
    Private Shared Function ValueOf(ByVal b As Browser, ByVal id As String) As String
        Dim tag = Regex.Match(b.Html, "<input[^>]*id=""" & id & """[^>]*>").Value
        Return Net.WebUtility.HtmlDecode(Regex.Match(tag, "value=""([^""]*)""").Groups(1).Value)
    End Function

    Private Shared Function Fingers(ByVal employeeId As Integer) As String
        Return Db.Scalar("SELECT coalesce(string_agg(BioId || ':' || Bio, ',' ORDER BY BioId), '') FROM EmployeesBio WHERE EmployeeId=@id AND BioType='Fingerprint'", "@id", employeeId).ToString()
    End Function

    Private Shared Function OpenRegisterFinger(ByVal employeeId As Integer) As Browser
        Dim b = Browser.SignedIn()
        b.Open("Manage/RegisterEmployeeFinger.aspx?EmployeeId=" & employeeId & "&EmployeeName=Finger+Owner")
        Return b
    End Function

    <Fact>
    Public Sub RegisterFingerprintsReplacesStoredTemplates()
        Dim id = NewEmployee("Finger Owner")
        Db.Query("INSERT INTO EmployeesBio (EmployeeId, BioId, BioType, Bio) VALUES (@id, 1, 'Fingerprint', 'old1'), (@id, 3, 'Fingerprint', 'old3'), (@id, 0, 'Face', 'face0')", "@id", id)
        Dim b = OpenRegisterFinger(id)
        Assert.Equal("Finger Owner", b.TextOf("lbl_EmpName"))
        Assert.Equal("old1,old3", ValueOf(b, "fingerTemplate10DB"))
        Assert.Equal("1,3", ValueOf(b, "fingerIdDB"))
        b.PostBack("fingerTemplate10", "[t1,t2]", "fingerId", "[6,7]", "btn_Save", "Save")
        Assert.Equal("Finger templates saved successfully.", b.TextOf("lblResult"))
        Assert.Equal("6:t1,7:t2", Fingers(id))
        Assert.Equal("t1,t2", ValueOf(b, "fingerTemplate10DB"))
        Assert.Equal("6,7", ValueOf(b, "fingerIdDB"))
        Assert.Equal(1L, Db.Scalar("SELECT count(*) FROM EmployeesBio WHERE EmployeeId=@id AND BioType='Face'", "@id", id))
    End Sub

    <Fact>
    Public Sub SavingNoFingerprintsClearsThem()
        Dim id = NewEmployee("Finger Owner")
        Db.Query("INSERT INTO EmployeesBio (EmployeeId, BioId, BioType, Bio) VALUES (@id, 2, 'Fingerprint', 'old2')", "@id", id)
        Dim b = OpenRegisterFinger(id)
        b.PostBack("fingerTemplate10", "[]", "fingerId", "[]", "btn_Save", "Save")
        Assert.Equal("Finger templates got cleared from DB.", b.TextOf("lblResult"))
        Assert.Equal("", Fingers(id))
        Assert.Equal("", ValueOf(b, "fingerTemplate10DB"))
    End Sub

End Class
