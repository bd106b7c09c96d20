Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO

''' <summary>
''' Shows a single stored device-log photo, looked up from the TableName and Id query string values,
''' as an inline image.
''' </summary>
Public Class Manage_ViewAttendancePhoto
    Inherits System.Web.UI.Page

    Protected WithEvents img_Photo As System.Web.UI.WebControls.Image
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Signed-in users holding "DeviceManagement" only, as on the log list that links here.
        If Not Session("AuthToken") Is Nothing AndAlso Not Request.Cookies("AuthToken") Is Nothing Then
            If Not Session("AuthToken").ToString.Equals(Request.Cookies("AuthToken").Value) Then
                Response.Redirect("~/LogOut.aspx")
            End If
        Else
            Response.Redirect("~/LogOut.aspx")
        End If
        Dim objUser As eBioServerLibrary.Data.Admin.User = Me.Session("LoginUser")
        If Not objUser.PermissionNameList.Contains("DeviceManagement") Then
            Response.Redirect("~/UserPermissions.aspx")
        End If

        If Not IsPostBack Then
            ' Display photo if image ID is specified in the querystring

            Try

                Dim errorObj As New eBioServerLibrary.Data.Common.ErrorObj
                Dim MemStr As New MemoryStream()
                Dim imgByteArray() As Byte = Nothing

                ' A missing TableName makes ToString throw, and the empty Catch then leaves the
                ' image blank. Names with anything other than word characters exit the Try before
                ' the lookup runs.
                Dim TableName = Request.QueryString("TableName").ToString
                If Not System.Text.RegularExpressions.Regex.IsMatch(TableName, "^\w+$") Then
                    Exit Try
                End If
                Dim ValueCriteria = Request.QueryString("Id").ToString
                Dim TopSize As String = "0"
                Dim Thumbnail As String = "0"
                ' imgByteArray is filled by reference. TopSize and Thumbnail are passed as "0"
                ' strings.
                eBioServerLibrary.Manage.DeviceManagement.GetDeviceLogPhotoById(imgByteArray, TableName, ValueCriteria, errorObj, TopSize, Thumbnail)
                ' A base64 data URI embeds the bytes in the page, so no separate image request is
                ' needed.
                img_Photo.ImageUrl = "data:image;base64," & Convert.ToBase64String(imgByteArray)


            Catch ex As Exception

            End Try

        End If

    End Sub


End Class
