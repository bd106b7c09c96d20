Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Public Class SignInTests

    <Fact>
    Public Sub SignInDuringEvaluationLeadsThroughEvaluationPageToMain()
        Dim b As New Browser
        b.SignIn()
        ' With the test database's settings, sign-in lands on EvalutionPeriod.aspx with Diff=30,
        ' and the page shows the same 30.
        Assert.Equal("/EvalutionPeriod.aspx?Diff=30", b.Url)
        Assert.Equal("30", b.TextOf("lbl_Days"))
        b.PostBack("btn_Continue", "Continue")
        Assert.Equal("/Main.aspx", b.Url)
        Assert.Contains("href=""Manage/DeviceList.aspx""", b.Html)
        Assert.Contains("src=""Blank.aspx""", b.Html)
        ' Sign-in must have set a non-empty AuthToken cookie for the base address.
        Assert.NotEmpty(b.Cookies.GetCookies(New Uri(Browser.BaseUrl))("AuthToken").Value)
        b.Open("Blank.aspx")
        Assert.Equal("/Blank.aspx", b.Url)
    End Sub

    <Fact>
    Public Sub SignInRefusesMissingOrWrongInput()
        Dim b As New Browser
        ' Each SignIn reloads Default.aspx, taking a new nonce and captcha, so one Browser can try
        ' several times in a row.
        b.SignIn(login:="")
        Assert.Equal("Error:-Please Enter Login Name.", b.TextOf("lbl_InValidError"))
        b.SignIn(password:="")
        Assert.Equal("Error:-Please Enter Password.", b.TextOf("lbl_InValidError"))
        ' A wrong captcha is refused even with a correct login and password.
        b.SignIn(code:="WRONG")
        Assert.Equal("InValid code", b.TextOf("lbl_InValidError"))
        b.SignIn(password:="not-the-password")
        Assert.Equal("Can't Login, Invalid UserName or Password.", b.TextOf("lbl_InValidError"))
        Assert.Equal("/Default.aspx", b.Url)
    End Sub

    <Fact>
    Public Sub SignInRefusesPasswordOfAnotherSessionOrNotBase64()
        Dim other As New Browser
        other.Open("Default.aspx")
        Dim otherNonce = Regex.Match(other.Html, "pwd.value = '(\d+)'").Groups(1).Value
        Dim b As New Browser
        b.Open("Default.aspx")
        Dim nonce = Regex.Match(b.Html, "pwd.value = '(\d+)'").Groups(1).Value
        ' Two wrong forms of the right password: its Base64 behind another session's nonce, and
        ' the plain text behind this session's own nonce; both must be refused like a wrong
        ' password.
        For Each field In {otherNonce & Convert.ToBase64String(Encoding.UTF8.GetBytes("Admin@123")), nonce & "Admin@123"}
            b.PostBack("txt_LoginName", "admin", "Txt_Password", field, "txtCaptcha", b.TextOf("Captcha1"), "Btn_Ok", "Login")
            Assert.Equal("/Default.aspx", b.Url)
            Assert.Equal("Can't Login, Invalid UserName or Password.", b.TextOf("lbl_InValidError"))
        Next
    End Sub

    <Fact>
    Public Sub ExpiredEvaluationOffersLicenceDialogLeadingToAboutUs()
        ' The old value is saved first so the Finally block puts it back even if an assertion
        ' fails; MasterSettings is shared by every test, and the assembly disables parallel test
        ' runs.
        Dim expiry = Db.Scalar("SELECT ExpiryDate FROM MasterSettings")
        Try
            ' A date of yesterday puts the evaluation period in the past.
            Db.Query("UPDATE MasterSettings SET ExpiryDate = current_date - 1")
            Dim b As New Browser
            b.SignIn()
            Assert.Equal("/Default.aspx", b.Url)
            Assert.Contains("id=""wnd_UpdateLicesnseMessageWindow"" class=""window"" style=""display:block""", b.Html)
            b.PostBack("Btn_LicenseYes", "Yes")
            Assert.Equal("/AboutUs.aspx", b.Url)
        Finally
            Db.Query("UPDATE MasterSettings SET ExpiryDate = @d", "@d", expiry)
        End Try
    End Sub

    <Fact>
    Public Sub AboutUsShowsLicenceDetailsAndRefusesKeys()
        Dim b = Browser.SignedIn()
        b.Open("AboutUs.aspx")
        Assert.Contains(Db.Scalar("SELECT ActivationCode FROM MasterSettings").ToString(), b.Html)
        Assert.Equal("(#Employees:100)", b.TextOf("lbl_Noofemployee"))
        Assert.Equal("(#Device:10)", b.TextOf("lbl_NoofDevice"))
        ' __EVENTTARGET names lnk_EditLicense as the control raising the postback, as a link
        ' button's script does.
        b.PostBack("txt_LicenceKey", "ABCD-EFGH-IJKL", "__EVENTTARGET", "lnk_EditLicense")
        Assert.Equal("Invalid License Key", b.TextOf("lbl_Message"))
        ' A refused key leaves the stored LicenseKey empty.
        Assert.Equal("", Db.Scalar("SELECT LicenseKey FROM MasterSettings"))
        Try
            ' With LDevices at 990 the page shows No Limit; Finally restores 10, the value the
            ' (#Device:10) assertion above relies on.
            Db.Query("UPDATE MasterSettings SET LDevices = 990")
            b.Open("AboutUs.aspx")
            Assert.Equal("(#Device:No Limit)", b.TextOf("lbl_NoofDevice"))
        Finally
            Db.Query("UPDATE MasterSettings SET LDevices = 10")
        End Try
    End Sub

    <Fact>
    Public Sub AboutUsWithoutPermissionGoesToUserPermissions()
        ' ON CONFLICT DO NOTHING lets the test run again after clerk exists; copying admin's
        ' stored password lets SignIn's default password work, and no permission rows are added
        ' for clerk.
        Db.Query("INSERT INTO Users (Login, Password) SELECT 'clerk', Password FROM Users WHERE Login='admin' ON CONFLICT DO NOTHING")
        Dim b As New Browser
        b.SignIn(login:="clerk")
        b.PostBack("btn_Continue", "Continue")
        b.Open("AboutUs.aspx")
        Assert.Equal("/UserPermissions.aspx", b.Url)
    End Sub

    <Fact>
    Public Sub LogOutEndsTheSessionAndGuardedPagesSendToLogOut()
        Dim b = Browser.SignedIn()
        b.Open("LogOut.aspx")
        Assert.Contains("href=""Default.aspx""", b.Html)
        ' The ?. and & "" turn a missing cookie into "", so the check passes whether the cookie is
        ' removed or emptied.
        Assert.Equal("", b.Cookies.GetCookies(New Uri(Browser.BaseUrl))("AuthToken")?.Value & "")
        b.Open("Blank.aspx")
        Assert.Equal("/LogOut.aspx", b.Url)
        b.Open("LicenseKeyViolation.aspx")
        Assert.Equal("/LogOut.aspx", b.Url)
        b.Open("Main.aspx")
        Assert.Equal("/LogOut.aspx", b.Url)
    End Sub

    <Fact>
    Public Sub ErrorPageShowsAndHidesDetails()
        Dim b As New Browser
        ' A visitor without a session is first sent to LogOut.aspx; the same Browser, opening the
        ' page again, reaches the error page itself.
        b.Open("ErrorPage.aspx")
        Assert.Equal("/LogOut.aspx", b.Url)
        b.Open("ErrorPage.aspx")
        Assert.Equal("/ErrorPage.aspx", b.Url)
        ' Each postback of DetailLinkButton toggles the details box, so the second one hides it
        ' again.
        b.PostBack("__EVENTTARGET", "DetailLinkButton")
        Assert.Contains("id=""MessageTextBox""", b.Html)
        Assert.Equal("Hide Details", b.TextOf("DetailLinkButton"))
        b.PostBack("__EVENTTARGET", "DetailLinkButton")
        Assert.DoesNotContain("id=""MessageTextBox""", b.Html)
    End Sub

    <Fact>
    Public Sub ErrorDetailsAreShownToSignedInUsersOnly()
        Dim visitor As New Browser
        visitor.Open("Default.aspx")
        ' The request for a missing page ends on the error page, whose details link is then
        ' posted.
        visitor.Open("NoSuchPage.aspx")
        visitor.PostBack("__EVENTTARGET", "DetailLinkButton")
        Assert.Equal("The details are shown to signed-in users only.", visitor.TextOf("MessageTextBox").Trim())
        Dim b = Browser.SignedIn()
        b.Open("NoSuchPage.aspx")
        b.PostBack("__EVENTTARGET", "DetailLinkButton")
        ' A signed-in user sees the actual error message, naming the missing file.
        Assert.Contains("Error Message:The file '/NoSuchPage.aspx' does not exist.", b.TextOf("MessageTextBox"))
    End Sub

End Class
