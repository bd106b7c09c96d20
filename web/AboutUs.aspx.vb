Imports eBioServerLibrary

Partial Class AboutUs
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState
     
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Session("MasterSettings") Is Nothing Then
            Response.Write("<script type='text/javascript'>top.location.href='Default.aspx'</script>")

        ElseIf Not CType(Session("LoginUser"), eBioServerLibrary.Data.Admin.User).PermissionNameList.Contains("AboutUs") Then
            Response.Redirect("~/UserPermissions.aspx")

        Else
            ' The dialog is shown on every permitted request, but LoadDetails runs only on the
            ' first GET, so a postback keeps the license key the user typed into the text box.
            AboutUsDialog.VisibleOnLoad = True
            AboutUsDialog.Visible = True

            If Not IsPostBack Then
                LoadDetails()
            End If
        End If
    End Sub

    Public Sub lnk_EditLicense_onServerClick(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim mLicStatus As String = txt_LicenceKey.Text
        Dim mBlocked As Boolean
        Dim mLEmployees As Integer
        Dim mLDevices As Integer
        Dim mValidUpto As Boolean        
        ' ValidateLicense checks the typed key against the session's activation code and fills the
        ' employee and device counts and the blocked and valid-upto flags through its arguments.
        Dim mValidated As Boolean = Manage.MasterSettingsManagement.ValidateLicense(mLicStatus, CType(Session("MasterSettings"), eBioServerLibrary.Data.Admin.MasterSettings).ActivationCode, mLEmployees, mLDevices, mBlocked, mValidUpto)

        ' The failure text is set first and is replaced only when the key both validates and is
        ' still valid.
        lbl_Message.Text = "Invalid License Key"

        If mValidated And mValidUpto Then
            ' mLicStatus started as the typed key and was passed to ValidateLicense, so the status
            ' is reset to "Not Blocked" only when that call left it different from the text box.
            If txt_LicenceKey.Text <> mLicStatus Then
                CType(Session("MasterSettings"), eBioServerLibrary.Data.Admin.MasterSettings).LicenseStatus = "Not Blocked"
            End If
            CType(Session("MasterSettings"), eBioServerLibrary.Data.Admin.MasterSettings).License = txt_LicenceKey.Text
            ' The whole MasterSettings object held in session is saved, so any other changes on
            ' that session copy are stored along with the new key.
            Manage.MasterSettingsManagement.SaveLicenseKey(CType(Session("MasterSettings"), eBioServerLibrary.Data.Admin.MasterSettings))
            lbl_Message.ForeColor = Drawing.Color.Blue
            lbl_Message.Text = "License Key Updated Successfully."
        End If
    End Sub

    Private Sub LoadDetails()
        Dim ObjError As New Data.Common.ErrorObj
        Dim ObjMasterSettingsDetails As New Data.Admin.MasterSettings
        ' Settings are read fresh and replace the session copy, which the license handler later
        ' edits and saves.
        Manage.MasterSettingsManagement.GetMasterSettingsDetails(ObjMasterSettingsDetails, ObjError, True)
        Session("MasterSettings") = ObjMasterSettingsDetails

        lbl_SoftwareVersion.Text = CType(Session("MasterSettings"), Data.Admin.MasterSettings).Version
        txt_LicenceKey.Text = CType(Session("MasterSettings"), Data.Admin.MasterSettings).License
        lbl_ActivationCode.Text = CType(Session("MasterSettings"), Data.Admin.MasterSettings).ActivationCode
        lbl_Noofemployee.Text = "(" & "#Employees:" & CType(Session("MasterSettings"), Data.Admin.MasterSettings).LEmployees & ")"
        lbl_NoofDevice.Text = "(" & "#Device:" & CType(Session("MasterSettings"), Data.Admin.MasterSettings).LDevices & ")"
        ' With LDevices at 995, both labels read "No Limit" instead of showing the counts from
        ' settings.
        If (CType(Session("MasterSettings"), Data.Admin.MasterSettings).LDevices >= 990) Then
            lbl_Noofemployee.Text = "(" & "#Employees:No Limit)"
            lbl_NoofDevice.Text = "(" & "#Device:No Limit)"
        End If

    End Sub
End Class
