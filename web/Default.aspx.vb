Imports System
Imports System.Data
Imports System.Linq
Imports System.Security.Cryptography
Imports System.Web
Imports System.Web.Security
Imports System.Web.Profile
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebParts
Imports System.Xml.Linq

Partial Class _Default
    Inherits System.Web.UI.Page

    Public Shared IsUnderEvalution As Boolean
    Public Shared Diff As Integer


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not IsPostBack Then

            If Session("AuthToken") Is Nothing Then

                Response.AddHeader("Pragma", "no-cache")
                Response.CacheControl = "no-cache"
                Response.Cache.SetAllowResponseInBrowserHistory(False)
                Response.Cache.SetCacheability(System.Web.HttpCacheability.NoCache)
                Response.Cache.SetNoStore()
                Response.Expires = -1
                ClientScript.RegisterClientScriptBlock(Me.GetType, "signout", "DisableHistory()", True)

                Response.Cookies("AuthToken").Value = String.Empty
                Response.Cookies("AuthToken").Expires = DateTime.Now.AddMonths(-20)
            End If


            Dim Notify As String = ""
            Session("rnumb") = NextNonce()
            Notify = Convert.ToString(Session("rnumb"))

        End If
    End Sub

    Protected Sub Btn_Ok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Btn_Ok.Click

        Dim ErrorObj As New eBioServerLibrary.Data.Common.ErrorObj
        Dim UserObj As New eBioServerLibrary.Data.Admin.User


        If Trim(txt_LoginName.Text) = "" Then
            lbl_InValidError.Text = "Error:-Please Enter Login Name."

            Exit Sub

        ElseIf Txt_Password.Text = "" Then
            lbl_InValidError.Text = "Error:-Please Enter Password."
            Exit Sub
        End If

        Try

            If txtCaptcha.Text.Trim() <> "" Then

                Captcha1.ValidateCaptcha(txtCaptcha.Text.Trim())

                If Captcha1.UserValidated Then
                    lbl_InValidError.ForeColor = Drawing.Color.Green
                    lbl_InValidError.Text = ""

                Else
                    lbl_InValidError.ForeColor = Drawing.Color.Red
                    lbl_InValidError.Text = "InValid code"
                    Exit Sub
                End If

            Else
                lbl_InValidError.Text = "InValid code"
                Exit Sub

            End If

        Catch ex As Exception
            lbl_InValidError.Text = "InValid code"
            Exit Sub
        End Try

        Dim RawPwd As String
        Dim SPWd As String
        Dim BytePwd As Byte()


        'Convert from base 64 to byte Array so that you can get password format(like the one front end sends to backend). After retriving password in right format, 
        'check the user password according to the old cryptography

        If Session("rnumb") Is Nothing OrElse Not Txt_Password.Text.StartsWith(Session("rnumb").ToString, StringComparison.Ordinal) Then
            lbl_InValidError.Text = "Can't Login, Invalid UserName or Password."
            Exit Sub
        End If
        RawPwd = Txt_Password.Text.Remove(0, Session("rnumb").ToString.Length)
        Try
            BytePwd = Convert.FromBase64String(RawPwd)
        Catch ex As FormatException
            lbl_InValidError.Text = "Can't Login, Invalid UserName or Password."
            Exit Sub
        End Try
        SPWd = System.Text.Encoding.UTF8.GetString(BytePwd)

        Dim Notify1 As String = ""

        UserObj.Login = txt_LoginName.Text
        '''''''''''''''''''''''''''' New code''''''''''''''''''''''''''''''
        UserObj.MigrateToOtherCryptography = 1
        UserObj.Password = ""
        eBioServerLibrary.Manage.UserManagement.AutoUpdateProductVersion(ErrorObj)
        eBioServerLibrary.Manage.UserManagement.CheckForMigratedToOtherCryptography(UserObj, ErrorObj)
        If UserObj.MigrateToOtherCryptography = 0 Then
            Dim oWebServ As New DeviceActivationReference.DeviceActivationCodeWebService
            Try

                Dim strOutPassword As String = ""
                Dim md5pwd As String = ""
                oWebServ.Timeout = 10000

                md5pwd = oWebServ.GetEncryptedMD5Password(SPWd, strOutPassword)

                If md5pwd <> "" Then
                    UserObj.APassword = SPWd
                    UserObj.Password = md5pwd
                    UserObj.NewPassword = eBioServerLibrary.Utilities.EncryptPassword.getEncryptedPassword(SPWd)
                End If

            Catch ex As Exception
                ErrorObj.Message = ex.Message
            Finally
                oWebServ.Dispose()
            End Try
        Else
            If Txt_Password.Text <> "" Then
                UserObj.APassword = SPWd
                UserObj.Password = eBioServerLibrary.Utilities.EncryptPassword.getEncryptedPassword(SPWd)
            End If
        End If
        UserObj.UserId = 0
        Notify1 = Session("rnumb") & UserObj.Password
        eBioServerLibrary.Manage.UserManagement.GetLoginDetails(UserObj, ErrorObj)

        If ErrorObj.Message <> "" Then
            lbl_InValidError.Text = "Error:-" & ErrorObj.Message
        Else
            If UserObj.UserId <> 0 Then
                '''''Checking for the validations of Master Settings
                Dim MasterSettingsObj As New eBioServerLibrary.Data.Admin.MasterSettings
                eBioServerLibrary.Manage.MasterSettingsManagement.GetMasterSettingsDetails(MasterSettingsObj, ErrorObj, True)
                Dim KeyOnDB As String = eBioServerLibrary.Utilities.Encryption64.Decrypt(MasterSettingsObj.LiecenecKey, "YOUR_LICENSE_KEY_PASSPHRASE")
                If KeyOnDB.Contains(";") Then
                    MasterSettingsObj.LiecenecKey = KeyOnDB.Split(";")(1)
                End If
                Session.Add("MasterSettings", MasterSettingsObj)
                '''''Checking for the validations of Master Settings Completed

                ''''''''''''''''' Checking for the validity of the MasterSettings

                Dim MasterSettingsValidateResult As Boolean
                MasterSettingsValidateResult = ValidateLicenseKey()

                '' Result 1:If enters with trial version
                ''' Conditions:  IsUnderEvalution=True; i.e. licencekey was invalid and moving under trial period
                ''''N Days Under Trial for Un Registered Customer. N=30 days from the day it is registered.


                '' Result 2:If trial period expires and Customer has no valid registered version (and licence may or may not be in table, if in table it will be invalid key)

                ''' Conditions: IsUnderEvalution=False


                If MasterSettingsValidateResult = True Then

                    If ErrorObj.Message <> "" Then
                        lbl_InValidError.Text = ErrorObj.Message

                        Exit Sub
                    End If

                    Session.Add("LoginUser", UserObj)

                    If IsUnderEvalution = True Then
                        Response.Redirect("EvalutionPeriod.aspx?Diff=" & Diff)


                        Exit Sub

                    Else

                        Dim PassW As String = ""
                        PassW = UserObj.Password.ToString
                        Session("VerifyUser") = ""
                        '''''''''''''New code for Auth Token with Guid'''''''''''''''''''''''''''''
                        Dim AuthToken As String = String.Empty
                        AuthToken = Guid.NewGuid().ToString
                        Session("AuthToken") = AuthToken
                        Response.Cookies.Add(New HttpCookie("AuthToken", AuthToken))
                        Response.Redirect("Main.aspx")

                        ''''''''''''''''''''New code for Auth Token with Guid end'''''''''''''''''''''''''''''''''''''''
                    End If

                Else
                    '''''''''''The above function will return which means it Found a registered version, 
                    '''' so need to check for what version?

                    ''' so The above function will return for one of the 3 conditions
                    '''Condition1:  A License key is Valid
                    '''Condition2:  A License key is Invalid

                    Session.Add("LoginUser", UserObj)
                    '''''''''''New code for Auth Token with Guid'''''''''''''''''''''''''''''
                    Dim AuthToken As String = String.Empty
                    AuthToken = Guid.NewGuid().ToString
                    Session("AuthToken") = AuthToken
                    Response.Cookies.Add(New HttpCookie("AuthToken", AuthToken))
                    ''''''''''''''''''''New code for Auth Token with Guid end'''''''''''''''''''''''''''''''''''''''
                    If ShowConfirmMessage("Please Update your license key") Then
                    End If


                End If


            Else
                lbl_InValidError.Text = "Can't Login, Invalid UserName or Password."
            End If

        End If

    End Sub


    Private Shared Function NextNonce() As Integer
        Dim buffer(3) As Byte
        Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
            rng.GetBytes(buffer)
        End Using
        Return BitConverter.ToInt32(buffer, 0) And Integer.MaxValue
    End Function

    Private Function Check(ByVal Username As String, ByVal Password As String, ByVal DBPassword As String) As Boolean
        If Username = "" OrElse Password = "" Then
            Return False
        Else


            Return ((Convert.ToString(Session("rnumb")) & DBPassword.ToLower.Trim) = Password.ToLower.Trim)

        End If

    End Function


    Private Function ValidateLicenseKey() As Boolean

        ''''''' This Line assigns for validity of validate(either expired or trial version expired or valid registeredKey expired)
        '''''''False= an expired key
        '''''''True= an valid key
        Dim KeyResult As Boolean
        Dim LicenseValidResult As Boolean
        Dim IsInvalid As Boolean
        Dim Result As Boolean = CType(Session("MasterSettings"), eBioServerLibrary.Data.Admin.MasterSettings).IsValidLicense

        IsUnderEvalution = False

        Dim ExpiredDaypassed As Integer
        Dim Remainingdays As Integer
        LicenseValidResult = eBioServerLibrary.Manage.MasterSettingsManagement.ValidateLicense(CType(Session("MasterSettings"), eBioServerLibrary.Data.Admin.MasterSettings).LiecenecKey, CType(Session("MasterSettings"), eBioServerLibrary.Data.Admin.MasterSettings).ActivationCode, Remainingdays, ExpiredDaypassed, IsInvalid, KeyResult)

        If LicenseValidResult = True And KeyResult = True Then

            Return True

        ElseIf Not (LicenseValidResult = True And KeyResult = True) Then

            'Checking the Expiry Message 
            'If date is less than Now date

            Diff = Math.Abs(DateDiff(DateInterval.Day, CType(CType(Session("MasterSettings"), eBioServerLibrary.Data.Admin.MasterSettings).ExpiryDate, Date), CType(Now.ToString("yyyy-MM-dd"), Date)))

            If CType(CType(Session("MasterSettings"), eBioServerLibrary.Data.Admin.MasterSettings).ExpiryDate, Date) < Now Then
                Diff = 0
            End If

            If Diff = 0 Or Diff > 30 Or CType(Session("MasterSettings"), eBioServerLibrary.Data.Admin.MasterSettings).LicenseStatus = "Blocked" Then

                Return False
            Else

                IsUnderEvalution = True
                Result = True
                Return Result

            End If

        Else


            If Result = True Then
            End If
            Return Result

        End If


    End Function

    Public Function ShowConfirmMessage(ByVal Msg As Object) As Boolean


        wnd_UpdateLicesnseMessageWindow.Visible = True
        wnd_UpdateLicesnseMessageWindow.VisibleOnLoad = True

        Return True
    End Function

    Protected Sub Btn_LicenseYes_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Btn_LicenseYes.Click

        Session("IsExpired") = "11"
        Response.Redirect("AboutUs.aspx")


    End Sub

End Class
