' Lists device logs for a chosen year, month, day range and device. Each request first requires
' the session and cookie auth tokens to match and the user to hold the DeviceManagement
' permission. On first load it fills the date and device controls and the two shared lookup
' tables, and sets a row limit of 50. LoadLogs then binds the grid on every request, and row
' binding turns the code cells into text through those tables. Changing the month or year rebuilds
' the day lists, and the second button sends the same date range to another page.
Imports eBioServerLibrary.Data
Imports eBioServerLibrary.Manage
Imports eBioServerLibrary.Utilities
Imports EBioServerLibrary.Data.Common
Imports System.Data

Partial Class Manage_DeviceLogList
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Shared fields, so one pair of lookup tables serves every session of this page, and any
    ''' session's first load replaces both.
    ''' </summary>
    Shared dictVerifyMode As New Dictionary(Of String, String)
    Shared dictAttendanceState As New Dictionary(Of String, String)

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Both tokens must be present and equal; a missing or different token ends the request at
        ' the logout page.
        If Not Session("AuthToken") Is Nothing AndAlso Not Request.Cookies("AuthToken") Is Nothing Then

            If Not Session("AuthToken").ToString.Equals(Request.Cookies("AuthToken").Value) Then

                Response.Redirect("~/LogOut.aspx")
            End If
        Else
            Response.Redirect("~/LogOut.aspx")
        End If

        CheckPermission()

        If Not IsPostBack Then

            Me.txtYear.Text = Now().Year.ToString
            Me.ddlMonth.SelectedValue = Now().Month.ToString()
            AddDates(txtYear.Text, Me.ddlMonth.SelectedValue.ToString)
            LoadDevice()
            LoadAttendanceStates()
            LoadVerificationMode()
            ' String row limit that LoadLogs passes to the log query.
            Session("DataLimit") = "50"

        End If


        ' Runs on every request, postbacks included, so a btnGo click binds the grid again after
        ' this first bind.
        LoadLogs()
        If (Dg_DeviceLogs1.PageSize * (Dg_DeviceLogs1.CurrentPageIndex() + 1)) >= CInt(Session("DataLimit").ToString) Then
        End If

    End Sub

    Public Sub CheckPermission()
        Dim objUser As eBioServerLibrary.Data.Admin.User = Me.Session("LoginUser")
        If Not objUser.PermissionNameList.Contains("DeviceManagement") Then
            Response.Redirect("~/UserPermissions.aspx")
        End If
    End Sub

    ''' <summary>
    ''' Callers pass strings, which VB converts to Integer at the call, so a non-numeric year throws
    ''' before the Try and callers catch it. The lists are cleared outside the Try, so any failure
    ''' inside leaves them empty.
    ''' </summary>
    Private Sub AddDates(ByVal intYear As Integer, ByVal intMonth As Integer)

        Me.ddlFromDate.Items.Clear()
        Me.ddlToDate.Items.Clear()
        Try

            Dim dtFromDate As Date = intYear & "-" & intMonth & "-1"

            Dim dtToDate As Date = CommonFunctions.LastDayOfMonth(dtFromDate)

            ' The day number of the date from LastDayOfMonth sets the item count. For year 2024
            ' and month 2, if that date is the 29th, items 1 to 29 are added, each with text and
            ' value equal to the day. From is set to 1 and To to 29.
            For intDay As Integer = 0 To CType(dtToDate.ToString("dd"), Integer) - 1
                Me.ddlFromDate.Items.Insert(intDay, New ListItem(intDay + 1, intDay + 1))
                Me.ddlToDate.Items.Insert(intDay, New ListItem(intDay + 1, intDay + 1))
            Next
            Me.ddlFromDate.SelectedValue = "1"
            Me.ddlToDate.SelectedValue = dtToDate.ToString("dd")

        Catch ex As Exception

        End Try


    End Sub

    Private Sub LoadVerificationMode()

        ' Fills a new dictionary and only then shares it, so no request reads one that is still
        ' being filled, and a request already holding the old one still reads a full copy.
        Dim dictLoaded As New Dictionary(Of String, String)
        eBioServerLibrary.Manage.DeviceManagement.GetVerificationMode(dictLoaded)
        dictVerifyMode = dictLoaded

    End Sub

    Private Sub LoadAttendanceStates()

        Dim dictLoaded As New Dictionary(Of String, String)
        ' The library fills the passed dictionary; RowDataBound looks up cell 7 codes in it.
        eBioServerLibrary.Manage.DeviceManagement.GetAttendanceStates(dictLoaded)
        dictAttendanceState = dictLoaded

    End Sub

    Private Sub LoadDevice()

        Dim objErr As New eBioServerLibrary.Data.Common.ErrorObj
        Dim arrDevice As New ArrayList
        Dim recListItem As eBioServerLibrary.Data.Common.RecordList

        ' On any error message the device list stays unbound, and LoadLogs then sends an empty
        ' device value.
        eBioServerLibrary.Manage.ManualEntryManagement.GetDeviceList(arrDevice, objErr, "")

        If Not objErr.Message = "" Then
            Exit Sub
        End If

        ' "All" with Id 0 goes first, so it is selected by default. With no devices, nothing is
        ' bound.
        If arrDevice.Count > 0 Then
            recListItem = New eBioServerLibrary.Data.Common.RecordList
            recListItem.Id = 0
            recListItem.Name = "All"
            arrDevice.Insert(0, recListItem)
            drp_Devices.DataSource = arrDevice
            drp_Devices.DataValueField = "Id"
            drp_Devices.DataTextField = "Name"
            drp_Devices.DataBind()

        End If

    End Sub

    Private Sub LoadLogs()

        ' The year must be four digits, the first not 0.
        If Not Me.txtYear.Text = "" And Me.txtYear.Text.Length > 3 And Me.txtYear.Text Like "[1-9]###" Then
            Me.lblError.Text = ""

            Dim dtFromDate, dtToDate As Date
            Dim strCriteria As String = ""

            Try
                ' An impossible date throws here. For example, To day 31 with month 4 gives
                ' "2024-4-31". The catch rebuilds the day lists for the month and retries with the
                ' full month's range. A second failure is not caught.
                dtFromDate = CType(Me.txtYear.Text & "-" & Me.ddlMonth.SelectedValue.ToString & "-" & Me.ddlFromDate.SelectedValue.ToString, Date)
                dtToDate = CType(Me.txtYear.Text & "-" & Me.ddlMonth.SelectedValue.ToString & "-" & Me.ddlToDate.SelectedValue.ToString, Date)
            Catch ex As Exception
                Call AddDates(Me.txtYear.Text, Me.ddlMonth.SelectedValue.ToString)
                dtFromDate = CType(Me.txtYear.Text & "-" & Me.ddlMonth.SelectedValue.ToString & "-" & Me.ddlFromDate.SelectedValue.ToString, Date)
                dtToDate = CType(Me.txtYear.Text & "-" & Me.ddlMonth.SelectedValue.ToString & "-" & Me.ddlToDate.SelectedValue.ToString, Date)
            End Try


            ' The range runs from midnight of the From day to 23:59:59 of the To day, so the whole
            ' end day is included. Month and year are also passed on their own.
            strCriteria = strCriteria & " dl.LogDate >= #" & dtFromDate.ToString("yyyy-MM-dd") & " 00:00 # And "
            strCriteria = strCriteria & " dl.LogDate <= #" & dtToDate.ToString("yyyy-MM-dd") & " 23:59:59 #  "

            Dim dv As New DataView
            Dim objErr As New eBioServerLibrary.Data.Common.ErrorObj

            eBioServerLibrary.Manage.DeviceManagement.GetDeviceLogList(dv, Me.ddlMonth.SelectedValue.ToString, Me.txtYear.Text, Me.drp_Devices.SelectedValue.ToString, objErr, Session("DataLimit").ToString, strCriteria)
            ' On error the grid keeps its previous data and the error is shown.
            If Not objErr.Message = "" Then
                Me.lblError.Text = Server.HtmlEncode(objErr.Message)
                Exit Sub
            End If

            ' Renames the upper-case result columns so the bound view exposes them under these
            ' names.
            dv.Table.Columns("DEVICELOGID").ColumnName = "DeviceLogId"
            dv.Table.Columns("TABLENAME").ColumnName = "TableName"
            dv.Table.Columns("FILENAME").ColumnName = "FileName"
            Dg_DeviceLogs1.DataSource = dv
            Dg_DeviceLogs1.DataBind()

        Else
            lblError.Text = "Please enter valid year"

        End If


    End Sub

    Protected Sub btnGo_Click(sender As Object, e As EventArgs) Handles btnGo.Click
        LoadLogs()
    End Sub

    Protected Sub Dg_DeviceLogs1_RowDataBound(sender As Object, e As Obout.Grid.GridRowEventArgs) Handles Dg_DeviceLogs1.RowDataBound
        ' Cell 8 holds a verification mode code. A code missing from the table throws
        ' KeyNotFoundException, which is caught and leaves the cell blank.
        If Not String.IsNullOrEmpty(e.Row.Cells(8).Text) Then
            Try
                e.Row.Cells(8).Text = dictVerifyMode(e.Row.Cells(8).Text)
            Catch ex As Exception
                e.Row.Cells(8).Text = ""
            End Try
        End If

        ' Cell 7 holds an attendance state code; it is translated the same way, and unknown codes
        ' become blank.
        If Not String.IsNullOrEmpty(e.Row.Cells(7).Text) Then
            Try
                e.Row.Cells(7).Text = dictAttendanceState(e.Row.Cells(7).Text)
            Catch ex As Exception
                e.Row.Cells(7).Text = ""
            End Try
        End If

    End Sub

    Protected Sub ddlMonth_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlMonth.SelectedIndexChanged

        ' An empty year falls back to the current year, so the day lists can still be built.
        If Me.txtYear.Text = "" Then Me.txtYear.Text = Now().Year.ToString

        Try
            AddDates(Me.txtYear.Text, Me.ddlMonth.SelectedValue.ToString)
        Catch ex As Exception
            Me.lblError.Text = "Please enter valid year"
        End Try

    End Sub

    Protected Sub txtYear_TextChanged(sender As Object, e As EventArgs) Handles txtYear.TextChanged
        Me.lblError.Text = ""

        ' An empty year only shows the message and leaves the day lists as they were.
        If Me.txtYear.Text <> "" Then
            Try
                AddDates(Me.txtYear.Text, Me.ddlMonth.SelectedValue.ToString)
            Catch ex As Exception
                Me.lblError.Text = "Please enter valid year"
            End Try
        Else
            lblError.Text = "Please enter valid year"
        End If
    End Sub

    Protected Sub btnLogsWithTemp_Click(sender As Object, e As EventArgs) Handles btnLogsWithTemp.Click

        ' Uses the same year check and date fallback as LoadLogs, but redirects instead of
        ' binding.
        If Not Me.txtYear.Text = "" And Me.txtYear.Text.Length > 3 And Me.txtYear.Text Like "[1-9]###" Then
            Me.lblError.Text = ""

            Dim dtFromDate, dtToDate As Date
            Dim strCriteria As String = ""

            Try
                dtFromDate = CType(Me.txtYear.Text & "-" & Me.ddlMonth.SelectedValue.ToString & "-" & Me.ddlFromDate.SelectedValue.ToString, Date)
                dtToDate = CType(Me.txtYear.Text & "-" & Me.ddlMonth.SelectedValue.ToString & "-" & Me.ddlToDate.SelectedValue.ToString, Date)
            Catch ex As Exception
                Call AddDates(Me.txtYear.Text, Me.ddlMonth.SelectedValue.ToString)
                dtFromDate = CType(Me.txtYear.Text & "-" & Me.ddlMonth.SelectedValue.ToString & "-" & Me.ddlFromDate.SelectedValue.ToString, Date)
                dtToDate = CType(Me.txtYear.Text & "-" & Me.ddlMonth.SelectedValue.ToString & "-" & Me.ddlToDate.SelectedValue.ToString, Date)
            End Try


            ' Joining a Date into the string uses VB's conversion, so the values carry the current
            ' culture's date text and are not URL-encoded.
            Response.Redirect("DeviceLogListWithTempAndMask.aspx?StartDate=" & dtFromDate & "&EndDate=" & dtToDate)

        Else
            lblError.Text = "Please enter valid year"

        End If


    End Sub
End Class
