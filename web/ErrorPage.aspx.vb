Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Partial Class ErrorPage
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'Disable cache
        HttpContext.Current.Response.Cache.SetAllowResponseInBrowserHistory(False)
        ' These calls ask browsers and proxies not to keep or store the error page, so it is built
        ' again each time instead of being shown from history.
        HttpContext.Current.Response.Cache.SetCacheability(HttpCacheability.NoCache)
        HttpContext.Current.Response.Cache.SetNoServerCaching()
        HttpContext.Current.Response.Cache.SetNoStore()
        Page.Response.Cache.SetExpires(DateTime.Now.AddSeconds(60))
        Page.Response.Cache.SetValidUntilExpires(True)

        Dim mCurrentPage As String = ""
        If Request.UrlReferrer IsNot Nothing Then
            ' The last path segment of the referrer is kept; a referrer of /web/AboutUs.aspx gives
            ' "AboutUs.aspx".
            mCurrentPage = Request.UrlReferrer.Segments(Request.UrlReferrer.Segments.Length - 1)
        End If
        ' A request with no referrer, such as a typed address, leaves the page name empty and is
        ' sent to LogOut.aspx.
        If mCurrentPage = "" Then
            Response.Redirect("LogOut.aspx")
        End If
    End Sub

    Protected Sub DetailLinkButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DetailLinkButton.Click
        ' Respond to the click and display the details of the Exception to a signed-in user
        If Me.MessagePanel.Visible Then
            Me.MessagePanel.Visible = False
            Me.DetailLinkButton.Text = "Show Details"
        Else
            ' The message and stack trace are shown only when an error is recorded and the session
            ' AuthToken matches the cookie, which is the same test Blank.aspx uses.
            If Message.strError IsNot Nothing AndAlso Session("AuthToken") IsNot Nothing AndAlso Request.Cookies("AuthToken") IsNot Nothing AndAlso Session("AuthToken").ToString().Equals(Request.Cookies("AuthToken").Value) Then
                MessageTextBox.Text = "Error Caught in Application_Error event" + ControlChars.Lf + _
                  "Error in: " + Request.Url.ToString() + ControlChars.Lf + _
                  ControlChars.Lf + "Error Message:" + Message.strError.ToString() + ControlChars.Lf + ControlChars.Lf + _
                  "Stack Trace:" + Message.strErrorStack.ToString()
            ElseIf Message.strError IsNot Nothing Then
                ' An error exists but the caller has no matching token, so only a notice is shown.
                MessageTextBox.Text = "The details are shown to signed-in users only."
            Else
                MessageTextBox.Text = "There is no exception."
            End If
            Me.MessagePanel.Visible = True
            Me.DetailLinkButton.Text = "Hide Details"
        End If

    End Sub

End Class
