Imports Microsoft.VisualBasic
Imports System
Imports System.Linq
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.HttpServerUtility
Imports System.IO.File
Imports System.IO.FileStream
Imports System.Data
Imports System.Drawing.Image
Imports eBioServerLibrary

''' <summary>
''' Code-behind for the page that registers an employee's fingerprint templates. The employee comes
''' from the EmployeeId query string value. On first load, the stored templates are put into hidden
''' fields. Saving replaces every stored fingerprint row for that employee with the templates the
''' browser posted back.
''' </summary>
Public Class Manage_RegisterEmployeeFinger
    Inherits System.Web.UI.Page

    Protected WithEvents Head1 As System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents MyHeader As header
    Protected WithEvents lbl_EmpName As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' The browser posts this field as a bracketed, comma-separated list, for example "[t1,t2]".
    ''' btn_Save_Click strips the brackets and splits on commas, so a template must not itself
    ''' contain a comma.
    ''' </summary>
    Protected WithEvents fingerTemplate10 As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' This holds the finger ids for the templates in fingerTemplate10. Position i here pairs with
    ''' position i there, for example "[3,7]" alongside "[t1,t2]".
    ''' </summary>
    Protected WithEvents fingerId As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' LoadExistingTemplatesFromDB fills this field, and fingerIdDB below, in the same row order.
    ''' The nth template here belongs to the nth id in fingerIdDB.
    ''' </summary>
    Protected WithEvents fingerTemplate10DB As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents fingerIdDB As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents btn_Save As System.Web.UI.WebControls.Button
    Protected WithEvents lblResult As System.Web.UI.WebControls.Label
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The request must carry an AuthToken cookie equal to the session's token. A missing token
        ' on either side, or a mismatch, sends the user to log out.
        If Session("AuthToken") IsNot Nothing AndAlso Request.Cookies("AuthToken") IsNot Nothing Then
            If Not Session("AuthToken").ToString.Equals(Request.Cookies("AuthToken").Value) Then
                Response.Redirect("~/LogOut.aspx")
            End If
        Else
            Response.Redirect("~/LogOut.aspx")
        End If

        ' This runs on postbacks as well, so the save handler is also covered by the permission
        ' check.
        CheckPermission()

        If Not IsPostBack Then
            fingerTemplate10DB.Value = ""
            fingerIdDB.Value = ""
            ' The name is HTML-encoded because it comes straight from the query string and is
            ' shown as label text.
            lbl_EmpName.Text = Server.HtmlEncode(Request.QueryString("EmployeeName"))
            LoadExistingTemplatesFromDB()
        End If

    End Sub


    ''' <summary>
    ''' Reads the employee's fingerprint rows and joins the Bio and BioId columns into two comma
    ''' lists. For example, rows (Bio "A", BioId 3) and (Bio "B", BioId 7) give "A,B" and "3,7".
    ''' With no rows, both hidden fields are emptied.
    ''' </summary>
    Private Sub LoadExistingTemplatesFromDB()

        Dim strAllTemplates As String = ""
        Dim strAllBioIds As String = ""
        Dim dv As New DataView
        Dim errorObj As New eBioServerLibrary.Data.Common.ErrorObj

        Dim filterExp As String = ""

        Dim employeeId As Integer = 0
        ' TryParse leaves employeeId at 0 when the value is missing or not numeric. The filter
        ' then holds only a number, never raw query text.
        Integer.TryParse(Request.QueryString("EmployeeId"), employeeId)
        filterExp = " EmployeesBio.EmployeeId=" & employeeId.ToString() & " and BioType='Fingerprint' "
        eBioServerLibrary.Manage.DeviceManagement.GetEmployeeBioWithFilterExperession(dv, filterExp, errorObj)

        If dv.Count > 0 Then

            strAllTemplates = ""
            strAllBioIds = ""

            Dim templatesList As New ArrayList
            Dim bioIDList As New ArrayList

            Dim Index As Integer = 0
            Do While dv.Count > Index
                templatesList.Add(dv.Item(Index).Item("Bio").ToString)
                strAllTemplates = strAllTemplates & dv.Item(Index).Item("Bio").ToString & ","
                bioIDList.Add(dv.Item(Index).Item("BioId").ToString)
                strAllBioIds = strAllBioIds & dv.Item(Index).Item("BioId").ToString & ","
                Index = Index + 1
            Loop

            ' Each item was appended with a trailing comma, so only the final comma is removed
            ' here.
            strAllTemplates = strAllTemplates.TrimEnd(","c)
            strAllBioIds = strAllBioIds.TrimEnd(","c)

            fingerTemplate10DB.Value = strAllTemplates
            fingerIdDB.Value = strAllBioIds

        Else
            fingerTemplate10DB.Value = ""
            fingerIdDB.Value = ""
        End If
    End Sub
    ''' <summary>
    ''' Casts the session's login user and redirects anyone whose permission list lacks
    ''' "DeviceManagement".
    ''' </summary>
    Public Sub CheckPermission()
        If Not CType(Session("LoginUser"), eBioServerLibrary.Data.Admin.User).PermissionNameList.Contains("DeviceManagement") Then
            Response.Redirect("~/UserPermissions.aspx")
        End If
    End Sub
    Protected Sub btn_Save_Click(sender As Object, e As EventArgs) Handles btn_Save.Click

        Dim templates As String = fingerTemplate10.Value.ToString()
        Dim bioIdList As String = fingerId.Value.ToString()

        ' For example, "[t1,t2]" becomes "t1,t2" and splits into 2 templates. An empty post splits
        ' into one empty item.
        templates = templates.TrimStart("["c)
        templates = templates.TrimEnd("]"c)

        bioIdList = bioIdList.TrimStart("["c)
        bioIdList = bioIdList.TrimEnd("]"c)

        Dim arryTemplates() As String = templates.Split(","c)
        Dim arrayBioId() As String = bioIdList.Split(","c)

        Dim index As Integer = 0

        Dim errorObj As New eBioServerLibrary.Data.Common.ErrorObj

        Dim FilterExp As String = ""

        Dim employeeId As Integer = 0
        Integer.TryParse(Request.QueryString("EmployeeId"), employeeId)
        FilterExp = " EmployeeId=" & employeeId.ToString() & "  and BioType='Fingerprint' "
        ' Each template needs a whole-number finger id, checked before the stored ones are deleted.
        Dim bioId As Integer
        ' An empty or single-space template list skips this check. That lets a save with no
        ' templates clear the employee's fingerprints.
        If templates <> "" And templates <> " " AndAlso (arrayBioId.Length < arryTemplates.Length OrElse Not arrayBioId.All(Function(id) Integer.TryParse(id, bioId))) Then
            lblResult.Text = "Finger templates were not saved: each needs a finger id."
            Exit Sub
        End If
        ' Every stored fingerprint row for the employee is removed first. The loop below then
        ' re-inserts the posted set as the full new set.
        eBioServerLibrary.Manage.DeviceManagement.DeleteEmployeeFingerBioFromWeb(FilterExp, errorObj)

        If errorObj.Message <> "" Then
            lblResult.Text = errorObj.Message
        ElseIf templates <> "" And templates <> " " Then

            ' A fresh error object keeps the delete's state out of the save results. The one
            ' object is passed to every save call and is checked only after the loop.
            errorObj = New eBioServerLibrary.Data.Common.ErrorObj

            For index = 0 To arryTemplates.Length - 1

                Dim templateList As New ArrayList
                templateList.Add(arryTemplates(index).ToString)

                ' Each template is saved on its own, with the finger id at the same position in
                ' arrayBioId. The earlier check guarantees those ids parse as integers.
                eBioServerLibrary.Manage.DeviceManagement.SaveEmployeeBioSensorFromWeb(CInt(Request.QueryString("EmployeeId").ToString), "", "", 0, templateList, "", "10", errorObj, CInt(arrayBioId(index).ToString))
            Next

            If errorObj.Message <> "" Then
                lblResult.Text = errorObj.Message
            Else
                ' Reloading refreshes the hidden DB fields so the page shows what is now stored.
                LoadExistingTemplatesFromDB()
                lblResult.Text = "Finger templates saved successfully."
            End If
        Else
            ' The delete ran and nothing was re-inserted, so the employee is left with no
            ' fingerprint templates.
            LoadExistingTemplatesFromDB()
            lblResult.Text = "Finger templates got cleared from DB."
        End If



    End Sub


End Class
