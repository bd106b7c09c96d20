Imports System
Imports System.Web
Imports System.Web.Security
Imports System.Web.Profile
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebParts

''' <summary>
''' Guards the page with the login token pair: a request passes only when the session and the
''' browser both carry an AuthToken and the two match.
''' </summary>
Public Class LicenseKeyViolation
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ''''''''to restrict session'''''''''
        If Session("AuthToken") IsNot Nothing AndAlso Request.Cookies("AuthToken") IsNot Nothing Then

            ' Default.aspx gives both the same new GUID at login, so a stale cookie or one from
            ' another session fails this check.
            If Not Session("AuthToken").ToString().Equals(Request.Cookies("AuthToken").Value) Then
                Response.Redirect("~/LogOut.aspx")
            End If

        Else
            ' If either value is missing, the request also goes to the logout page.
            Response.Redirect("~/LogOut.aspx")
        End If
    End Sub
End Class
