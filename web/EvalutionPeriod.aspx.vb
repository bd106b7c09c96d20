''' <summary>Where sign-in sends an administrator during the evaluation period.</summary>
Partial Public Class EvalutionPeriod
    Inherits System.Web.UI.Page

    Protected WithEvents lbl_Days As Label
    Protected WithEvents btn_Continue As Button

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A missing LoginUser session value sends the visitor to Default.aspx; Response.Redirect
        ' ends the response there, so the label is not set.
        If Session("LoginUser") Is Nothing Then
            Response.Redirect("Default.aspx")
        End If
        Dim intDays As Integer
        ' A missing or non-numeric Diff leaves intDays at 0, so the label shows "0"; for example
        ' "?Diff=12" shows "12".
        Integer.TryParse(Request.QueryString("Diff"), intDays)
        lbl_Days.Text = intDays.ToString()
    End Sub

    Protected Sub btn_Continue_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_Continue.Click
        Session("VerifyUser") = ""
        Dim AuthToken As String = Guid.NewGuid().ToString
        ' The same new GUID goes into both the session and the AuthToken cookie.
        Session("AuthToken") = AuthToken
        Response.Cookies.Add(New HttpCookie("AuthToken", AuthToken))
        Response.Redirect("Main.aspx")
    End Sub

End Class
