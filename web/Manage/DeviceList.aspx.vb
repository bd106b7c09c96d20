Imports Obout.Grid
Imports eBioServerLibrary
Imports eBioServerLibrary.Manage

''' <summary>
''' This page lists the terminals and queues device commands against grid selections. It relies on
''' dtTempDevices to resolve serial numbers back to full device rows.
''' </summary>
Public Class Manage_DeviceList
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Drives the device management page: after session and permission checks it binds the device
    ''' grid from DeviceManagement.GetDeviceDetails and turns menu clicks and popup confirmations
    ''' into queued device commands or redirects to the user pages. Checked rows arrive as
    ''' Hashtables keyed by the renamed column names, while select-all actions walk dtTempDevices by
    ''' position, so bulk actions need the grid and that cache from the same PopulateDataGrid call.
    ''' Each command is one text line ending in a line feed, handed with a serial number to
    ''' DeviceManagement.AddDeviceCommand. Outcomes return through a shared ErrorObj or a strError
    ''' list of failed serials, and ShowMessage shows one alert.
    ''' </summary>
    Protected WithEvents Head1 As System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents MyHeader As header
    Protected WithEvents ddlAutoRefresh As System.Web.UI.WebControls.DropDownList
    Protected WithEvents drp_FilterLocation As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtPageSize As System.Web.UI.WebControls.TextBox
    Protected WithEvents ddlCommand As System.Web.UI.WebControls.DropDownList
    Protected Column2 As Obout.Grid.Column
    Protected Column44 As Obout.Grid.Column
    Protected Column1 As Obout.Grid.Column
    Protected Column3 As Obout.Grid.Column
    Protected Column7 As Obout.Grid.Column
    Protected Column8 As Obout.Grid.Column
    Protected Column4 As Obout.Grid.Column
    Protected Column5 As Obout.Grid.Column
    Protected Column10 As Obout.Grid.Column
    Protected Column11 As Obout.Grid.Column
    Protected Column9 As Obout.Grid.Column
    Protected Column13 As Obout.Grid.Column
    Protected Column15 As Obout.Grid.Column
    Protected Column14 As Obout.Grid.Column
    Protected Column6 As Obout.Grid.Column
    Protected Column12 As Obout.Grid.Column
    Protected Column22 As Obout.Grid.Column
    Protected Column20 As Obout.Grid.Column
    Protected Column19 As Obout.Grid.Column
    Protected Column21 As Obout.Grid.Column
    Protected WithEvents tplEditBtn As Obout.Grid.GridTemplate
    Protected WithEvents tplAddBtn As Obout.Grid.GridTemplate
    Protected WithEvents tplViewUsersInDeviceBtn As Obout.Grid.GridTemplate
    Protected WithEvents LastPing_Template As Obout.Grid.GridTemplate
    Protected WithEvents DeviceStatus_Template As Obout.Grid.GridTemplate
    Protected WithEvents TemplateWithCheckbox As Obout.Grid.GridTemplate
    ''' <summary>
    ''' Every command routine on the page reads this grid: SelectedRecords yields one Hashtable per
    ''' checked row, keyed by the column names PopulateDataGrid renamed, and Rows.Count sets the
    ''' upper bound of the select-all loops that read dtTempDevices by position.
    ''' </summary>
    Protected WithEvents grid_Devices As Obout.Grid.Grid
    Protected WithEvents btn_ClearLogsFromDevice As System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents menuItem4 As OboutInc.EasyMenu_Pro.MenuItem
    Protected WithEvents menuSeparator2 As OboutInc.EasyMenu_Pro.MenuSeparator
    Protected WithEvents btn_ChangeIpAddress As OboutInc.EasyMenu_Pro.MenuItem
    Protected WithEvents menuSeparator3 As OboutInc.EasyMenu_Pro.MenuSeparator
    Protected WithEvents btn_ResetTransactionStamp As System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents menuItem3 As OboutInc.EasyMenu_Pro.MenuItem
    Protected WithEvents menuSeparator4 As OboutInc.EasyMenu_Pro.MenuSeparator
    Protected WithEvents btn_ResetOpStamp As System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents menuItem5 As OboutInc.EasyMenu_Pro.MenuItem
    Protected WithEvents menuSeparator5 As OboutInc.EasyMenu_Pro.MenuSeparator
    Protected WithEvents A1 As System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents menuItem6 As OboutInc.EasyMenu_Pro.MenuItem
    Protected WithEvents menuSeparator6 As OboutInc.EasyMenu_Pro.MenuSeparator
    Protected WithEvents menuItem7 As OboutInc.EasyMenu_Pro.MenuItem
    Protected WithEvents menuSeparator7 As OboutInc.EasyMenu_Pro.MenuSeparator
    Protected WithEvents btn_RestartDevice As System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents menuItem8 As OboutInc.EasyMenu_Pro.MenuItem
    Protected WithEvents menuSeparator8 As OboutInc.EasyMenu_Pro.MenuSeparator
    Protected WithEvents menuItem9 As OboutInc.EasyMenu_Pro.MenuItem
    Protected WithEvents menuSeparator9 As OboutInc.EasyMenu_Pro.MenuSeparator
    Protected WithEvents menuItem10 As OboutInc.EasyMenu_Pro.MenuItem
    Protected WithEvents menuSeparator1 As OboutInc.EasyMenu_Pro.MenuSeparator
    Protected WithEvents menuItem1 As OboutInc.EasyMenu_Pro.MenuItem
    Protected WithEvents menuSeparator10 As OboutInc.EasyMenu_Pro.MenuSeparator
    Protected WithEvents menuItem2 As OboutInc.EasyMenu_Pro.MenuItem
    Protected WithEvents menuSeparator12 As OboutInc.EasyMenu_Pro.MenuSeparator
    Protected WithEvents A2 As System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents menuItem11 As OboutInc.EasyMenu_Pro.MenuItem
    Protected WithEvents menuSeparator11 As OboutInc.EasyMenu_Pro.MenuSeparator
    Protected WithEvents A3 As System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents menuItem12 As OboutInc.EasyMenu_Pro.MenuItem
    Protected WithEvents menuSeparator13 As OboutInc.EasyMenu_Pro.MenuSeparator
    Protected WithEvents A4 As System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents menuItem13 As OboutInc.EasyMenu_Pro.MenuItem
    Protected WithEvents A5 As System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents menuItem14 As OboutInc.EasyMenu_Pro.MenuItem
    Protected WithEvents EasyMenu1 As OboutInc.EasyMenu_Pro.EasyMenu
    Protected WithEvents txt_DeviceFName As System.Web.UI.WebControls.TextBox
    Protected WithEvents txt_DeviceShortName As System.Web.UI.WebControls.TextBox
    Protected WithEvents txt_SerialNo As System.Web.UI.WebControls.TextBox
    Protected WithEvents drp_ConnectionType As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents txt_IpAddress As System.Web.UI.WebControls.TextBox
    Protected WithEvents drp_Location As OboutInc.Combobox.Combobox
    Protected WithEvents txt_TimeZone As System.Web.UI.WebControls.TextBox
    Protected WithEvents txt_TimeOut As System.Web.UI.WebControls.TextBox
    Protected WithEvents drp_DeviceDiretion As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents drp_FaceDeviceType As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents rbtn_DeviceType As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents txt_DeviceActivationCode As System.Web.UI.WebControls.TextBox
    Protected WithEvents Lbl_InvalidError As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' One hidden field serves insert, update and delete alike, so the client must write the row's
    ''' id into it before whichever grid action posts; InsertRecord and DeleteRecord both take the
    ''' id from here rather than from the posted record.
    ''' </summary>
    Protected WithEvents Hdn_DeviceId As System.Web.UI.WebControls.HiddenField
    Protected WithEvents Hdn_SerialNumber As System.Web.UI.WebControls.HiddenField
    Protected WithEvents Hdn_DeviceName As System.Web.UI.WebControls.HiddenField
    Protected WithEvents Flyout1 As OboutInc.Flyout2.Flyout
    ''' <summary>
    ''' chkSelected1 and chkAll1 belong to the change-details window and are read only by
    ''' btn_SaveChange_Click, while chkSelected and chkAll further down are read by btnOk_Click; in
    ''' each pair the first targets the checked rows and the second every row of the last bind.
    ''' </summary>
    Protected WithEvents chkSelected1 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkAll1 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents lbl_ChangeName As System.Web.UI.WebControls.Label
    Protected WithEvents txt_ChangeIpAddress As System.Web.UI.WebControls.TextBox
    Protected WithEvents hdn_DeviceComm As System.Web.UI.WebControls.HiddenField
    Protected WithEvents btn_SaveChange As System.Web.UI.WebControls.Button
    Protected WithEvents lbl_Error As System.Web.UI.WebControls.Label
    Protected WithEvents Wnd_ChangeDeviceDetails As OboutInc.Window.Window
    Protected WithEvents chkSelected As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkAll As System.Web.UI.WebControls.CheckBox
    Protected WithEvents btnOk As System.Web.UI.WebControls.Button
    Protected WithEvents Label3 As System.Web.UI.WebControls.Label
    Protected WithEvents WndClearLogs As OboutInc.Window.Window
    Protected WithEvents CheckBox1 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtDeviceCode As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtFingerId As System.Web.UI.WebControls.TextBox
    Protected WithEvents chkOverwrite As System.Web.UI.WebControls.CheckBox
    Protected WithEvents btnEnrollOk As System.Web.UI.WebControls.Button
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents WndEnrollUser As OboutInc.Window.Window
    ''' <summary>
    ''' btnOk_Click and btnEnrollOk_Click both read this field, and each acts only on its own
    ''' command names, so a value meant for one window does nothing when the other window's button
    ''' posts.
    ''' </summary>
    Protected WithEvents hidSelectedCommand As System.Web.UI.WebControls.HiddenField
    Protected WithEvents btnClearGridSelection As System.Web.UI.WebControls.Button
    Protected WithEvents HiddenSelectedCommandWindow As System.Web.UI.WebControls.HiddenField
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' This is the device table from the last grid bind, kept in ViewState so it is still there on
    ''' postbacks. The select-all loops read their rows from it by position. The Rows.Find lookups
    ''' find their rows by SerialNumber, which works only while the primary key set in
    ''' PopulateDataGrid is in place. The first read before any bind creates an empty table with no
    ''' columns and no key.
    ''' </summary>
    Private Property dtTempDevices() As DataTable
        Get
            ' The first read stores the new empty table in ViewState and returns that same
            ' instance, so a later read in the same request sees it too. Because TryCast is used,
            ' an entry of some other type would come back as Nothing rather than raising a cast
            ' exception.
            If ViewState("dtTempDevices") Is Nothing Then ViewState("dtTempDevices") = New DataTable

            Return TryCast(ViewState("dtTempDevices"), DataTable)
        End Get
        Set(ByVal Value As DataTable)
            ' Assigning replaces the cached table as a whole; held in ViewState, it travels with
            ' the page and is read back on the next postback, which is how the select-all loops
            ' see rows that were bound on an earlier request.
            ViewState("dtTempDevices") = Value
        End Set
    End Property

    ''' <summary>
    ''' The session token and the AuthToken cookie must both exist and match. Otherwise the user is
    ''' sent to the logout page, and Response.Redirect ends the response there.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Both values must be present before they are compared, and the comparison is an exact,
        ' case-sensitive match of the session token's text against the cookie's Value; a missing
        ' value on either side goes straight to the logout redirect.
        If Not (Session("AuthToken") Is Nothing) AndAlso Not (Request.Cookies("AuthToken") Is Nothing) Then
            If Not Session("AuthToken").ToString.Equals(Request.Cookies("AuthToken").Value) Then
                Response.Redirect("~/LogOut.aspx")
            End If
        Else
            Response.Redirect("~/LogOut.aspx")
        End If
        ' A missing LoginUser changes the parent window's location rather than this page's. This
        ' matters when the page is shown inside a frame.
        If Session("LoginUser") Is Nothing Then
            ' Response.Write does not end the request the way the redirects above do, so the page
            ' still completes its lifecycle; it only skips the Else branch, leaving the permission
            ' check, both location lists and the grid unloaded for this response.
            Response.Write("<script type='text/javascript'>window.parent.location.href='../LogOut.aspx'</script>")
        Else
            ' CheckPermission runs before any location or device data is read, so a user without
            ' the permission is redirected before GetLocationlist or GetDeviceDetails is ever
            ' called for this request.
            CheckPermission()
            ' The location combobox is cleared and refilled on every request, postbacks included.
            ' The filter list and the grid are filled only on the first load, because Items.Insert
            ' and Add would otherwise add "All" and the locations again on each postback.
            LoadLocation()
            If IsPostBack = False Then
                LoadFilterLocation()
                PopulateDataGrid()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The session's LoginUser is cast to the library's User type and its PermissionNameList
    ''' searched for DeviceManagement; Page_Load calls this only after seeing that the session value
    ''' is not Nothing. Apart from the redirect, the method's only effect is on the grid's column
    ''' headers.
    ''' </summary>
    Sub CheckPermission()
        Dim Permissions_Len As Integer
        Dim j As Integer
        ' A user without the DeviceManagement permission is sent to the permissions page, and
        ' nothing else on the page is loaded.
        If Not CType(Session("LoginUser"), eBioServerLibrary.Data.Admin.User).PermissionNameList.Contains("DeviceManagement") Then
            Response.Redirect("~/UserPermissions.aspx")
        Else
            If Not CType(Session("LoginUser"), eBioServerLibrary.Data.Admin.User).PermissionNameList.Contains("DeviceManagement") Then

                j = 0
                Permissions_Len = grid_Devices.Columns.Count
                While j < Permissions_Len
                    Dim clName As String
                    clName = grid_Devices.Columns(j).HeaderText
                    If clName = "Edit" Then
                        grid_Devices.Columns(j).HeaderText = ""
                        grid_Devices.Columns(j).Visible = False
                        Exit While
                    End If
                    j += 1
                End While
            End If
            If Not CType(Session("LoginUser"), eBioServerLibrary.Data.Admin.User).PermissionNameList.Contains("DeviceManagement") Then
                j = 0
                Permissions_Len = grid_Devices.Columns.Count
                While j < Permissions_Len
                    Dim clName As String
                    clName = grid_Devices.Columns(j).HeaderText
                    If clName = "Delete" Then
                        grid_Devices.Columns(j).HeaderText = ""
                        grid_Devices.Columns(j).Visible = False
                        Exit While
                    End If
                    j += 1
                End While
            End If

            ' The Edit and Delete columns stay visible here but lose their header text.
            j = 0
            Permissions_Len = grid_Devices.Columns.Count
            While j < Permissions_Len
                Dim clName As String
                clName = grid_Devices.Columns(j).HeaderText

                ' Or evaluates both comparisons, and the loop does not stop at a match, so one
                ' pass blanks the header of every column titled Edit or Delete; for example,
                ' columns Name, Edit, Delete end up titled Name, "", "".
                If clName = "Delete" Or clName = "Edit" Then
                    grid_Devices.Columns(j).HeaderText = ""
                End If
                j += 1
            End While
        End If
    End Sub

    ''' <summary>
    ''' Page_Load calls this and LoadFilterLocation separately, so a first load makes two
    ''' GetLocationlist calls; the combobox options follow the order of the returned ArrayList.
    ''' </summary>
    Sub LoadLocation()

        ' The combobox is cleared first so repeated loads do not add duplicates. If the location
        ' call reports an error, the combobox stays empty.
        drp_Location.Options.Clear()
        Dim objErrorObj As New eBioServerLibrary.Data.Common.ErrorObj
        Dim lstLocation As New ArrayList
        DeviceManagement.GetLocationlist(lstLocation, objErrorObj)
        If objErrorObj.Message = "" Then
            For Each strVal As String In lstLocation
                Dim opt As New OboutInc.Combobox.Option()
                opt.Text = strVal
                drp_Location.Options.Add(opt)
            Next
        End If
    End Sub
    Sub LoadFilterLocation()

        Dim objErrorObj As New eBioServerLibrary.Data.Common.ErrorObj
        Dim lstLocation As New ArrayList
        DeviceManagement.GetLocationlist(lstLocation, objErrorObj)
        If objErrorObj.Message = "" Then
            ' "All" at index 0 is the value PopulateDataGrid treats as "no filter". If the
            ' location call fails, the list gets neither "All" nor any location.
            drp_FilterLocation.Items.Insert(0, "All")
            For Each strVal As String In lstLocation
                ' Items.Add with a string makes that text both the item's text and its value, so
                ' the Text that PopulateDataGrid reads back is the location name itself, and the
                ' same holds for "All" at index 0.
                drp_FilterLocation.Items.Add(strVal)
            Next
        End If
    End Sub
    ''' <summary>
    ''' This rebuilds the grid from the database on each call. It rereads the location filter and
    ''' the page size text, then refreshes dtTempDevices to match the new rows.
    ''' </summary>
    Public Sub PopulateDataGrid()

        ' GetDeviceDetails fills this view in place; its third argument is passed empty and its
        ' fourth carries the location filter, which is either "" or a single DeviceLocation
        ' comparison.
        Dim dvDevices As New DataView
        Dim objErrorObj As New eBioServerLibrary.Data.Common.ErrorObj
        Dim strLocation As String = ""
        ' DropDownList.Text is the selected value, so when the list has no items, for example
        ' after a failed location call on first load, the text is "" and a filter of
        ' DeviceLocation='' is built rather than no filter at all.
        If drp_FilterLocation.Text <> "All" Then
            ' Single quotes in the location name are doubled so the name stays one quoted literal.
            ' For example, O'Hare becomes DeviceLocation='O''Hare'. When "All" is selected, the
            ' filter string stays empty.
            strLocation = " DeviceLocation='" & Replace(drp_FilterLocation.Text, "'", "''") & "'"
        End If
        DeviceManagement.GetDeviceDetails(dvDevices, objErrorObj, "", strLocation)

        ' With no table returned, neither the grid nor dtTempDevices is touched, and both keep
        ' their previous contents.
        If dvDevices.Table Is Nothing = False Then
            ' These renames give the columns the casing that the grid template and the Hashtable
            ' keys read later expect ("DeviceId", "SerialNumber", "DeviceSName"). Hashtable keys
            ' are case-sensitive, so a column left in upper case would not be found under these
            ' names.
            dvDevices.Table.Columns("LASTPING").ColumnName = "LastPing"
            ' These first renames run even when objErrorObj reports an error. The returned table
            ' must have columns matching LASTPING and DEVICEID, case-insensitively, because a name
            ' lookup that finds nothing gives Nothing and setting ColumnName on it would throw.
            dvDevices.Table.Columns("DEVICEID").ColumnName = "DeviceId"

            ' On a reported error the grid is not rebound. dtTempDevices keeps the previous bind's
            ' rows.
            If objErrorObj.Message = "" Then
                Try
                    ' The page size text is converted implicitly to a number. Text that is not
                    ' numeric throws, and the exception is swallowed, so the grid keeps its
                    ' previous page size.
                    grid_Devices.PageSize = txtPageSize.Text
                Catch ex As Exception

                End Try
                ' A DataColumnCollection name lookup falls back to a case-insensitive match when
                ' there is no exact match. Looking up "DEVICEID" or "LASTPING" after the first
                ' rename therefore still finds the same column, and renaming it again does nothing
                ' harmful.
                dvDevices.Table.Columns("DEVICEID").ColumnName = "DeviceId"
                dvDevices.Table.Columns("DEVICESNAME").ColumnName = "DeviceSName"
                dvDevices.Table.Columns("SERIALNUMBER").ColumnName = "SerialNumber"
                dvDevices.Table.Columns("LASTPING").ColumnName = "LastPing"
                dvDevices.Table.Columns("TIMEOUT").ColumnName = "TimeOut"
                ' FaceDeviceType is read later both from grid records by
                ' btn_UploadUsersToDevice_onserverclick and from cached rows by
                ' UploadUsersToDeviceNew, so this rename keeps both paths reading the same name.
                dvDevices.Table.Columns("SERIALNUMBER1").ColumnName = "SerialNumber1"
                dvDevices.Table.Columns("FACEDEVICETYPE").ColumnName = "FaceDeviceType"
                grid_Devices.DataSource = dvDevices
                grid_Devices.DataBind()

                ' ToTable copies only the rows the view exposes, so the cache holds the same
                ' location-filtered set the grid was just bound to. The select-all loops depend on
                ' the grid and this cache coming from the same call.
                dtTempDevices = dvDevices.ToTable

                Try
                    ' Setting the key fails when SerialNumber has duplicate or null values, or
                    ' when the column is absent. The failure is swallowed, and the table is then
                    ' left with no key. Every Rows.Find on dtTempDevices needs this key, so serial
                    ' numbers must be unique and non-null within one bind.
                    dtTempDevices.PrimaryKey = New DataColumn() {dtTempDevices.Columns("SerialNumber")}
                Catch ex As Exception

                End Try


            End If
        End If

    End Sub
    ''' <summary>
    ''' This handles the grid's insert and update. Values come mostly from the popup's controls,
    ''' with Location and ShiftType taken from the grid record. The outcome text is written to
    ''' e.Record("Error") for the client to show.
    ''' </summary>
    Public Sub InsertRecord(ByVal sender As Object, ByVal e As GridRecordEventArgs)
        Dim objErrorObj As New eBioServerLibrary.Data.Common.ErrorObj
        Dim objDevice As New eBioServerLibrary.Data.Master.Device
        Dim DeviceId As Integer
        Dim strAddEdit As String = ""

        ' The posted option value is stored as it is and also decides the IP handling below, where
        ' only a value equal to "Tcp/IP" keeps the typed address.
        objDevice.ConnectionType = drp_ConnectionType.Value
        ' Only these four labels map to direction codes. Any other label leaves DeviceDirection
        ' unassigned.
        If drp_DeviceDiretion.Value = "In Device" Then
            objDevice.DeviceDirection = "in"
        ElseIf drp_DeviceDiretion.Value = "Out Device" Then
            objDevice.DeviceDirection = "out"
        ElseIf drp_DeviceDiretion.Value = "Alternate In/Out Device" Then
            objDevice.DeviceDirection = "altinout"
        ElseIf drp_DeviceDiretion.Value = "System Direction(In/Out) Device" Then
            objDevice.DeviceDirection = "inout"
        End If
        ' Names, time zone and timeout are trimmed at both ends before saving, so an entry made
        ' only of spaces is saved as an empty string.
        objDevice.DeviceFName = Trim(Me.txt_DeviceFName.Text)
        objDevice.DeviceSName = Trim(Me.txt_DeviceShortName.Text)
        objDevice.TimeZone = Trim(Me.txt_TimeZone.Text)
        objDevice.TimeOut = Trim(Me.txt_TimeOut.Text)
        objDevice.FaceDeviceType = drp_FaceDeviceType.Value
        objDevice.DeviceLocation = e.Record("Location")

        objDevice.FaceDeviceType = drp_FaceDeviceType.Value
        objDevice.DeviceActivationCode = e.Record("DeviceActivationCode")

        ' Only "Tcp/IP" keeps an IP address. BaudRate and ComPort are sent empty for every
        ' connection type.
        If objDevice.ConnectionType = "Tcp/IP" Then
            objDevice.IpAddress = Trim(Me.txt_IpAddress.Text)
            objDevice.BaudRate = ""
            objDevice.ComPort = ""

        Else
            objDevice.IpAddress = ""
            objDevice.BaudRate = ""
            objDevice.ComPort = ""

        End If
        ' The trimmed serial is what the command routines later send and what the cache lookups by
        ' serial number match, so spaces typed around it are not stored with the device.
        objDevice.SerialNumber = Trim(Me.txt_SerialNo.Text)
        objDevice.DeviceType = e.Record("ShiftType")
        ' The hidden field must hold an integer, and the conversion throws on empty or other text.
        ' 0 means a new device; any other value updates that device id.
        objDevice.DeviceId = Hdn_DeviceId.Value
        ' CommKey is always "0" for devices saved from this page.
        objDevice.CommKey = "0"
        ' The text box value is set last, so it is the activation code that gets saved.
        objDevice.DeviceActivationCode = Trim(Me.txt_DeviceActivationCode.Text)
        ' The branch follows the id the hidden field held: for example "12" calls UpdateDeviceById
        ' for device 12 and reports "Device Updated Successfully", while "0" calls AddDevice with
        ' the id and the device object and reports "Device Added Successfully".
        DeviceId = objDevice.DeviceId
        If DeviceId <> 0 Then
            DeviceManagement.UpdateDeviceById(objDevice, objErrorObj)
            strAddEdit = "Updated"
        Else
            DeviceManagement.AddDevice(DeviceId, objDevice, objErrorObj)
            strAddEdit = "Added"
        End If
        If objErrorObj.Message = "" Then
            e.Record("Error") = "Device " & strAddEdit & " Successfully"
        Else
            e.Record("Error") = objErrorObj.Message
        End If
    End Sub
    ''' <summary>
    ''' This dispatches a grid-posted Action to the matching queueing routine and writes its outcome
    ''' to e.Record("Error"). The Action text must match one of these strings exactly, including the
    ''' spaces in "Ip Address" and "Card Key". Any other value returns False, with nothing queued
    ''' and the record untouched.
    ''' </summary>
    Function AddDeviceCommand(ByVal sender As Object, ByVal e As GridRecordEventArgs) As Boolean
        Dim objErrorObj As New eBioServerLibrary.Data.Common.ErrorObj
        ' The Action value is reread for each test and compared with each string in turn; the
        ' first match runs its routine, writes the outcome to the record's Error field and returns
        ' True at once, so at most one routine runs per call.
        If e.Record("Action") = "ClearAdminPrivilege" Then
            ' ClearAdminPrivilege queues for the first selected record only, while every other
            ' routine in this chain loops over all selected records, so this is the one grid
            ' action whose reach does not grow with the selection.
            ClearAdminPrivilege(objErrorObj)
            If objErrorObj.Message = "" Then
                ' The success text here ends in a space and differs from ShowMessage's fixed text,
                ' so the client sees a different success string depending on whether a grid action
                ' or a menu click queued the command.
                e.Record("Error") = "Command Added Successfully "
            Else
                e.Record("Error") = objErrorObj.Message
            End If
            Return True
        ElseIf e.Record("Action") = "ClearLogs" Then
            ClearLogs(objErrorObj)
            If objErrorObj.Message = "" Then
                e.Record("Error") = "Command Added Successfully "
            Else
                e.Record("Error") = objErrorObj.Message
            End If
            Return True
        ElseIf e.Record("Action") = "ResetTransactionStamp" Then
            ResetTranSactionStamp(objErrorObj)
            If objErrorObj.Message = "" Then
                e.Record("Error") = "Command Added Successfully "
            Else
                e.Record("Error") = objErrorObj.Message
            End If
            Return True
        ElseIf e.Record("Action") = "ResetOpStamp" Then
            ResetOpStamp(objErrorObj)
            If objErrorObj.Message = "" Then
                e.Record("Error") = "Command Added Successfully "
            Else
                e.Record("Error") = objErrorObj.Message
            End If
            Return True
        ElseIf e.Record("Action") = "Ip Address" Then
            ' Among the Change routines reached from here, only this one also writes to the device
            ' record: ChangeIpAddress updates the stored address after each successful queueing,
            ' so the Error text reflects the last stored update rather than the queueing alone.
            ChangeIpAddress(objErrorObj)
            If objErrorObj.Message = "" Then
                e.Record("Error") = "Command Added Successfully "
            Else
                e.Record("Error") = objErrorObj.Message
            End If
            Return True
        ElseIf e.Record("Action") = "WebServerPort" Then
            ' This action queues the port as WebServerPort, while the change window's
            ' WebServerPort branch goes through ChangeWebServerPortNew and queues IclockSvrPort;
            ' likewise the two WebServerIP paths differ, so the option name a device receives
            ' depends on which path posted.
            ChangeWebServerPort(objErrorObj)
            If objErrorObj.Message = "" Then
                e.Record("Error") = "Command Added Successfully "
            Else
                e.Record("Error") = objErrorObj.Message
            End If
            Return True
        ElseIf e.Record("Action") = "WebServerIP" Then
            ChangeWebServerIP(objErrorObj)
            If objErrorObj.Message = "" Then
                e.Record("Error") = "Command Added Successfully "
            Else
                e.Record("Error") = objErrorObj.Message
            End If
            Return True
        ElseIf e.Record("Action") = "Card Key" Then
            ChangeCardKey(objErrorObj)
            If objErrorObj.Message = "" Then
                e.Record("Error") = "Command Added Successfully "
            Else
                e.Record("Error") = objErrorObj.Message
            End If
            Return True
        ElseIf e.Record("Action") = "SubNetMask" Then
            ChangeSubNetMask(objErrorObj)
            If objErrorObj.Message = "" Then
                e.Record("Error") = "Command Added Successfully "
            Else
                e.Record("Error") = objErrorObj.Message
            End If
            Return True

        ElseIf e.Record("Action") = "GateWay" Then
            ChangeGateWay(objErrorObj)

            If objErrorObj.Message = "" Then
                e.Record("Error") = "Command Added Successfully "
            Else
                e.Record("Error") = objErrorObj.Message
            End If
            Return True

        ElseIf e.Record("Action") = "RestartDevice" Then
            ' RestartDevice walks every selected record, so one grid action can reboot several
            ' devices; an empty selection queues nothing, and the record still reads "Command
            ' Added Successfully " because the message stays empty.
            RestartDevice(objErrorObj)

            If objErrorObj.Message = "" Then
                e.Record("Error") = "Command Added Successfully "
            Else
                e.Record("Error") = objErrorObj.Message
            End If
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Each menu handler queues its command for the selected records and shows an alert with the
    ''' outcome. Only a Nothing selection is skipped.
    ''' </summary>
    Public Sub btn_ClearAdminPrivilege_onserverclick(ByVal sender As Object, ByVal e As EventArgs)
        ' An empty but non-Nothing selection passes this test; ClearAdminPrivilege then sets
        ' "Please select atleast one device." itself, and ShowMessage shows that text instead of
        ' the success text.
        If grid_Devices.SelectedRecords Is Nothing = False Then
            Dim objErrorObj As New eBioServerLibrary.Data.Common.ErrorObj

            ClearAdminPrivilege(objErrorObj)
            ShowMessage(objErrorObj)
        End If
    End Sub
    Public Sub btn_ClearLogsFromDevice_onserverclick(ByVal sender As Object, ByVal e As EventArgs)
        ' An empty selection reaches ClearLogs, whose loop queues nothing and leaves the message
        ' empty, so ShowMessage shows its fixed success text; among the menu routines only
        ' ClearAdminPrivilege reports an empty selection.
        If grid_Devices.SelectedRecords Is Nothing = False Then
            Dim objErrorObj As New eBioServerLibrary.Data.Common.ErrorObj
            ClearLogs(objErrorObj)
            ShowMessage(objErrorObj)
        End If
    End Sub
    Public Sub btn_ResetTransactionStamp_onserverclick(ByVal sender As Object, ByVal e As EventArgs)
        ' ResetTranSactionStamp may replace the ErrorObj after each successful queueing, so the
        ' alert shows whatever the object holds after the last selected device, which is that
        ' device's stamp update result when its command was queued.
        If grid_Devices.SelectedRecords Is Nothing = False Then
            Dim objErrorObj As New eBioServerLibrary.Data.Common.ErrorObj
            ResetTranSactionStamp(objErrorObj)
            ShowMessage(objErrorObj)
        End If
    End Sub
    ''' <summary>
    ''' The lists hold the selected devices' ids, serials, short names, master ids and face types. Each ends with a
    ''' trailing comma, for example "3,7,". Only the short names are URL-encoded.
    ''' </summary>
    Sub btn_UploadUsersToDevice_onserverclick(ByVal sender As Object, ByVal e As EventArgs)

        Dim strDeviceIds As String = ""
        Dim strSerialNumbers As String = ""
        Dim strDevices As String = ""
        Dim strMasterIds As String = ""
        Dim strDeviceFaceTypes As String = ""
        If grid_Devices.SelectedRecords Is Nothing = False Then
            Dim htRecord As Hashtable
            ' An empty selection still redirects, with empty lists.
            For Each htRecord In grid_Devices.SelectedRecords
                strDeviceIds = strDeviceIds + htRecord("DeviceId") + ","
                strSerialNumbers = strSerialNumbers + htRecord("SerialNumber") + ","
                strDevices = strDevices + HttpUtility.UrlEncode(htRecord("DeviceSName")) + ","
                strMasterIds = strMasterIds + htRecord("MasterId") + ","
                strDeviceFaceTypes = strDeviceFaceTypes + htRecord("FaceDeviceType") + ","
            Next
            ' The five lists are parallel: each record adds one entry to every list in the same
            ' pass, so position n in each list refers to the same device, for example the second
            ' id, serial, name, master id and face type all belong to the second record.
            Dim strUploadScreen As String = "UploadUsersToDevice.aspx?DeviceId=" & strDeviceIds & "&SerialNumber=" & strSerialNumbers & "&DeviceName=" & strDevices & "&MasterId=" & strMasterIds & "&DeviceFaceType=" & strDeviceFaceTypes
            Response.Redirect(strUploadScreen)

        End If
    End Sub
    Public Sub btn_RestartDevice_onserverclick(ByVal sender As Object, ByVal e As EventArgs)
        If grid_Devices.SelectedRecords Is Nothing = False Then

            Dim objErrorObj As New eBioServerLibrary.Data.Common.ErrorObj
            RestartDevice(objErrorObj)
            ShowMessage(objErrorObj)
        End If
    End Sub
    Public Sub btn_UnlockDoor_onserverclick(ByVal sender As Object, ByVal e As EventArgs)
        If grid_Devices.SelectedRecords Is Nothing = False Then
            Dim objErrorObj As New eBioServerLibrary.Data.Common.ErrorObj
            ' UnlockDeviceDoor hands this one ErrorObj to each AddDeviceCommand call in turn, so
            ' the alert carries what the object holds after the last selected device.
            UnlockDeviceDoor(objErrorObj)
            ShowMessage(objErrorObj)
        End If
    End Sub
    Public Sub btn_ResetOpStamp_onserverclick(ByVal sender As Object, ByVal e As EventArgs)
        If grid_Devices.SelectedRecords Is Nothing = False Then
            Dim objErrorObj As New eBioServerLibrary.Data.Common.ErrorObj
            ' ResetOpStamp takes the ErrorObj ByRef and replaces it after each successful
            ' queueing, so the object ShowMessage receives here can be a different instance from
            ' the one created on the line above.
            ResetOpStamp(objErrorObj)
            ShowMessage(objErrorObj)
        End If
    End Sub
    ''' <summary>
    ''' An empty message means success, and the fixed success text is shown instead. The text goes
    ''' inside a single-quoted JavaScript alert, encoded as a JavaScript string.
    ''' </summary>
    Sub ShowMessage(ByVal objErrorObj As eBioServerLibrary.Data.Common.ErrorObj)
        Dim strMessage As String

        If objErrorObj.Message = "" Then
            strMessage = "Command Added Succesfully."
        Else
            strMessage = objErrorObj.Message
        End If
        ' The variable holds a script block, not SQL. JavaScriptStringEncode escapes quotes,
        ' backslashes and line breaks, so a message such as Can't connect cannot close the
        ' single-quoted alert literal early or split the script across lines.
        Dim strSql As String = "<script language=JavaScript> alert('" & HttpUtility.JavaScriptStringEncode(strMessage) & "'); </script>"
        ' Startup scripts are keyed, and a second registration under "regJSval" in the same
        ' request is ignored. Only the first message of a postback appears.
        Page.RegisterStartupScript("regJSval", strSql)
    End Sub

    ''' <summary>
    ''' The id comes from the hidden field, not from the deleted record. The client must set
    ''' Hdn_DeviceId to the row's id before the delete posts.
    ''' </summary>
    Public Sub DeleteRecord(ByVal sender As Object, ByVal e As GridRecordEventArgs)

        ' The hidden field's text is converted to Integer on assignment, so empty or non-numeric
        ' text throws before DeleteDeviceById is reached and no message is written to the record.
        Dim DeviceId As Integer = Hdn_DeviceId.Value
        Dim objErrorObj As New eBioServerLibrary.Data.Common.ErrorObj

        DeviceManagement.DeleteDeviceById(DeviceId, objErrorObj)
        If objErrorObj.Message <> "" Then
            e.Record("Error") = objErrorObj.Message
        Else
            e.Record("Error") = "Device deleted successfully."
        End If
    End Sub

    ''' <summary>
    ''' This rebinds from the database, so the current location filter and page size text apply
    ''' again.
    ''' </summary>
    Public Sub RebindGrid(ByVal sender As Object, ByVal e As EventArgs)
        PopulateDataGrid()
    End Sub
    ''' <summary>
    ''' Only the first selected record gets this command. With none selected, nothing is queued and
    ''' the message asks for a device. The command text is empty; only Title and Type identify it.
    ''' </summary>
    Public Sub ClearAdminPrivilege(ByRef objErrorObj As eBioServerLibrary.Data.Common.ErrorObj)
        Dim strTitle As String
        Dim objDeviceCommand As New eBioServerLibrary.Data.Master.DeviceCommand
        ' The command date is the server's local time at minute precision. strCommandTime is the
        ' same fixed string for every command queued from this page.
        Dim strCommandDate As String = (Now.ToString("yyyy-MM-dd HH:mm"))
        Dim strCommandTime As String = "1900-01-01"
        If Me.grid_Devices.SelectedRecords.Count = 0 Then
            objErrorObj.Message = "Please select atleast one device."
            Exit Sub
        End If
        ' Index 0 is the first selected record; for example, with S1 and S2 checked, only S1
        ' receives Clear Admin Privilege and S2 gets nothing from this call.
        Dim strSerialNumber As String = CType(Me.grid_Devices.SelectedRecords(0), Hashtable)("SerialNumber")
        strTitle = "Clear Admin Privilege"
        objDeviceCommand.Title = strTitle
        objDeviceCommand.DeviceCommand = ""
        objDeviceCommand.Type = "Clear Admin Privilege"
        ' The caller's ErrorObj goes straight through, so whatever AddDeviceCommand sets is what
        ' the grid record's Error field or the menu alert shows.
        DeviceManagement.AddDeviceCommand(strSerialNumber, objDeviceCommand, strCommandDate, strCommandTime, objErrorObj)
    End Sub
    Public Sub ClearLogs(ByRef objErrorObj As eBioServerLibrary.Data.Common.ErrorObj)
        Dim strTitle As String
        ' One command is queued per selected record. The same ErrorObj is passed to each call, so
        ' after the loop it holds whatever the calls left in it.
        For Each htRecord As Hashtable In grid_Devices.SelectedRecords
            Dim objDeviceCommand As New eBioServerLibrary.Data.Master.DeviceCommand
            ' The date is read on each pass, so devices processed on either side of a minute
            ' boundary get different minutes, for example 10:59 for one device and 11:00 for the
            ' next, while the fixed time string is the same for all.
            Dim strCommandDate As String = (Now.ToString("yyyy-MM-dd HH:mm"))
            Dim strCommandTime As String = "1900-01-01"
            Dim strSerialNumber As String = htRecord("SerialNumber")
            strTitle = "Clear Logs"
            objDeviceCommand.Title = strTitle
            ' The command ends in vbLf, a single line feed; every non-empty command text built on
            ' this page ends the same way, and the enrol command also uses vbTab between its
            ' fields.
            objDeviceCommand.DeviceCommand = "C:UniqueId:CLEAR LOG" + vbLf
            objDeviceCommand.Type = "Clear Logs"
            DeviceManagement.AddDeviceCommand(strSerialNumber, objDeviceCommand, strCommandDate, strCommandTime, objErrorObj)
        Next

    End Sub
    Public Sub RestartDevice(ByRef objErrorObj As eBioServerLibrary.Data.Common.ErrorObj)
        Dim strTitle As String
        For Each htRecord As Hashtable In grid_Devices.SelectedRecords
            Dim objDeviceCommand As New eBioServerLibrary.Data.Master.DeviceCommand
            Dim strCommandDate As String = (Now.ToString("yyyy-MM-dd HH:mm"))
            Dim strCommandTime As String = "1900-01-01"
            Dim strSerialNumber As String = htRecord("SerialNumber")
            ' Title and Type are both upper-case "REBOOT", unlike the mixed-case labels of the
            ' other commands, so anything that filters queued rows by Type must match this exact
            ' text; RestartDeviceNew uses the same values.
            strTitle = "REBOOT"
            objDeviceCommand.Title = strTitle
            objDeviceCommand.DeviceCommand = "C:UniqueId:REBOOT" + vbLf
            objDeviceCommand.Type = "REBOOT"
            DeviceManagement.AddDeviceCommand(strSerialNumber, objDeviceCommand, strCommandDate, strCommandTime, objErrorObj)
        Next

    End Sub
    Public Sub UnlockDeviceDoor(ByRef objErrorObj As eBioServerLibrary.Data.Common.ErrorObj)
        Dim strTitle As String
        For Each htRecord As Hashtable In grid_Devices.SelectedRecords
            Dim objDeviceCommand As New eBioServerLibrary.Data.Master.DeviceCommand
            Dim strCommandDate As String = (Now.ToString("yyyy-MM-dd HH:mm"))
            Dim strCommandTime As String = "1900-01-01"
            Dim strSerialNumber As String = htRecord("SerialNumber")
            strTitle = "Unlock Door"
            objDeviceCommand.Title = strTitle
            ' UnlockDeviceDoorNew builds this same text, Title and Type, so the menu item and the
            ' clear-logs window queue identical rows and differ only in how the devices are
            ' chosen.
            objDeviceCommand.DeviceCommand = "C:UniqueId:AC_UNLOCK" + vbLf
            objDeviceCommand.Type = "Unlock Door"
            DeviceManagement.AddDeviceCommand(strSerialNumber, objDeviceCommand, strCommandDate, strCommandTime, objErrorObj)
        Next

    End Sub
    ''' <summary>
    ''' The stamp update runs per device, only after that device's command was queued.
    ''' </summary>
    Public Sub ResetOpStamp(ByRef objErrorObj As eBioServerLibrary.Data.Common.ErrorObj)
        Dim strTitle As String
        For Each htRecord As Hashtable In grid_Devices.SelectedRecords
            Dim objDeviceCommand As New eBioServerLibrary.Data.Master.DeviceCommand
            Dim strCommandDate As String = (Now.ToString("yyyy-MM-dd HH:mm"))
            Dim strCommandTime As String = "1900-01-01"

            Dim strSerialNumber As String = htRecord("SerialNumber")
            strTitle = "Reset OpStamp"
            objDeviceCommand.Title = strTitle
            ' Both stamp resets and the AttPhoto reset queue the same CHECK text; they differ only
            ' in Title, Type and which stored stamp is set to "0" afterwards.
            objDeviceCommand.DeviceCommand = "C:UniqueId:CHECK" + vbLf
            objDeviceCommand.Type = "Reset OpStamp"
            DeviceManagement.AddDeviceCommand(strSerialNumber, objDeviceCommand, strCommandDate, strCommandTime, objErrorObj)
            If objErrorObj.Message = "" Then
                Dim strCount As String = "0"
                ' The new ErrorObj replaces the caller's through ByRef. The caller then sees the
                ' result of the last device's stamp update.
                objErrorObj = New eBioServerLibrary.Data.Common.ErrorObj
                DeviceManagement.UpdateDeviceOpStampBySerialNumber(strSerialNumber, strCount, objErrorObj)
            End If

        Next

    End Sub
    Public Sub ResetTranSactionStamp(ByRef objErrorObj As eBioServerLibrary.Data.Common.ErrorObj)
        Dim strTitle As String

        For Each htRecord As Hashtable In grid_Devices.SelectedRecords
            Dim objDeviceCommand As New eBioServerLibrary.Data.Master.DeviceCommand
            Dim strCommandDate As String = (Now.ToString("yyyy-MM-dd HH:mm"))
            Dim strCommandTime As String = "1900-01-01"
            Dim strSerialNumber As String = htRecord("SerialNumber")
            strTitle = "Reset Transaction Stamp"
            objDeviceCommand.Title = strTitle
            objDeviceCommand.DeviceCommand = "C:UniqueId:CHECK" + vbLf
            objDeviceCommand.Type = "Reset Transaction Stamp"
            DeviceManagement.AddDeviceCommand(strSerialNumber, objDeviceCommand, strCommandDate, strCommandTime, objErrorObj)
            ' The ErrorObj left after one device, whether the fresh one from the stamp update or
            ' one carrying a queueing error, is the object passed to the next device's
            ' AddDeviceCommand call.
            If objErrorObj.Message = "" Then
                Dim strCount As String = "0"
                objErrorObj = New eBioServerLibrary.Data.Common.ErrorObj
                DeviceManagement.UpdateDeviceTransactionStampBySerialNumber(strSerialNumber, strCount, objErrorObj)
            End If
        Next

    End Sub
    ''' <summary>
    ''' All the Change* routines read the new value from txt_ChangeIpAddress, whichever setting they
    ''' change.
    ''' </summary>
    Public Sub ChangeCardKey(ByRef objErrorObj As eBioServerLibrary.Data.Common.ErrorObj)
        Dim strTitle As String
        Dim strDeviceCommand As String

        For Each htRecord As Hashtable In grid_Devices.SelectedRecords
            ' An empty value stops the routine before anything is queued, with a message for the
            ' caller. An empty selection never enters the loop, so it queues nothing and leaves
            ' the message empty.
            If Trim(txt_ChangeIpAddress.Text) = "" Then
                objErrorObj.Message = "Please Enter The Card Key. "
                Exit Sub
            End If
            ' This routine trims the value before use, whereas ChangeIpAddress, ChangeWebServerIP,
            ' ChangeWebServerPort, ChangeGateWay and ChangeSubNetMask send the text untrimmed,
            ' with only control characters removed by CommandValue.
            strDeviceCommand = Trim(txt_ChangeIpAddress.Text)
            Dim objDeviceCommand As New eBioServerLibrary.Data.Master.DeviceCommand
            Dim strCommandDate As String = (Now.ToString("yyyy-MM-dd HH:mm"))
            Dim strCommandTime As String = "1900-01-01"
            Dim strSerialNumber As String = htRecord("SerialNumber")
            strTitle = "Change CardKey"
            objDeviceCommand.Title = strTitle
            ' The trimmed value is cleaned by CommandValue and sent as the CardKey option.
            objDeviceCommand.DeviceCommand = "C:UniqueId:SET OPTION CardKey=" + CommandValue(strDeviceCommand) + vbLf
            objDeviceCommand.Type = "Change CardKey"
            DeviceManagement.AddDeviceCommand(strSerialNumber, objDeviceCommand, strCommandDate, strCommandTime, objErrorObj)
        Next
    End Sub
    Public Sub ChangeIpAddress(ByRef objErrorObj As eBioServerLibrary.Data.Common.ErrorObj)
        Dim strTitle As String
        Dim strDeviceCommand As String

        For Each htRecord As Hashtable In grid_Devices.SelectedRecords
            If Trim(txt_ChangeIpAddress.Text) = "" Then
                objErrorObj.Message = "Please Enter New IpAddress. "
                Exit Sub
            End If

            strDeviceCommand = txt_ChangeIpAddress.Text
            Dim objDeviceCommand As New eBioServerLibrary.Data.Master.DeviceCommand
            Dim strCommandDate As String = (Now.ToString("yyyy-MM-dd HH:mm"))
            Dim strCommandTime As String = "1900-01-01"
            Dim strSerialNumber As String = htRecord("SerialNumber")
            ' DeviceId comes from the grid record and is converted to Integer on assignment, so a
            ' value that is not numeric throws before this device's command is queued.
            Dim intDeviceId As Integer = htRecord("DeviceId")
            strTitle = "Change IpAddress"
            objDeviceCommand.Title = strTitle
            objDeviceCommand.DeviceCommand = "C:UniqueId:SET OPTION IPAddress=" + CommandValue(strDeviceCommand) + vbLf
            objDeviceCommand.Type = "Change IpAddress"
            DeviceManagement.AddDeviceCommand(strSerialNumber, objDeviceCommand, strCommandDate, strCommandTime, objErrorObj)
            ' The stored IP is updated by DeviceId only when the command was queued. The fresh
            ' ErrorObj carries the update's own result back to the caller.
            If objErrorObj.Message = "" Then
                objErrorObj = New eBioServerLibrary.Data.Common.ErrorObj
                DeviceManagement.UpdateDeviceIpAddressById(strDeviceCommand, intDeviceId, objErrorObj)
            End If
        Next
    End Sub

    Public Sub ChangeWebServerIP(ByRef objErrorObj As eBioServerLibrary.Data.Common.ErrorObj)
        Dim strTitle As String
        Dim strDeviceCommand As String

        For Each htRecord As Hashtable In grid_Devices.SelectedRecords
            ' The box is rechecked on every pass, but its text does not change between passes, so
            ' only the first pass can exit; with the box blank, nothing is queued for any device.
            If Trim(txt_ChangeIpAddress.Text) = "" Then
                objErrorObj.Message = "Please Enter New WebServerIP. "
                Exit Sub
            End If

            strDeviceCommand = txt_ChangeIpAddress.Text
            Dim objDeviceCommand As New eBioServerLibrary.Data.Master.DeviceCommand
            Dim strCommandDate As String = (Now.ToString("yyyy-MM-dd HH:mm"))
            Dim strCommandTime As String = "1900-01-01"
            Dim strSerialNumber As String = htRecord("SerialNumber")
            Dim intDeviceId As Integer = htRecord("DeviceId")
            strTitle = "Change WebServerIP"
            objDeviceCommand.Title = strTitle
            ' In this path, the web server value is sent under the option name WebServerIP.
            objDeviceCommand.DeviceCommand = "C:UniqueId:SET OPTION WebServerIP=" + CommandValue(strDeviceCommand) + vbLf
            objDeviceCommand.Type = "Change WebServerIP"
            DeviceManagement.AddDeviceCommand(strSerialNumber, objDeviceCommand, strCommandDate, strCommandTime, objErrorObj)

        Next
    End Sub

    Public Sub ChangeWebServerPort(ByRef objErrorObj As eBioServerLibrary.Data.Common.ErrorObj)
        Dim strTitle As String
        Dim strDeviceCommand As String

        For Each htRecord As Hashtable In grid_Devices.SelectedRecords
            ' Any non-empty text is accepted as the port; nothing here checks that it is numeric,
            ' so the device is sent the typed text minus control characters.
            If Trim(txt_ChangeIpAddress.Text) = "" Then
                objErrorObj.Message = "Please Enter New WebServerPort. "
                Exit Sub
            End If

            strDeviceCommand = txt_ChangeIpAddress.Text
            Dim objDeviceCommand As New eBioServerLibrary.Data.Master.DeviceCommand
            Dim strCommandDate As String = (Now.ToString("yyyy-MM-dd HH:mm"))
            Dim strCommandTime As String = "1900-01-01"
            Dim strSerialNumber As String = htRecord("SerialNumber")
            Dim intDeviceId As Integer = htRecord("DeviceId")
            strTitle = "Change WebServerPort"
            objDeviceCommand.Title = strTitle
            ' In this path, the port is sent under the option name WebServerPort.
            objDeviceCommand.DeviceCommand = "C:UniqueId:SET OPTION WebServerPort=" + CommandValue(strDeviceCommand) + vbLf
            objDeviceCommand.Type = "Change WebServerPort"
            DeviceManagement.AddDeviceCommand(strSerialNumber, objDeviceCommand, strCommandDate, strCommandTime, objErrorObj)

        Next
    End Sub

    Public Sub ChangeGateWay(ByRef objErrorObj As eBioServerLibrary.Data.Common.ErrorObj)
        Dim strTitle As String
        Dim strDeviceCommand As String

        For Each htRecord As Hashtable In grid_Devices.SelectedRecords
            If Trim(txt_ChangeIpAddress.Text) = "" Then
                objErrorObj.Message = "Please Enter GateWay. "
                Exit Sub
            End If

            strDeviceCommand = txt_ChangeIpAddress.Text
            Dim objDeviceCommand As New eBioServerLibrary.Data.Master.DeviceCommand
            Dim strCommandDate As String = (Now.ToString("yyyy-MM-dd HH:mm"))
            Dim strCommandTime As String = "1900-01-01"
            Dim strSerialNumber As String = htRecord("SerialNumber")
            strTitle = "Change GateWay"
            objDeviceCommand.Title = strTitle
            ' The gateway goes out as GATEIPAddress, the same option name ChangeGateWayNew uses,
            ' and no stored device field is written for it.
            objDeviceCommand.DeviceCommand = "C:UniqueId:SET OPTION GATEIPAddress=" + CommandValue(strDeviceCommand) + vbLf
            objDeviceCommand.Type = "Change GateWay"
            DeviceManagement.AddDeviceCommand(strSerialNumber, objDeviceCommand, strCommandDate, strCommandTime, objErrorObj)

        Next

    End Sub


    Public Sub ChangeSubNetMask(ByRef objErrorObj As eBioServerLibrary.Data.Common.ErrorObj)
        Dim strTitle As String
        Dim strDeviceCommand As String

        For Each htRecord As Hashtable In grid_Devices.SelectedRecords
            If Trim(txt_ChangeIpAddress.Text) = "" Then
                objErrorObj.Message = "Please Enter SubNetMask. "
                Exit Sub
            End If

            strDeviceCommand = txt_ChangeIpAddress.Text
            Dim objDeviceCommand As New eBioServerLibrary.Data.Master.DeviceCommand
            Dim strCommandDate As String = (Now.ToString("yyyy-MM-dd HH:mm"))
            Dim strCommandTime As String = "1900-01-01"
            Dim strSerialNumber As String = htRecord("SerialNumber")
            strTitle = "Change SubNetMask"
            objDeviceCommand.Title = strTitle
            ' Although the routine's Title and Type say SubNetMask, the option name queued is
            ' NetMask, the same one ChangeSubNetMaskNew sends.
            objDeviceCommand.DeviceCommand = "C:UniqueId:SET OPTION NetMask=" + CommandValue(strDeviceCommand) + vbLf
            objDeviceCommand.Type = "Change SubNetMask"
            DeviceManagement.AddDeviceCommand(strSerialNumber, objDeviceCommand, strCommandDate, strCommandTime, objErrorObj)

        Next

    End Sub


    ''' <summary>
    ''' hdn_DeviceComm selects which setting the change window applies, and its text must match one
    ''' of these branches. chkSelected1 targets the checked grid rows ("0"), and chkAll1 targets
    ''' every row ("1"). With neither box checked, the preset "Checkbox not selected" message is
    ''' shown. An empty value is refused before anything is queued or stored.
    ''' </summary>
    Protected Sub btn_SaveChange_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btn_SaveChange.Click
        Dim strError As String = ""
        ' Trim makes an all-space entry count as empty. The message names the setting from
        ' hdn_DeviceComm, for example "GateWay" gives "Please Enter GateWay.", and the handler
        ' leaves before lbl_ChangeName or either checkbox is touched.
        If Trim(txt_ChangeIpAddress.Text) = "" Then
            Dim objErrorObj As New eBioServerLibrary.Data.Common.ErrorObj
            objErrorObj.Message = "Please Enter " & hdn_DeviceComm.Value & "."
            ShowMessage(objErrorObj)
            Exit Sub
        End If
        ' Each branch sets lbl_ChangeName to its own setting name, so the window label on the
        ' returned page matches the setting just handled; a value matching no branch changes
        ' neither the label nor the checkboxes.
        If hdn_DeviceComm.Value = "Ip Address" Then
            lbl_ChangeName.Text = "Ip Address"
            Dim objErrorObj As New eBioServerLibrary.Data.Common.ErrorObj
            Dim CheckedCount As String

            ' chkSelected1 is tested first, so when both boxes are checked only the checked-rows
            ' mode runs; the preset message survives only when neither box is checked.
            objErrorObj.Message = "Checkbox not selected"
            CheckedCount = "0"
            If chkSelected1.Checked = True Then
                objErrorObj.Message = ""
                ChangeIpAddressNew(objErrorObj, strError, "0", CheckedCount)
                ' After the call, the message is replaced by strError, the list of failed serials.
                ' A run with no failures therefore shows success.
                objErrorObj.Message = strError
                ' CheckedCount stays "0" when no selected record was walked, which is reported as
                ' an empty selection. Select-all mode does not check this, so an empty grid
                ' reports success.
                If CheckedCount = "0" Then
                    strError = "Please select atleast one device."
                    objErrorObj.Message = strError
                End If
            ElseIf chkAll1.Checked = True Then
                objErrorObj.Message = ""
                ChangeIpAddressNew(objErrorObj, strError, "1", CheckedCount)
                objErrorObj.Message = strError
            End If
            ' Both boxes are unchecked after every run so the next open of the window starts
            ' clear.
            chkSelected1.Checked = False
            chkAll1.Checked = False
            ShowMessage(objErrorObj)
        ElseIf hdn_DeviceComm.Value = "SubnetMask" Then
            lbl_ChangeName.Text = "SubnetMask"
            Dim objErrorObj As New eBioServerLibrary.Data.Common.ErrorObj
            Dim CheckedCount As String

            objErrorObj.Message = "Checkbox not selected"
            CheckedCount = "0"
            If chkSelected1.Checked = True Then
                objErrorObj.Message = ""
                ChangeSubNetMaskNew(objErrorObj, strError, "0", CheckedCount)
                objErrorObj.Message = strError
                If CheckedCount = "0" Then
                    strError = "Please select atleast one device."
                    objErrorObj.Message = strError
                End If
            ElseIf chkAll1.Checked = True Then
                objErrorObj.Message = ""
                ChangeSubNetMaskNew(objErrorObj, strError, "1", CheckedCount)
                objErrorObj.Message = strError
            End If
            chkSelected1.Checked = False
            chkAll1.Checked = False
            ShowMessage(objErrorObj)
        ElseIf hdn_DeviceComm.Value = "Card Key" Then
            lbl_ChangeName.Text = "Card Key"
            Dim objErrorObj As New eBioServerLibrary.Data.Common.ErrorObj
            Dim CheckedCount As String

            objErrorObj.Message = "Checkbox not selected"
            CheckedCount = "0"
            If chkSelected1.Checked = True Then
                objErrorObj.Message = ""
                ChangeCardKeyNew(objErrorObj, strError, "0", CheckedCount)
                objErrorObj.Message = strError
                If CheckedCount = "0" Then
                    strError = "Please select atleast one device."
                    objErrorObj.Message = strError
                End If
            ElseIf chkAll1.Checked = True Then
                objErrorObj.Message = ""
                ChangeCardKeyNew(objErrorObj, strError, "1", CheckedCount)
                objErrorObj.Message = strError
            End If
            chkSelected1.Checked = False
            chkAll1.Checked = False
            ShowMessage(objErrorObj)
        ElseIf hdn_DeviceComm.Value = "GateWay" Then
            lbl_ChangeName.Text = "GateWay"
            Dim objErrorObj As New eBioServerLibrary.Data.Common.ErrorObj
            Dim CheckedCount As String

            objErrorObj.Message = "Checkbox not selected"
            CheckedCount = "0"
            If chkSelected1.Checked = True Then
                objErrorObj.Message = ""
                ChangeGateWayNew(objErrorObj, strError, "0", CheckedCount)
                objErrorObj.Message = strError
                If CheckedCount = "0" Then
                    strError = "Please select atleast one device."
                    objErrorObj.Message = strError
                End If
            ElseIf chkAll1.Checked = True Then
                objErrorObj.Message = ""
                ChangeGateWayNew(objErrorObj, strError, "1", CheckedCount)
                objErrorObj.Message = strError
            End If
            chkSelected1.Checked = False
            chkAll1.Checked = False
            ShowMessage(objErrorObj)
        ElseIf hdn_DeviceComm.Value = "WebServerIP" Then
            lbl_ChangeName.Text = "WebServerIP"
            Dim objErrorObj As New eBioServerLibrary.Data.Common.ErrorObj
            Dim CheckedCount As String

            objErrorObj.Message = "Checkbox not selected"
            CheckedCount = "0"
            If chkSelected1.Checked = True Then
                objErrorObj.Message = ""
                ChangeWebServerIPNew(objErrorObj, strError, "0", CheckedCount)
                objErrorObj.Message = strError
                If CheckedCount = "0" Then
                    strError = "Please select atleast one device."
                    objErrorObj.Message = strError
                End If
            ElseIf chkAll1.Checked = True Then
                objErrorObj.Message = ""
                ChangeWebServerIPNew(objErrorObj, strError, "1", CheckedCount)
                objErrorObj.Message = strError
            End If
            chkSelected1.Checked = False
            chkAll1.Checked = False
            ShowMessage(objErrorObj)
        ElseIf hdn_DeviceComm.Value = "WebServerPort" Then
            lbl_ChangeName.Text = "WebServerPort"
            Dim objErrorObj As New eBioServerLibrary.Data.Common.ErrorObj
            Dim CheckedCount As String

            objErrorObj.Message = "Checkbox not selected"
            CheckedCount = "0"
            If chkSelected1.Checked = True Then
                objErrorObj.Message = ""
                ChangeWebServerPortNew(objErrorObj, strError, "0", CheckedCount)
                objErrorObj.Message = strError
                If CheckedCount = "0" Then
                    strError = "Please select atleast one device."
                    objErrorObj.Message = strError
                End If
            ElseIf chkAll1.Checked = True Then
                objErrorObj.Message = ""
                ChangeWebServerPortNew(objErrorObj, strError, "1", CheckedCount)
                objErrorObj.Message = strError
            End If
            chkSelected1.Checked = False
            chkAll1.Checked = False
            ShowMessage(objErrorObj)

        End If

        ' The typed value is cleared after any branch so it does not carry into the next change.
        txt_ChangeIpAddress.Text = ""
    End Sub

    ''' <summary>
    ''' On a postback Page_Load does not bind the grid, so this handler is what rebinds it for a new
    ''' filter; the grid and dtTempDevices are refreshed together, keeping the select-all positions
    ''' aligned with the filtered rows.
    ''' </summary>
    Protected Sub drp_FilterLocation_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles drp_FilterLocation.SelectedIndexChanged
        PopulateDataGrid()
    End Sub

    Public Sub btn_BlockUsersFromDevice_onserverclick(ByVal sender As Object, ByVal e As EventArgs)
        Dim strDeviceIds As String = ""
        Dim strSerialNumbers As String = ""
        Dim strDevices As String = ""
        ' Only ids, serials and encoded short names are passed here, whereas the clear-logs
        ' window's Block path also sends a MasterId list; an empty selection still redirects, with
        ' empty lists.
        If grid_Devices.SelectedRecords Is Nothing = False Then
            Dim htRecord As Hashtable
            For Each htRecord In grid_Devices.SelectedRecords
                strDeviceIds = strDeviceIds + htRecord("DeviceId") + ","
                strSerialNumbers = strSerialNumbers + htRecord("SerialNumber") + ","
                strDevices = strDevices + HttpUtility.UrlEncode(htRecord("DeviceSName")) + ","
            Next
            ' The block page receives CommandType "Block" from this button.
            Dim strUploadScreen As String = "BlockUnblockUsersFromDevice.aspx?DeviceId=" & strDeviceIds & "&SerialNumber=" & strSerialNumbers & "&DeviceName=" & strDevices & "&CommandType=" & "Block"
            Response.Redirect(strUploadScreen)

        End If
    End Sub
    Public Sub btn_UnblockUsersFromDevice_onserverclick(ByVal sender As Object, ByVal e As EventArgs)
        Dim strDeviceIds As String = ""
        Dim strSerialNumbers As String = ""
        Dim strDevices As String = ""
        If grid_Devices.SelectedRecords Is Nothing = False Then
            Dim htRecord As Hashtable
            For Each htRecord In grid_Devices.SelectedRecords
                strDeviceIds = strDeviceIds + htRecord("DeviceId") + ","
                strSerialNumbers = strSerialNumbers + htRecord("SerialNumber") + ","
                strDevices = strDevices + HttpUtility.UrlEncode(htRecord("DeviceSName")) + ","
            Next
            ' This button sends CommandType "Unblock", with a lower-case b.
            Dim strUploadScreen As String = "BlockUnblockUsersFromDevice.aspx?DeviceId=" & strDeviceIds & "&SerialNumber=" & strSerialNumbers & "&DeviceName=" & strDevices & "&CommandType=" & "Unblock"
            Response.Redirect(strUploadScreen)

        End If
    End Sub
    Public Sub btn_DeleteUsersFromDevice_onserverclick(ByVal sender As Object, ByVal e As EventArgs)
        Dim strDeviceIds As String = ""
        Dim strSerialNumbers As String = ""
        Dim strDevices As String = ""
        Dim strMasterIds As String = ""
        If grid_Devices.SelectedRecords Is Nothing = False Then
            Dim htRecord As Hashtable
            For Each htRecord In grid_Devices.SelectedRecords
                strDeviceIds = strDeviceIds + htRecord("DeviceId") + ","
                strSerialNumbers = strSerialNumbers + htRecord("SerialNumber") + ","
                strDevices = strDevices + HttpUtility.UrlEncode(htRecord("DeviceSName")) + ","
                strMasterIds = strMasterIds + htRecord("MasterId") + ","
            Next
            ' The delete page gets ids, serials, encoded short names and master ids but no face
            ' types, the same four lists DeleteUsersFromDeviceNew builds for the window's delete
            ' path.
            Dim strUploadScreen As String = "DeleteUsersFromDevice.aspx?DeviceId=" & strDeviceIds & "&SerialNumber=" & strSerialNumbers & "&DeviceName=" & strDevices & "&MasterId=" & strMasterIds
            Response.Redirect(strUploadScreen)

        End If
    End Sub

    ''' <summary>
    ''' hidSelectedCommand names the command chosen in the clear-logs window, and its text must
    ''' match one branch exactly. chkSelected sends "0" for checked rows, and chkAll sends "1" for
    ''' every row.
    ''' </summary>
    Protected Sub btnOk_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOk.Click
        ' strError is declared once for the whole click, and only one branch runs, so the routine
        ' that uses it starts from an empty list of failed serials.
        Dim strError As String = ""

        'Clear Logs
        If hidSelectedCommand.Value = "Clear Logs From Device" Then
            Dim objErrorObj As New eBioServerLibrary.Data.Common.ErrorObj
            Dim CheckedCount As String

            ' Each branch starts from the "Checkbox not selected" message; pressing OK with
            ' neither chkSelected nor chkAll checked shows that text, queues nothing and, for the
            ' user pages, redirects nowhere.
            objErrorObj.Message = "Checkbox not selected"
            CheckedCount = "0"
            If chkSelected.Checked = True Then
                objErrorObj.Message = ""
                ClearLogsNew(objErrorObj, strError, "0", CheckedCount)
                objErrorObj.Message = strError
                If CheckedCount = "0" Then
                    strError = "Please select atleast one device."
                    objErrorObj.Message = strError
                End If
            ElseIf chkAll.Checked = True Then
                objErrorObj.Message = ""
                ClearLogsNew(objErrorObj, strError, "1", CheckedCount)
                objErrorObj.Message = strError
            End If
            chkSelected.Checked = False
            chkAll.Checked = False
            ShowMessage(objErrorObj)

            'Reset Transaction Stamp
        ElseIf hidSelectedCommand.Value = "Reset Transaction Stamp" Then
            Dim objErrorObj As New eBioServerLibrary.Data.Common.ErrorObj
            Dim CheckedCount As String

            objErrorObj.Message = "Checkbox not selected"
            CheckedCount = "0"
            If chkSelected.Checked = True Then
                objErrorObj.Message = ""
                ResetTranSactionStampNew(objErrorObj, strError, "0", CheckedCount)
                objErrorObj.Message = strError
                If CheckedCount = "0" Then
                    strError = "Please select atleast one device."
                    objErrorObj.Message = strError
                End If
            ElseIf chkAll.Checked = True Then
                objErrorObj.Message = ""
                ResetTranSactionStampNew(objErrorObj, strError, "1", CheckedCount)
                objErrorObj.Message = strError
            End If
            chkSelected.Checked = False
            chkAll.Checked = False
            ShowMessage(objErrorObj)

            'Reset OpStamp
        ElseIf hidSelectedCommand.Value = "Reset OpStamp" Then
            Dim objErrorObj As New eBioServerLibrary.Data.Common.ErrorObj
            Dim CheckedCount As String

            objErrorObj.Message = "Checkbox not selected"
            CheckedCount = "0"
            If chkSelected.Checked = True Then
                objErrorObj.Message = ""
                ResetOpStampNew(objErrorObj, strError, "0", CheckedCount)
                objErrorObj.Message = strError
                If CheckedCount = "0" Then
                    strError = "Please select atleast one device."
                    objErrorObj.Message = strError
                End If
            ElseIf chkAll.Checked = True Then
                objErrorObj.Message = ""
                ResetOpStampNew(objErrorObj, strError, "1", CheckedCount)
                objErrorObj.Message = strError
            End If
            chkSelected.Checked = False
            chkAll.Checked = False
            ShowMessage(objErrorObj)

            'Restart Device
        ElseIf hidSelectedCommand.Value = "Restart Device" Then
            Dim objErrorObj As New eBioServerLibrary.Data.Common.ErrorObj
            Dim CheckedCount As String

            objErrorObj.Message = "Checkbox not selected"
            CheckedCount = "0"
            If chkSelected.Checked = True Then
                objErrorObj.Message = ""
                RestartDeviceNew(objErrorObj, strError, "0", CheckedCount)
                objErrorObj.Message = strError
                If CheckedCount = "0" Then
                    strError = "Please select atleast one device."
                    objErrorObj.Message = strError
                End If
            ElseIf chkAll.Checked = True Then
                objErrorObj.Message = ""
                RestartDeviceNew(objErrorObj, strError, "1", CheckedCount)
                objErrorObj.Message = strError
            End If
            chkSelected.Checked = False
            chkAll.Checked = False
            ShowMessage(objErrorObj)

            'Upload Users To Device
        ElseIf hidSelectedCommand.Value = "Upload Users To Device" Then
            Dim objErrorObj As New eBioServerLibrary.Data.Common.ErrorObj
            Dim CheckedCount As String
            Dim strDeviceIds As String = ""
            Dim strSerialNumbers As String = ""
            Dim strDevices As String = ""
            Dim strMasterIds As String = ""
            Dim strDeviceFaceTypes As String = ""

            objErrorObj.Message = "Checkbox not selected"
            CheckedCount = "0"
            If chkSelected.Checked = True Then
                objErrorObj.Message = ""
                ' The list strings go in empty and come back filled through ByRef parameters; with
                ' chkSelected they hold the checked rows, and with chkAll every row of the last
                ' bind, in the cached table's order.
                UploadUsersToDeviceNew(objErrorObj, strError, "0", CheckedCount, strDeviceIds, strSerialNumbers, strDevices, strMasterIds, strDeviceFaceTypes)
                objErrorObj.Message = strError
                If CheckedCount = "0" Then
                    strError = "Please select atleast one device."
                    objErrorObj.Message = strError
                End If
            ElseIf chkAll.Checked = True Then
                objErrorObj.Message = ""
                UploadUsersToDeviceNew(objErrorObj, strError, "1", CheckedCount, strDeviceIds, strSerialNumbers, strDevices, strMasterIds, strDeviceFaceTypes)
                objErrorObj.Message = strError
            End If
            chkSelected.Checked = False
            chkAll.Checked = False
            ' For the user pages, any message, including "Checkbox not selected", stops here with
            ' an alert, and no redirect happens.
            If objErrorObj.Message <> "" Then
                ShowMessage(objErrorObj)
                Exit Sub
            End If
            ' Each list ends with a trailing comma. For example, devices 3 and 7 give
            ' DeviceId=3,7,. The values are joined into the query string as they are, the
            ' short names URL-encoded.
            Dim strUploadScreen As String = "UploadUsersToDevice.aspx?DeviceId=" & strDeviceIds & "&SerialNumber=" & strSerialNumbers & "&DeviceName=" & strDevices & "&MasterId=" & strMasterIds & "&DeviceFaceType=" & strDeviceFaceTypes
            Response.Redirect(strUploadScreen)

            'Delete Users From Device
        ElseIf hidSelectedCommand.Value = "Delete Users From Device" Then
            Dim objErrorObj As New eBioServerLibrary.Data.Common.ErrorObj
            Dim CheckedCount As String
            Dim strDeviceIds As String = ""
            Dim strSerialNumbers As String = ""
            Dim strDevices As String = ""
            Dim strMasterIds As String = ""

            objErrorObj.Message = "Checkbox not selected"
            CheckedCount = "0"
            If chkSelected.Checked = True Then
                objErrorObj.Message = ""
                DeleteUsersFromDeviceNew(objErrorObj, strError, "0", CheckedCount, strDeviceIds, strSerialNumbers, strDevices, strMasterIds)
                objErrorObj.Message = strError
                If CheckedCount = "0" Then
                    strError = "Please select atleast one device."
                    objErrorObj.Message = strError
                End If
            ElseIf chkAll.Checked = True Then
                objErrorObj.Message = ""
                DeleteUsersFromDeviceNew(objErrorObj, strError, "1", CheckedCount, strDeviceIds, strSerialNumbers, strDevices, strMasterIds)
                objErrorObj.Message = strError
            End If
            chkSelected.Checked = False
            chkAll.Checked = False
            If objErrorObj.Message <> "" Then
                ShowMessage(objErrorObj)
                Exit Sub
            End If
            Dim strUploadScreen As String = "DeleteUsersFromDevice.aspx?DeviceId=" & strDeviceIds & "&SerialNumber=" & strSerialNumbers & "&DeviceName=" & strDevices & "&MasterId=" & strMasterIds
            Response.Redirect(strUploadScreen)

            'Block Users From Device
        ElseIf hidSelectedCommand.Value = "Block Users From Device" Then
            Dim objErrorObj As New eBioServerLibrary.Data.Common.ErrorObj
            Dim CheckedCount As String
            Dim strDeviceIds As String = ""
            Dim strSerialNumbers As String = ""
            Dim strDevices As String = ""
            Dim strMasterIds As String = ""
            Dim strDeviceFaceTypes As String = ""

            objErrorObj.Message = "Checkbox not selected"
            CheckedCount = "0"
            If chkSelected.Checked = True Then
                objErrorObj.Message = ""
                ' The upload list builder is reused to collect devices for blocking. Its face-type
                ' list is built but not passed on.
                UploadUsersToDeviceNew(objErrorObj, strError, "0", CheckedCount, strDeviceIds, strSerialNumbers, strDevices, strMasterIds, strDeviceFaceTypes)
                objErrorObj.Message = strError
                If CheckedCount = "0" Then
                    strError = "Please select atleast one device."
                    objErrorObj.Message = strError
                End If
            ElseIf chkAll.Checked = True Then
                objErrorObj.Message = ""
                UploadUsersToDeviceNew(objErrorObj, strError, "1", CheckedCount, strDeviceIds, strSerialNumbers, strDevices, strMasterIds, strDeviceFaceTypes)
                objErrorObj.Message = strError
            End If
            chkSelected.Checked = False
            chkAll.Checked = False
            If objErrorObj.Message <> "" Then
                ShowMessage(objErrorObj)
                Exit Sub
            End If
            Dim [Type] As String
            ' The target page receives CommandType "Block" from this path.
            [Type] = "Block"
            Dim strUploadScreen As String = "BlockUnBlockUsersFromDevice.aspx?DeviceId=" & strDeviceIds & "&SerialNumber=" & strSerialNumbers & "&DeviceName=" & strDevices & "&CommandType=" & [Type] & "&MasterId=" & strMasterIds
            Response.Redirect(strUploadScreen)
            'UnBlock Users From Device
        ElseIf hidSelectedCommand.Value = "UnBlock Users From Device" Then
            Dim objErrorObj As New eBioServerLibrary.Data.Common.ErrorObj
            Dim CheckedCount As String
            Dim strDeviceIds As String = ""
            Dim strSerialNumbers As String = ""
            Dim strDevices As String = ""
            Dim strMasterIds As String = ""
            Dim strDeviceFaceTypes As String = ""

            objErrorObj.Message = "Checkbox not selected"
            CheckedCount = "0"
            If chkSelected.Checked = True Then
                objErrorObj.Message = ""
                UploadUsersToDeviceNew(objErrorObj, strError, "0", CheckedCount, strDeviceIds, strSerialNumbers, strDevices, strMasterIds, strDeviceFaceTypes)
                objErrorObj.Message = strError
                If CheckedCount = "0" Then
                    strError = "Please select atleast one device."
                    objErrorObj.Message = strError
                End If
            ElseIf chkAll.Checked = True Then
                objErrorObj.Message = ""
                UploadUsersToDeviceNew(objErrorObj, strError, "1", CheckedCount, strDeviceIds, strSerialNumbers, strDevices, strMasterIds, strDeviceFaceTypes)
                objErrorObj.Message = strError
            End If
            chkSelected.Checked = False
            chkAll.Checked = False
            If objErrorObj.Message <> "" Then
                ShowMessage(objErrorObj)
                Exit Sub
            End If
            Dim [Type] As String
            ' The target page receives CommandType "UnBlock" from this path.
            [Type] = "UnBlock"
            Dim strUploadScreen As String = "BlockUnBlockUsersFromDevice.aspx?DeviceId=" & strDeviceIds & "&SerialNumber=" & strSerialNumbers & "&DeviceName=" & strDevices & "&CommandType=" & [Type] & "&MasterId=" & strMasterIds
            Response.Redirect(strUploadScreen)
            'UnLock Door
        ElseIf hidSelectedCommand.Value = "Unlock Door" Then
            Dim objErrorObj As New eBioServerLibrary.Data.Common.ErrorObj
            Dim CheckedCount As String

            objErrorObj.Message = "Checkbox not selected"
            CheckedCount = "0"
            If chkSelected.Checked = True Then
                objErrorObj.Message = ""
                UnlockDeviceDoorNew(objErrorObj, strError, "0", CheckedCount)
                objErrorObj.Message = strError
                If CheckedCount = "0" Then
                    strError = "Please select atleast one device."
                    objErrorObj.Message = strError
                End If
            ElseIf chkAll.Checked = True Then
                objErrorObj.Message = ""
                UnlockDeviceDoorNew(objErrorObj, strError, "1", CheckedCount)
                objErrorObj.Message = strError
            End If
            chkSelected.Checked = False
            chkAll.Checked = False
            ShowMessage(objErrorObj)
        ElseIf hidSelectedCommand.Value = "Reset AttPhoto Stamp" Then
            Dim objErrorObj As New eBioServerLibrary.Data.Common.ErrorObj
            Dim CheckedCount As String

            objErrorObj.Message = "Checkbox not selected"
            CheckedCount = "0"
            If chkSelected.Checked = True Then
                objErrorObj.Message = ""
                ResetAttPhotoStampNew(objErrorObj, strError, "0", CheckedCount)
                objErrorObj.Message = strError
                If CheckedCount = "0" Then
                    strError = "Please select atleast one device."
                    objErrorObj.Message = strError
                End If
            ElseIf chkAll.Checked = True Then
                objErrorObj.Message = ""
                ResetAttPhotoStampNew(objErrorObj, strError, "1", CheckedCount)
                objErrorObj.Message = strError
            End If
            chkSelected.Checked = False
            chkAll.Checked = False
            ShowMessage(objErrorObj)

        End If
    End Sub

    ''' <summary>
    ''' This clears the grid selection and hides the popup named in HiddenSelectedCommandWindow.
    ''' That value must be one of these three window IDs; any other value only clears the selection.
    ''' </summary>
    Protected Sub btnClearGridSelection_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnClearGridSelection.Click
        grid_Devices.SelectedRecords = Nothing
        ' VisibleOnLoad set to False keeps the named window closed when the page comes back, so
        ' after a clear the user sees the grid without the popup that was open.
        If HiddenSelectedCommandWindow.Value = "WndClearLogs" Then
            WndClearLogs.VisibleOnLoad = False
        ElseIf HiddenSelectedCommandWindow.Value = "WndEnrollUser" Then
            WndEnrollUser.VisibleOnLoad = False
        ElseIf HiddenSelectedCommandWindow.Value = "Wnd_ChangeDeviceDetails" Then
            Wnd_ChangeDeviceDetails.VisibleOnLoad = False
        End If
    End Sub

    Protected Sub btnEnrollOk_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnEnrollOk.Click
        Dim strError As String = ""

        ' The enrol window posts with hidSelectedCommand set to "Enroll User FP". Any other value
        ' does nothing.
        If hidSelectedCommand.Value = "Enroll User FP" Then
            Dim intDeviceCount As Integer = 0
            Dim strSerialNumber As String = ""
            Dim strDeviceId As String = ""
            Dim strDeviceName As String = ""
            ' An absent selection leaves the count at 0, so it falls into the "Please select one
            ' device." exit below in the same way as an empty one.
            If grid_Devices.SelectedRecords Is Nothing = False Then
                Dim htRecord As Hashtable

                ' The loop counts the selected records and keeps the last one's values. The checks
                ' below accept exactly one device, so "last" is the only one.
                For Each htRecord In grid_Devices.SelectedRecords
                    intDeviceCount = intDeviceCount + 1
                    strDeviceName = htRecord("DeviceSName")
                    strSerialNumber = htRecord("SerialNumber")
                    strDeviceId = htRecord("DeviceId")
                Next

            End If
            Dim objErrorObj = New eBioServerLibrary.Data.Common.ErrorObj
            objErrorObj.Message = ""
            If intDeviceCount = 0 Then
                objErrorObj.Message = "Please select one device."
                ' The PIN and finger boxes are cleared on every exit path, so a rejected request
                ' does not leave them filled for the next one.
                Me.txtDeviceCode.Text = ""
                Me.txtFingerId.Text = ""
                ShowMessage(objErrorObj)
                Exit Sub
            ElseIf intDeviceCount > 1 Then
                objErrorObj.Message = "Please select one device at a time."
                Me.txtDeviceCode.Text = ""
                Me.txtFingerId.Text = ""
                ShowMessage(objErrorObj)
                Exit Sub
            ElseIf strDeviceName = "Mobile" Then
                objErrorObj.Message = "Do not select device named Mobile"
                Me.txtDeviceCode.Text = ""
                Me.txtFingerId.Text = ""
                ShowMessage(objErrorObj)
                Exit Sub
            End If

            ' Overwrite is sent as 1 when the box is checked and 0 otherwise.
            Dim Overwrite As Integer = 0
            If chkOverwrite.Checked Then
                Overwrite = 1
            End If
            ' A separate ErrorObj takes the queueing result so objErrorObj stays "" on success.
            ' For example, a failure on serial S1 turns the alert into "S1 Error occured to add
            ' command for these serialnumber.".
            Dim objCommandErrorObj = New eBioServerLibrary.Data.Common.ErrorObj


            Dim objDeviceCommand As New eBioServerLibrary.Data.Master.DeviceCommand
            Dim strCommandDate As String = (Now.ToString("yyyy-MM-dd HH:mm"))
            Dim strCommandTime As String = "1900-01-01"

            objDeviceCommand.Title = "Enroll User"
            ' Fields are tab-separated, and the command ends with a line feed. For example, PIN
            ' 1001, finger 6 and Overwrite checked give "C:UniqueId:ENROLL_FP
            ' PIN=1001<TAB>FID=6<TAB>RETRY=2<TAB>OVERWRITE=1<LF>". RETRY is always 2.
            objDeviceCommand.DeviceCommand = "C:UniqueId:" + "ENROLL_FP PIN=" + CommandValue(Me.txtDeviceCode.Text) + vbTab + "FID=" + CommandValue(Me.txtFingerId.Text) + vbTab + "RETRY=2" + vbTab + "OVERWRITE=" + Overwrite.ToString + vbLf
            objDeviceCommand.Type = "Enroll User"
            DeviceManagement.AddDeviceCommand(strSerialNumber, objDeviceCommand, strCommandDate, strCommandTime, objCommandErrorObj)
            If objCommandErrorObj.Message <> "" Then
                strError = strError + strSerialNumber
                objErrorObj.Message = strError + " Error occured to add command for these serialnumber."
            End If
            ShowMessage(objErrorObj)
            Me.txtDeviceCode.Text = ""
            Me.txtFingerId.Text = ""
        End If
    End Sub

    Public Sub ClearLogsNew(ByRef objErrorObj As eBioServerLibrary.Data.Common.ErrorObj, ByRef strError As String, ByVal strSelectAll As String, ByRef checkedCount As String)
        Dim objDeviceCommand As eBioServerLibrary.Data.Master.DeviceCommand
        Dim strCommandDate As String
        Dim strCommandTime As String
        Dim strSerialNumber As String
        Dim strDeviceSName As String
        Dim i As Integer
        ' strSelectAll is "0" for the checked grid rows only, and any other value for every row.
        ' In "0" mode, checkedCount is set to "1" as soon as one record is seen. The caller uses
        ' that flag to tell an empty selection apart from success.
        If strSelectAll = "0" Then
            If grid_Devices.SelectedRecords Is Nothing = False Then
                Dim htRecord As Hashtable
                For Each htRecord In grid_Devices.SelectedRecords
                    strDeviceSName = ""
                    strDeviceSName = htRecord("DeviceSName")
                    checkedCount = "1"
                    objDeviceCommand = New eBioServerLibrary.Data.Master.DeviceCommand
                    strCommandDate = (Now.ToString("yyyy-MM-dd HH:mm"))
                    strCommandTime = "1900-01-01"
                    strSerialNumber = htRecord("SerialNumber")
                    objDeviceCommand.Title = "Clear Logs"
                    objDeviceCommand.DeviceCommand = "C:UniqueId:CLEAR LOG" + vbLf
                    objDeviceCommand.Type = "Clear Logs"
                    ' The one ErrorObj from the caller is reused for every device, and the check
                    ' just below reads it after each call, so the failure list depends on what the
                    ' object holds at that point.
                    DeviceManagement.AddDeviceCommand(strSerialNumber, objDeviceCommand, strCommandDate, strCommandTime, objErrorObj)
                    ' Each failed serial number is added to strError with a trailing comma. The
                    ' caller shows strError as the whole message, so a device missing from this
                    ' list counts as queued.
                    If objErrorObj.Message <> "" Then
                        strError = strError + strSerialNumber + ","
                    End If
                Next

            End If
        Else
            ' Select-all mode walks positions 0 to grid_Devices.Rows.Count - 1 and reads each
            ' device from dtTempDevices at the same position. The grid's row count must not exceed
            ' the cached table's row count, so both must come from the same bind.
            For i = 0 To grid_Devices.Rows.Count - 1
                strDeviceSName = ""
                strDeviceSName = dtTempDevices.Rows(i)("DeviceSName").ToString()
                objDeviceCommand = New eBioServerLibrary.Data.Master.DeviceCommand
                strCommandDate = (Now.ToString("yyyy-MM-dd HH:mm"))
                strCommandTime = "1900-01-01"
                ' ToString turns a DBNull serial into "", which is then passed to AddDeviceCommand
                ' as the serial and, on failure, adds just a comma to strError.
                strSerialNumber = dtTempDevices.Rows(i)("SerialNumber").ToString()
                objDeviceCommand.Title = "Clear Logs"
                objDeviceCommand.DeviceCommand = "C:UniqueId:CLEAR LOG" + vbLf
                objDeviceCommand.Type = "Clear Logs"
                DeviceManagement.AddDeviceCommand(strSerialNumber, objDeviceCommand, strCommandDate, strCommandTime, objErrorObj)
                If objErrorObj.Message <> "" Then
                    strError = strError + strSerialNumber + ","
                End If
            Next
        End If
        ' The trailing comma is trimmed and the text appended. For example, failures on S1 and S2
        ' give "S1,S2 Error occured to add command for these serialnumber." When every device
        ' succeeds, strError stays "", and the caller reports success.
        If strError <> "" Then
            strError = strError.TrimEnd(",")
            strError = strError + " Error occured to add command for these serialnumber."
        End If
    End Sub
    Public Sub RestartDeviceNew(ByRef objErrorObj As eBioServerLibrary.Data.Common.ErrorObj, ByRef strError As String, ByVal strSelectAll As String, ByRef checkedCount As String)
        Dim objDeviceCommand As eBioServerLibrary.Data.Master.DeviceCommand
        Dim strCommandDate As String
        Dim strCommandTime As String
        Dim strSerialNumber As String
        Dim strDeviceSName As String
        Dim i As Integer
        ' The two modes differ only in where each device comes from: a grid record supplies the
        ' serial directly, while select-all reads row i of dtTempDevices; the command text, Title
        ' and Type are the same in both.
        If strSelectAll = "0" Then
            If grid_Devices.SelectedRecords Is Nothing = False Then
                Dim htRecord As Hashtable
                For Each htRecord In grid_Devices.SelectedRecords
                    strDeviceSName = ""
                    strDeviceSName = htRecord("DeviceSName")
                    checkedCount = "1"
                    objDeviceCommand = New eBioServerLibrary.Data.Master.DeviceCommand
                    strCommandDate = (Now.ToString("yyyy-MM-dd HH:mm"))
                    strCommandTime = "1900-01-01"
                    strSerialNumber = htRecord("SerialNumber")
                    objDeviceCommand.Title = "REBOOT"
                    objDeviceCommand.DeviceCommand = "C:UniqueId:REBOOT" + vbLf
                    objDeviceCommand.Type = "REBOOT"
                    DeviceManagement.AddDeviceCommand(strSerialNumber, objDeviceCommand, strCommandDate, strCommandTime, objErrorObj)
                    If objErrorObj.Message <> "" Then
                        strError = strError + strSerialNumber + ","
                    End If
                Next

            End If
        Else
            For i = 0 To grid_Devices.Rows.Count - 1
                strDeviceSName = ""
                strDeviceSName = dtTempDevices.Rows(i)("DeviceSName").ToString()
                objDeviceCommand = New eBioServerLibrary.Data.Master.DeviceCommand
                strCommandDate = (Now.ToString("yyyy-MM-dd HH:mm"))
                strCommandTime = "1900-01-01"
                strSerialNumber = dtTempDevices.Rows(i)("SerialNumber").ToString()
                objDeviceCommand.Title = "REBOOT"
                objDeviceCommand.DeviceCommand = "C:UniqueId:REBOOT" + vbLf
                objDeviceCommand.Type = "REBOOT"
                DeviceManagement.AddDeviceCommand(strSerialNumber, objDeviceCommand, strCommandDate, strCommandTime, objErrorObj)
                If objErrorObj.Message <> "" Then
                    strError = strError + strSerialNumber + ","
                End If
            Next
        End If
        If strError <> "" Then
            strError = strError.TrimEnd(",")
            ' This suffix ends with a space and no full stop, unlike ClearLogsNew's; for example,
            ' failures on S1 and S2 give "S1,S2 Error occured to add command for these
            ' serialnumber ".
            strError = strError + " Error occured to add command for these serialnumber "
        End If
    End Sub
    Public Sub ResetOpStampNew(ByRef objErrorObj As eBioServerLibrary.Data.Common.ErrorObj, ByRef strError As String, ByVal strSelectAll As String, ByRef checkedCount As String)
        Dim objDeviceCommand As eBioServerLibrary.Data.Master.DeviceCommand
        Dim strCommandDate As String
        Dim strCommandTime As String
        Dim strSerialNumber As String
        Dim strDeviceSName As String
        Dim strDeviceId As String
        Dim drDevice As DataRow
        Dim i As Integer

        If strSelectAll = "0" Then
            If grid_Devices.SelectedRecords Is Nothing = False Then
                Dim htRecord As Hashtable
                For Each htRecord In grid_Devices.SelectedRecords
                    strDeviceSName = ""
                    strDeviceSName = htRecord("DeviceSName")
                    checkedCount = "1"
                    objDeviceCommand = New eBioServerLibrary.Data.Master.DeviceCommand
                    strCommandDate = (Now.ToString("yyyy-MM-dd HH:mm"))
                    strCommandTime = "1900-01-01"
                    strSerialNumber = htRecord("SerialNumber")
                    ' The serial number from the grid record is looked up in the cached table.
                    ' This needs the SerialNumber primary key, and the serial must be present in
                    ' the last bind.
                    drDevice = dtTempDevices.Rows.Find(strSerialNumber)
                    ' drDevice is indexed without a Nothing check, so every serial walked here
                    ' must have a row in the cached table, which means the grid selection must
                    ' come from the same bind as dtTempDevices.
                    strDeviceId = drDevice("DeviceId") & ","
                    objDeviceCommand.Title = "Reset OpStamp"
                    objDeviceCommand.DeviceCommand = "C:UniqueId:CHECK" + vbLf
                    objDeviceCommand.Type = "Reset OpStamp"
                    DeviceManagement.AddDeviceCommand(strSerialNumber, objDeviceCommand, strCommandDate, strCommandTime, objErrorObj)
                    ' The stored OpStamp is set to "0" only after the command was queued without
                    ' error. A fresh ErrorObj is used so the update's outcome is judged on its
                    ' own.
                    If objErrorObj.Message = "" Then
                        Dim strCount As String = "0"
                        ' objErrorObj is ByRef, so this new object goes back to the caller. The
                        ' failure check just below then reflects the stamp update, not the
                        ' queueing.
                        objErrorObj = New eBioServerLibrary.Data.Common.ErrorObj
                        DeviceManagement.UpdateDeviceOpStampBySerialNumber(strSerialNumber, strCount, objErrorObj)
                    End If

                    ' This records a serial when either the command or the stamp update failed.
                    If objErrorObj.Message <> "" Then
                        strError = strError + strSerialNumber + ","
                    End If
                Next

            End If
        Else
            For i = 0 To grid_Devices.Rows.Count - 1
                strDeviceSName = ""
                strDeviceSName = dtTempDevices.Rows(i)("DeviceSName").ToString()
                objDeviceCommand = New eBioServerLibrary.Data.Master.DeviceCommand
                strCommandDate = (Now.ToString("yyyy-MM-dd HH:mm"))
                strCommandTime = "1900-01-01"
                strSerialNumber = dtTempDevices.Rows(i)("SerialNumber").ToString()
                ' In select-all mode the serial comes from the same cached row, so Find returns
                ' that row again when serials are unique; with no primary key on the table, Find
                ' throws instead of searching.
                drDevice = dtTempDevices.Rows.Find(strSerialNumber)
                strDeviceId = drDevice("DeviceId") & ","
                objDeviceCommand.Title = "Reset OpStamp"
                objDeviceCommand.DeviceCommand = "C:UniqueId:CHECK" + vbLf
                objDeviceCommand.Type = "Reset OpStamp"
                DeviceManagement.AddDeviceCommand(strSerialNumber, objDeviceCommand, strCommandDate, strCommandTime, objErrorObj)
                If objErrorObj.Message = "" Then
                    Dim strCount As String = "0"
                    objErrorObj = New eBioServerLibrary.Data.Common.ErrorObj
                    DeviceManagement.UpdateDeviceOpStampBySerialNumber(strSerialNumber, strCount, objErrorObj)
                End If
                If objErrorObj.Message <> "" Then
                    strError = strError + strSerialNumber + ","
                End If
            Next
        End If
        If strError <> "" Then
            strError = strError.TrimEnd(",")
            strError = strError + " Error occured to add command for these serialnumber "
        End If
    End Sub

    Public Sub ResetAttPhotoStampNew(ByRef objErrorObj As eBioServerLibrary.Data.Common.ErrorObj, ByRef strError As String, ByVal strSelectAll As String, ByRef checkedCount As String)
        Dim objDeviceCommand As eBioServerLibrary.Data.Master.DeviceCommand
        Dim strCommandDate As String
        Dim strCommandTime As String
        Dim strSerialNumber As String
        Dim strDeviceSName As String
        Dim i As Integer
        If strSelectAll = "0" Then
            If grid_Devices.SelectedRecords Is Nothing = False Then
                Dim htRecord As Hashtable
                For Each htRecord In grid_Devices.SelectedRecords
                    strDeviceSName = ""
                    strDeviceSName = htRecord("DeviceSName")
                    checkedCount = "1"
                    objDeviceCommand = New eBioServerLibrary.Data.Master.DeviceCommand
                    strCommandDate = (Now.ToString("yyyy-MM-dd HH:mm"))
                    strCommandTime = "1900-01-01"
                    strSerialNumber = htRecord("SerialNumber")
                    objDeviceCommand.Title = "Reset AttPhoto Stamp"
                    objDeviceCommand.DeviceCommand = "C:UniqueId:CHECK" + vbLf
                    objDeviceCommand.Type = "Reset AttPhoto Stamp"
                    DeviceManagement.AddDeviceCommand(strSerialNumber, objDeviceCommand, strCommandDate, strCommandTime, objErrorObj)
                    ' Same order as the other stamp resets: the AttPhoto stamp is set to "0" only
                    ' once the command is queued.
                    If objErrorObj.Message = "" Then
                        Dim strCount As String = "0"
                        objErrorObj = New eBioServerLibrary.Data.Common.ErrorObj
                        ' The AttPhoto, OpStamp and transaction stamp updates are all keyed by
                        ' serial number; on this page only the stored IP address update is keyed
                        ' by DeviceId.
                        DeviceManagement.UpdateDeviceAttPhotoStampBySerialNumber(strSerialNumber, strCount, objErrorObj)
                    End If
                    If objErrorObj.Message <> "" Then
                        strError = strError + strSerialNumber + ","
                    End If
                Next

            End If
        Else
            For i = 0 To grid_Devices.Rows.Count - 1
                strDeviceSName = ""
                strDeviceSName = dtTempDevices.Rows(i)("DeviceSName").ToString()
                objDeviceCommand = New eBioServerLibrary.Data.Master.DeviceCommand
                strCommandDate = (Now.ToString("yyyy-MM-dd HH:mm"))
                strCommandTime = "1900-01-01"
                strSerialNumber = dtTempDevices.Rows(i)("SerialNumber").ToString()
                objDeviceCommand.Title = "Reset AttPhoto Stamp"
                objDeviceCommand.DeviceCommand = "C:UniqueId:CHECK" + vbLf
                objDeviceCommand.Type = "Reset AttPhoto Stamp"
                DeviceManagement.AddDeviceCommand(strSerialNumber, objDeviceCommand, strCommandDate, strCommandTime, objErrorObj)
                If objErrorObj.Message = "" Then
                    Dim strCount As String = "0"
                    objErrorObj = New eBioServerLibrary.Data.Common.ErrorObj
                    DeviceManagement.UpdateDeviceAttPhotoStampBySerialNumber(strSerialNumber, strCount, objErrorObj)
                End If
                If objErrorObj.Message <> "" Then
                    strError = strError + strSerialNumber + ","
                End If
            Next
        End If
        If strError <> "" Then
            strError = strError.TrimEnd(",")
            strError = strError + " Error occured to add command for these serialnumber "
        End If
    End Sub

    Public Sub ResetTranSactionStampNew(ByRef objErrorObj As eBioServerLibrary.Data.Common.ErrorObj, ByRef strError As String, ByVal strSelectAll As String, ByRef checkedCount As String)
        Dim objDeviceCommand As eBioServerLibrary.Data.Master.DeviceCommand
        Dim strCommandDate As String
        Dim strCommandTime As String
        Dim strSerialNumber As String
        Dim strDeviceSName As String
        Dim i As Integer
        If strSelectAll = "0" Then
            If grid_Devices.SelectedRecords Is Nothing = False Then
                Dim htRecord As Hashtable
                For Each htRecord In grid_Devices.SelectedRecords
                    strDeviceSName = ""
                    strDeviceSName = htRecord("DeviceSName")
                    checkedCount = "1"
                    objDeviceCommand = New eBioServerLibrary.Data.Master.DeviceCommand
                    strCommandDate = (Now.ToString("yyyy-MM-dd HH:mm"))
                    strCommandTime = "1900-01-01"
                    strSerialNumber = htRecord("SerialNumber")
                    objDeviceCommand.Title = "Reset Transaction Stamp"
                    objDeviceCommand.DeviceCommand = "C:UniqueId:CHECK" + vbLf
                    objDeviceCommand.Type = "Reset Transaction Stamp"
                    DeviceManagement.AddDeviceCommand(strSerialNumber, objDeviceCommand, strCommandDate, strCommandTime, objErrorObj)
                    ' The transaction stamp is set to "0" only once the command is queued. The
                    ' fresh ErrorObj keeps the two results apart.
                    If objErrorObj.Message = "" Then
                        Dim strCount As String = "0"
                        objErrorObj = New eBioServerLibrary.Data.Common.ErrorObj
                        DeviceManagement.UpdateDeviceTransactionStampBySerialNumber(strSerialNumber, strCount, objErrorObj)
                    End If
                    If objErrorObj.Message <> "" Then
                        strError = strError + strSerialNumber + ","
                    End If
                Next

            End If
        Else
            ' Unlike ResetOpStampNew, this routine does no Rows.Find in either mode, so it works
            ' without the SerialNumber key; only the positional read of row i needs the grid and
            ' cache to match.
            For i = 0 To grid_Devices.Rows.Count - 1
                strDeviceSName = ""
                strDeviceSName = dtTempDevices.Rows(i)("DeviceSName").ToString()
                objDeviceCommand = New eBioServerLibrary.Data.Master.DeviceCommand
                strCommandDate = (Now.ToString("yyyy-MM-dd HH:mm"))
                strCommandTime = "1900-01-01"
                strSerialNumber = dtTempDevices.Rows(i)("SerialNumber").ToString()
                objDeviceCommand.Title = "Reset Transaction Stamp"
                objDeviceCommand.DeviceCommand = "C:UniqueId:CHECK" + vbLf
                objDeviceCommand.Type = "Reset Transaction Stamp"
                DeviceManagement.AddDeviceCommand(strSerialNumber, objDeviceCommand, strCommandDate, strCommandTime, objErrorObj)
                If objErrorObj.Message = "" Then
                    Dim strCount As String = "0"
                    objErrorObj = New eBioServerLibrary.Data.Common.ErrorObj
                    DeviceManagement.UpdateDeviceTransactionStampBySerialNumber(strSerialNumber, strCount, objErrorObj)
                End If
                If objErrorObj.Message <> "" Then
                    strError = strError + strSerialNumber + ","
                End If
            Next
        End If
        If strError <> "" Then
            strError = strError.TrimEnd(",")
            strError = strError + " Error occured to add command for these serialnumber "
        End If
    End Sub

    ''' <summary>
    ''' No command is queued here. This builds comma-separated lists for the redirect to the user
    ''' pages, each ending in a comma. For example, devices 3 and 7 give strDeviceIds "3,7,".
    ''' DeviceId, DeviceSName, MasterId and FaceDeviceType come from the cached row, so those
    ''' columns must exist in dtTempDevices. objErrorObj and strError are left untouched, so the
    ''' caller's message stays "" unless nothing was checked.
    ''' </summary>
    Public Sub UploadUsersToDeviceNew(ByRef objErrorObj As eBioServerLibrary.Data.Common.ErrorObj, ByRef strError As String, ByVal strSelectAll As String, ByRef checkedCount As String, ByRef strDeviceIds As String, ByRef strSerialNumbrs As String, ByRef strDevices As String, ByRef strMasterIds As String, ByRef strDeviceFaceTypes As String)

        Dim strDeviceSName As String
        Dim drDevice As DataRow
        Dim i As Integer
        Dim strSerialNumber As String
        If strSelectAll = "0" Then
            If grid_Devices.SelectedRecords Is Nothing = False Then
                Dim htRecord As Hashtable
                For Each htRecord In grid_Devices.SelectedRecords
                    strDeviceSName = ""
                    strDeviceSName = htRecord("DeviceSName")
                    checkedCount = "1"
                    strSerialNumber = htRecord("SerialNumber")
                    ' Rows.Find needs the SerialNumber primary key, and it returns no row for a
                    ' serial that is not in the last bind.
                    drDevice = dtTempDevices.Rows.Find(strSerialNumber)
                    strDeviceIds = strDeviceIds & drDevice("DeviceId") & ","
                    strSerialNumbrs = strSerialNumbrs + strSerialNumber + ","
                    ' UrlEncode turns spaces into + and other reserved characters into percent
                    ' escapes; for example, the short name Gate 2 enters the list as Gate+2, and a
                    ' comma inside a name is escaped so it cannot be taken for a list separator.
                    strDevices = strDevices & HttpUtility.UrlEncode(drDevice("DeviceSName")) & ","
                    strMasterIds = strMasterIds & drDevice("MasterId") & ","
                    strDeviceFaceTypes = strDeviceFaceTypes & drDevice("FaceDeviceType") & ","

                Next

            End If
        Else

            ' Select-all lists follow the cached table's row order, which is the order of the view
            ' at the last bind; with three grid rows, each list gets three entries from cached
            ' rows 0 to 2.
            For i = 0 To grid_Devices.Rows.Count - 1
                strDeviceSName = ""
                strDeviceSName = dtTempDevices.Rows(i)("DeviceSName").ToString()

                strSerialNumber = dtTempDevices.Rows(i)("SerialNumber").ToString()
                ' Find with the serial just read from row i returns that same row, so drDevice and
                ' row i agree; the lookup still needs the primary key set in PopulateDataGrid.
                drDevice = dtTempDevices.Rows.Find(strSerialNumber)
                strDeviceIds = strDeviceIds & drDevice("DeviceId") & ","
                strSerialNumbrs = strSerialNumbrs + strSerialNumber + ","
                strDevices = strDevices & HttpUtility.UrlEncode(drDevice("DeviceSName")) & ","
                ' Face types are appended before master ids here, the reverse of the other branch,
                ' but each goes to its own string, so the output of the two branches has the same
                ' shape.
                strDeviceFaceTypes = strDeviceFaceTypes & drDevice("FaceDeviceType") & ","
                strMasterIds = strMasterIds & drDevice("MasterId") & ","
            Next

        End If


    End Sub
    ''' <summary>
    ''' This builds the same lists as UploadUsersToDeviceNew, but without face types, for the delete
    ''' page.
    ''' </summary>
    Public Sub DeleteUsersFromDeviceNew(ByRef objErrorObj As eBioServerLibrary.Data.Common.ErrorObj, ByRef strError As String, ByVal strSelectAll As String, ByRef checkedCount As String, ByRef strDeviceIds As String, ByRef strSerialNumbrs As String, ByRef strDevices As String, ByRef strMasterIds As String)

        Dim strDeviceSName As String
        Dim drDevice As DataRow
        Dim i As Integer
        Dim strSerialNumber As String
        If strSelectAll = "0" Then
            If grid_Devices.SelectedRecords Is Nothing = False Then
                Dim htRecord As Hashtable
                For Each htRecord In grid_Devices.SelectedRecords
                    strDeviceSName = ""
                    strDeviceSName = htRecord("DeviceSName")
                    checkedCount = "1"
                    strSerialNumber = htRecord("SerialNumber")
                    drDevice = dtTempDevices.Rows.Find(strSerialNumber)
                    strDeviceIds = strDeviceIds & drDevice("DeviceId") & ","
                    strSerialNumbrs = strSerialNumbrs + strSerialNumber + ","
                    strDevices = strDevices & HttpUtility.UrlEncode(drDevice("DeviceSName")) & ","
                    strMasterIds = strMasterIds & drDevice("MasterId") & ","

                Next

            End If
        Else

            ' As in the upload builder, checkedCount stays "0" in select-all mode and btnOk_Click
            ' does not check it there, so an empty grid sends the user to the delete page with
            ' empty lists.
            For i = 0 To grid_Devices.Rows.Count - 1
                strDeviceSName = ""
                strDeviceSName = dtTempDevices.Rows(i)("DeviceSName").ToString()

                strSerialNumber = dtTempDevices.Rows(i)("SerialNumber").ToString()
                drDevice = dtTempDevices.Rows.Find(strSerialNumber)
                strDeviceIds = strDeviceIds & drDevice("DeviceId") & ","
                strSerialNumbrs = strSerialNumbrs + strSerialNumber + ","
                strDevices = strDevices & HttpUtility.UrlEncode(drDevice("DeviceSName")) & ","
                strMasterIds = strMasterIds & drDevice("MasterId") & ","
            Next

        End If


    End Sub

    Public Sub UnlockDeviceDoorNew(ByRef objErrorObj As eBioServerLibrary.Data.Common.ErrorObj, ByRef strError As String, ByVal strSelectAll As String, ByRef checkedCount As String)
        Dim objDeviceCommand As eBioServerLibrary.Data.Master.DeviceCommand
        Dim strCommandDate As String
        Dim strCommandTime As String
        Dim strSerialNumber As String
        Dim strDeviceSName As String
        Dim i As Integer
        If strSelectAll = "0" Then
            If grid_Devices.SelectedRecords Is Nothing = False Then
                Dim htRecord As Hashtable
                For Each htRecord In grid_Devices.SelectedRecords
                    strDeviceSName = ""
                    strDeviceSName = htRecord("DeviceSName")
                    checkedCount = "1"
                    objDeviceCommand = New eBioServerLibrary.Data.Master.DeviceCommand
                    strCommandDate = (Now.ToString("yyyy-MM-dd HH:mm"))
                    strCommandTime = "1900-01-01"
                    strSerialNumber = htRecord("SerialNumber")
                    objDeviceCommand.Title = "Unlock Door"
                    objDeviceCommand.DeviceCommand = "C:UniqueId:AC_UNLOCK" + vbLf
                    objDeviceCommand.Type = "Unlock Door"
                    DeviceManagement.AddDeviceCommand(strSerialNumber, objDeviceCommand, strCommandDate, strCommandTime, objErrorObj)
                    If objErrorObj.Message <> "" Then
                        strError = strError + strSerialNumber + ","
                    End If
                Next

            End If
        Else
            ' Select-all unlocks every row of the last bind; after a location filter that is only
            ' that location's devices, since the cache holds just the filtered rows.
            For i = 0 To grid_Devices.Rows.Count - 1
                strDeviceSName = ""
                strDeviceSName = dtTempDevices.Rows(i)("DeviceSName").ToString()
                objDeviceCommand = New eBioServerLibrary.Data.Master.DeviceCommand
                strCommandDate = (Now.ToString("yyyy-MM-dd HH:mm"))
                strCommandTime = "1900-01-01"
                strSerialNumber = dtTempDevices.Rows(i)("SerialNumber").ToString()
                objDeviceCommand.Title = "Unlock Door"
                objDeviceCommand.DeviceCommand = "C:UniqueId:AC_UNLOCK" + vbLf
                objDeviceCommand.Type = "Unlock Door"
                DeviceManagement.AddDeviceCommand(strSerialNumber, objDeviceCommand, strCommandDate, strCommandTime, objErrorObj)
                If objErrorObj.Message <> "" Then
                    strError = strError + strSerialNumber + ","
                End If
            Next
        End If
        If strError <> "" Then
            strError = strError.TrimEnd(",")
            strError = strError + " Error occured to add command for these serialnumber "
        End If
    End Sub
    Public Sub ChangeIpAddressNew(ByRef objErrorObj As eBioServerLibrary.Data.Common.ErrorObj, ByRef strError As String, ByVal strSelectAll As String, ByRef checkedCount As String)
        Dim strDeviceCommand As String

        Dim objDeviceCommand As eBioServerLibrary.Data.Master.DeviceCommand
        Dim strCommandDate As String
        Dim strCommandTime As String
        Dim strSerialNumber As String
        Dim strDeviceSName As String
        Dim drDevice As DataRow
        Dim i As Integer
        Dim intDeviceId As Integer
        If strSelectAll = "0" Then
            If grid_Devices.SelectedRecords Is Nothing = False Then
                Dim htRecord As Hashtable
                For Each htRecord In grid_Devices.SelectedRecords
                    strDeviceSName = ""
                    strDeviceSName = htRecord("DeviceSName")
                    checkedCount = "1"

                    ' The IP text is used as typed, without trimming; CommandValue only removes
                    ' control characters.
                    strDeviceCommand = txt_ChangeIpAddress.Text
                    objDeviceCommand = New eBioServerLibrary.Data.Master.DeviceCommand
                    strCommandDate = (Now.ToString("yyyy-MM-dd HH:mm"))
                    strCommandTime = "1900-01-01"
                    strSerialNumber = htRecord("SerialNumber")
                    ' The DeviceId comes from the cached row found by serial number, not from the
                    ' grid record.
                    drDevice = dtTempDevices.Rows.Find(strSerialNumber)
                    intDeviceId = drDevice("DeviceId")

                    objDeviceCommand.Title = "Change IpAddress"
                    objDeviceCommand.DeviceCommand = "C:UniqueId:SET OPTION IPAddress=" + CommandValue(strDeviceCommand) + vbLf
                    objDeviceCommand.Type = "Change IpAddress"
                    DeviceManagement.AddDeviceCommand(strSerialNumber, objDeviceCommand, strCommandDate, strCommandTime, objErrorObj)
                    ' Only when the IP command was queued is the stored IP address updated by
                    ' DeviceId. The device record then follows the value the terminal is told to
                    ' use.
                    If objErrorObj.Message = "" Then
                        objErrorObj = New eBioServerLibrary.Data.Common.ErrorObj
                        DeviceManagement.UpdateDeviceIpAddressById(strDeviceCommand, intDeviceId, objErrorObj)
                    End If
                    If objErrorObj.Message <> "" Then
                        strError = strError + strSerialNumber + ","
                    End If
                Next

            End If
        Else
            For i = 0 To grid_Devices.Rows.Count - 1
                strDeviceSName = ""
                strDeviceSName = dtTempDevices.Rows(i)("DeviceSName").ToString()
                strDeviceCommand = txt_ChangeIpAddress.Text
                objDeviceCommand = New eBioServerLibrary.Data.Master.DeviceCommand
                strCommandDate = (Now.ToString("yyyy-MM-dd HH:mm"))
                strCommandTime = "1900-01-01"
                strSerialNumber = dtTempDevices.Rows(i)("SerialNumber").ToString()
                drDevice = dtTempDevices.Rows.Find(strSerialNumber)
                intDeviceId = drDevice("DeviceId")

                objDeviceCommand.Title = "Change IpAddress"
                objDeviceCommand.DeviceCommand = "C:UniqueId:SET OPTION IPAddress=" + CommandValue(strDeviceCommand) + vbLf
                objDeviceCommand.Type = "Change IpAddress"
                DeviceManagement.AddDeviceCommand(strSerialNumber, objDeviceCommand, strCommandDate, strCommandTime, objErrorObj)
                If objErrorObj.Message = "" Then
                    objErrorObj = New eBioServerLibrary.Data.Common.ErrorObj
                    DeviceManagement.UpdateDeviceIpAddressById(strDeviceCommand, intDeviceId, objErrorObj)
                End If
                If objErrorObj.Message <> "" Then
                    strError = strError + strSerialNumber + ","
                End If
            Next
        End If
        If strError <> "" Then
            strError = strError.TrimEnd(",")
            strError = strError + " Error occured to add command for these serialnumber "
        End If
    End Sub
    Public Sub ChangeSubNetMaskNew(ByRef objErrorObj As eBioServerLibrary.Data.Common.ErrorObj, ByRef strError As String, ByVal strSelectAll As String, ByRef checkedCount As String)
        Dim strDeviceCommand As String

        Dim objDeviceCommand As eBioServerLibrary.Data.Master.DeviceCommand
        Dim strCommandDate As String
        Dim strCommandTime As String
        Dim strSerialNumber As String
        Dim strDeviceSName As String
        Dim i As Integer
        If strSelectAll = "0" Then
            If grid_Devices.SelectedRecords Is Nothing = False Then
                Dim htRecord As Hashtable
                For Each htRecord In grid_Devices.SelectedRecords
                    strDeviceSName = ""
                    strDeviceSName = htRecord("DeviceSName")
                    checkedCount = "1"

                    ' The mask text is read inside the loop, but it does not change between
                    ' passes, so every device gets the same value, untrimmed, with only control
                    ' characters removed.
                    strDeviceCommand = txt_ChangeIpAddress.Text
                    objDeviceCommand = New eBioServerLibrary.Data.Master.DeviceCommand
                    strCommandDate = (Now.ToString("yyyy-MM-dd HH:mm"))
                    strCommandTime = "1900-01-01"
                    strSerialNumber = htRecord("SerialNumber")
                    objDeviceCommand.Title = "Change SubNetMask"
                    objDeviceCommand.DeviceCommand = "C:UniqueId:SET OPTION NetMask=" + CommandValue(strDeviceCommand) + vbLf
                    objDeviceCommand.Type = "Change SubNetMask"
                    DeviceManagement.AddDeviceCommand(strSerialNumber, objDeviceCommand, strCommandDate, strCommandTime, objErrorObj)
                    If objErrorObj.Message <> "" Then
                        strError = strError + strSerialNumber + ","
                    End If
                Next

            End If
        Else
            For i = 0 To grid_Devices.Rows.Count - 1
                strDeviceSName = ""
                strDeviceSName = dtTempDevices.Rows(i)("DeviceSName").ToString()
                strDeviceCommand = txt_ChangeIpAddress.Text
                objDeviceCommand = New eBioServerLibrary.Data.Master.DeviceCommand
                strCommandDate = (Now.ToString("yyyy-MM-dd HH:mm"))
                strCommandTime = "1900-01-01"
                strSerialNumber = dtTempDevices.Rows(i)("SerialNumber").ToString()
                objDeviceCommand.Title = "Change SubNetMask"
                objDeviceCommand.DeviceCommand = "C:UniqueId:SET OPTION NetMask=" + CommandValue(strDeviceCommand) + vbLf
                objDeviceCommand.Type = "Change SubNetMask"
                DeviceManagement.AddDeviceCommand(strSerialNumber, objDeviceCommand, strCommandDate, strCommandTime, objErrorObj)
                If objErrorObj.Message <> "" Then
                    strError = strError + strSerialNumber + ","
                End If
            Next
        End If
        If strError <> "" Then
            strError = strError.TrimEnd(",")
            strError = strError + " Error occured to add command for these serialnumber "
        End If
    End Sub
    Public Sub ChangeCardKeyNew(ByRef objErrorObj As eBioServerLibrary.Data.Common.ErrorObj, ByRef strError As String, ByVal strSelectAll As String, ByRef checkedCount As String)
        Dim strDeviceCommand As String

        Dim objDeviceCommand As eBioServerLibrary.Data.Master.DeviceCommand
        Dim strCommandDate As String
        Dim strCommandTime As String
        Dim strSerialNumber As String
        Dim strDeviceSName As String
        Dim i As Integer
        If strSelectAll = "0" Then
            If grid_Devices.SelectedRecords Is Nothing = False Then
                Dim htRecord As Hashtable
                For Each htRecord In grid_Devices.SelectedRecords
                    strDeviceSName = ""
                    strDeviceSName = htRecord("DeviceSName")
                    checkedCount = "1"

                    ' The card key is trimmed before use, unlike the other network values on this
                    ' window.
                    strDeviceCommand = Trim(txt_ChangeIpAddress.Text)
                    objDeviceCommand = New eBioServerLibrary.Data.Master.DeviceCommand
                    strCommandDate = (Now.ToString("yyyy-MM-dd HH:mm"))
                    strCommandTime = "1900-01-01"
                    strSerialNumber = htRecord("SerialNumber")
                    objDeviceCommand.Title = "Change CardKey"
                    objDeviceCommand.DeviceCommand = "C:UniqueId:SET OPTION CardKey=" + CommandValue(strDeviceCommand) + vbLf
                    objDeviceCommand.Type = "Change CardKey"
                    ' No stored device field is written for the card key, so on this page the
                    ' queued command is the only place the new value is kept.
                    DeviceManagement.AddDeviceCommand(strSerialNumber, objDeviceCommand, strCommandDate, strCommandTime, objErrorObj)
                    If objErrorObj.Message <> "" Then
                        strError = strError + strSerialNumber + ","
                    End If
                Next

            End If
        Else
            For i = 0 To grid_Devices.Rows.Count - 1
                strDeviceSName = ""
                strDeviceSName = dtTempDevices.Rows(i)("DeviceSName").ToString()
                strDeviceCommand = Trim(txt_ChangeIpAddress.Text)
                objDeviceCommand = New eBioServerLibrary.Data.Master.DeviceCommand
                strCommandDate = (Now.ToString("yyyy-MM-dd HH:mm"))
                strCommandTime = "1900-01-01"
                strSerialNumber = dtTempDevices.Rows(i)("SerialNumber").ToString()
                objDeviceCommand.Title = "Change CardKey"
                objDeviceCommand.DeviceCommand = "C:UniqueId:SET OPTION CardKey=" + CommandValue(strDeviceCommand) + vbLf
                objDeviceCommand.Type = "Change CardKey"
                DeviceManagement.AddDeviceCommand(strSerialNumber, objDeviceCommand, strCommandDate, strCommandTime, objErrorObj)
                If objErrorObj.Message <> "" Then
                    strError = strError + strSerialNumber + ","
                End If
            Next
        End If
        If strError <> "" Then
            strError = strError.TrimEnd(",")
            strError = strError + " Error occured to add command for these serialnumber "
        End If
    End Sub
    Public Sub ChangeGateWayNew(ByRef objErrorObj As eBioServerLibrary.Data.Common.ErrorObj, ByRef strError As String, ByVal strSelectAll As String, ByRef checkedCount As String)
        Dim strDeviceCommand As String

        Dim objDeviceCommand As eBioServerLibrary.Data.Master.DeviceCommand
        Dim strCommandDate As String
        Dim strCommandTime As String
        Dim strSerialNumber As String
        Dim strDeviceSName As String
        Dim i As Integer

        If strSelectAll = "0" Then
            If grid_Devices.SelectedRecords Is Nothing = False Then
                Dim htRecord As Hashtable
                For Each htRecord In grid_Devices.SelectedRecords
                    strDeviceSName = ""
                    strDeviceSName = htRecord("DeviceSName")
                    checkedCount = "1"

                    strDeviceCommand = txt_ChangeIpAddress.Text
                    objDeviceCommand = New eBioServerLibrary.Data.Master.DeviceCommand
                    strCommandDate = (Now.ToString("yyyy-MM-dd HH:mm"))
                    strCommandTime = "1900-01-01"
                    strSerialNumber = htRecord("SerialNumber")
                    objDeviceCommand.Title = "Change GateWay"
                    objDeviceCommand.DeviceCommand = "C:UniqueId:SET OPTION GATEIPAddress=" + CommandValue(strDeviceCommand) + vbLf
                    objDeviceCommand.Type = "Change GateWay"
                    DeviceManagement.AddDeviceCommand(strSerialNumber, objDeviceCommand, strCommandDate, strCommandTime, objErrorObj)
                    If objErrorObj.Message <> "" Then
                        strError = strError + strSerialNumber + ","
                    End If
                Next

            End If
        Else
            ' In select-all mode the count of grid rows decides how many cached rows are read; for
            ' example, four grid rows give four gateway commands, one per cached serial in rows 0
            ' to 3.
            For i = 0 To grid_Devices.Rows.Count - 1
                strDeviceSName = ""
                strDeviceSName = dtTempDevices.Rows(i)("DeviceSName").ToString()
                strDeviceCommand = txt_ChangeIpAddress.Text
                objDeviceCommand = New eBioServerLibrary.Data.Master.DeviceCommand
                strCommandDate = (Now.ToString("yyyy-MM-dd HH:mm"))
                strCommandTime = "1900-01-01"
                strSerialNumber = dtTempDevices.Rows(i)("SerialNumber").ToString()

                objDeviceCommand.Title = "Change GateWay"
                objDeviceCommand.DeviceCommand = "C:UniqueId:SET OPTION GATEIPAddress=" + CommandValue(strDeviceCommand) + vbLf
                objDeviceCommand.Type = "Change GateWay"
                DeviceManagement.AddDeviceCommand(strSerialNumber, objDeviceCommand, strCommandDate, strCommandTime, objErrorObj)
                If objErrorObj.Message <> "" Then
                    strError = strError + strSerialNumber + ","
                End If
            Next
        End If
        If strError <> "" Then
            strError = strError.TrimEnd(",")
            strError = strError + " Error occured to add command for these serialnumber "
        End If
    End Sub

    Public Sub ChangeWebServerIPNew(ByRef objErrorObj As eBioServerLibrary.Data.Common.ErrorObj, ByRef strError As String, ByVal strSelectAll As String, ByRef checkedCount As String)
        Dim strDeviceCommand As String

        Dim objDeviceCommand As eBioServerLibrary.Data.Master.DeviceCommand
        Dim strCommandDate As String
        Dim strCommandTime As String
        Dim strSerialNumber As String
        Dim strDeviceSName As String
        Dim drDevice As DataRow
        Dim i As Integer
        Dim intDeviceId As Integer
        If strSelectAll = "0" Then
            If grid_Devices.SelectedRecords Is Nothing = False Then
                Dim htRecord As Hashtable
                For Each htRecord In grid_Devices.SelectedRecords
                    strDeviceSName = ""
                    strDeviceSName = htRecord("DeviceSName")
                    checkedCount = "1"

                    strDeviceCommand = txt_ChangeIpAddress.Text
                    objDeviceCommand = New eBioServerLibrary.Data.Master.DeviceCommand
                    strCommandDate = (Now.ToString("yyyy-MM-dd HH:mm"))
                    strCommandTime = "1900-01-01"
                    strSerialNumber = htRecord("SerialNumber")
                    ' The DeviceId is looked up but not sent, and no stored device field is
                    ' updated for this option.
                    drDevice = dtTempDevices.Rows.Find(strSerialNumber)
                    intDeviceId = drDevice("DeviceId")

                    objDeviceCommand.Title = "Change WebServerIP"
                    ' In this path, the web server value is sent under the option name
                    ' ICLOCKSVRURL.
                    objDeviceCommand.DeviceCommand = "C:UniqueId:SET OPTION ICLOCKSVRURL=" + CommandValue(strDeviceCommand) + vbLf
                    objDeviceCommand.Type = "Change WebServerIP"
                    DeviceManagement.AddDeviceCommand(strSerialNumber, objDeviceCommand, strCommandDate, strCommandTime, objErrorObj)

                    If objErrorObj.Message <> "" Then
                        strError = strError + strSerialNumber + ","
                    End If
                Next

            End If
        Else
            ' The select-all branch does the same lookup, so this routine also needs the
            ' SerialNumber key, even though no stored device field is written for the web server
            ' value.
            For i = 0 To grid_Devices.Rows.Count - 1
                strDeviceSName = ""
                strDeviceSName = dtTempDevices.Rows(i)("DeviceSName").ToString()
                strDeviceCommand = txt_ChangeIpAddress.Text
                objDeviceCommand = New eBioServerLibrary.Data.Master.DeviceCommand
                strCommandDate = (Now.ToString("yyyy-MM-dd HH:mm"))
                strCommandTime = "1900-01-01"
                strSerialNumber = dtTempDevices.Rows(i)("SerialNumber").ToString()
                drDevice = dtTempDevices.Rows.Find(strSerialNumber)
                intDeviceId = drDevice("DeviceId")

                objDeviceCommand.Title = "Change WebServerIP"
                objDeviceCommand.DeviceCommand = "C:UniqueId:SET OPTION ICLOCKSVRURL=" + CommandValue(strDeviceCommand) + vbLf
                objDeviceCommand.Type = "Change WebServerIP"
                DeviceManagement.AddDeviceCommand(strSerialNumber, objDeviceCommand, strCommandDate, strCommandTime, objErrorObj)

                If objErrorObj.Message <> "" Then
                    strError = strError + strSerialNumber + ","
                End If

            Next
        End If
        If strError <> "" Then
            strError = strError.TrimEnd(",")
            strError = strError + " Error occured to add command for these serialnumber "
        End If
    End Sub

    Public Sub ChangeWebServerPortNew(ByRef objErrorObj As eBioServerLibrary.Data.Common.ErrorObj, ByRef strError As String, ByVal strSelectAll As String, ByRef checkedCount As String)
        Dim strDeviceCommand As String

        Dim objDeviceCommand As eBioServerLibrary.Data.Master.DeviceCommand
        Dim strCommandDate As String
        Dim strCommandTime As String
        Dim strSerialNumber As String
        Dim strDeviceSName As String
        Dim drDevice As DataRow
        Dim i As Integer
        Dim intDeviceId As Integer

        If strSelectAll = "0" Then
            If grid_Devices.SelectedRecords Is Nothing = False Then
                Dim htRecord As Hashtable
                For Each htRecord In grid_Devices.SelectedRecords
                    strDeviceSName = ""
                    strDeviceSName = htRecord("DeviceSName")
                    checkedCount = "1"

                    strDeviceCommand = txt_ChangeIpAddress.Text
                    objDeviceCommand = New eBioServerLibrary.Data.Master.DeviceCommand
                    strCommandDate = (Now.ToString("yyyy-MM-dd HH:mm"))
                    strCommandTime = "1900-01-01"
                    strSerialNumber = htRecord("SerialNumber")
                    ' Because Find runs for each device in both modes, this routine needs the
                    ' primary key, unlike ChangeGateWayNew and ChangeSubNetMaskNew, which do not
                    ' call Find.
                    drDevice = dtTempDevices.Rows.Find(strSerialNumber)
                    intDeviceId = drDevice("DeviceId")

                    objDeviceCommand.Title = "Change WebServerPort"
                    ' In this path, the port is sent under the option name IclockSvrPort.
                    objDeviceCommand.DeviceCommand = "C:UniqueId:SET OPTION IclockSvrPort=" + CommandValue(strDeviceCommand) + vbLf
                    objDeviceCommand.Type = "Change WebServerPort"
                    DeviceManagement.AddDeviceCommand(strSerialNumber, objDeviceCommand, strCommandDate, strCommandTime, objErrorObj)

                    If objErrorObj.Message <> "" Then
                        strError = strError + strSerialNumber + ","
                    End If
                Next

            End If
        Else
            For i = 0 To grid_Devices.Rows.Count - 1
                strDeviceSName = ""
                strDeviceSName = dtTempDevices.Rows(i)("DeviceSName").ToString()
                strDeviceCommand = txt_ChangeIpAddress.Text
                objDeviceCommand = New eBioServerLibrary.Data.Master.DeviceCommand
                strCommandDate = (Now.ToString("yyyy-MM-dd HH:mm"))
                strCommandTime = "1900-01-01"
                strSerialNumber = dtTempDevices.Rows(i)("SerialNumber").ToString()
                drDevice = dtTempDevices.Rows.Find(strSerialNumber)
                intDeviceId = drDevice("DeviceId")

                objDeviceCommand.Title = "Change WebServerPort"
                objDeviceCommand.DeviceCommand = "C:UniqueId:SET OPTION IclockSvrPort=" + CommandValue(strDeviceCommand) + vbLf
                objDeviceCommand.Type = "Change WebServerPort"
                DeviceManagement.AddDeviceCommand(strSerialNumber, objDeviceCommand, strCommandDate, strCommandTime, objErrorObj)

                If objErrorObj.Message <> "" Then
                    strError = strError + strSerialNumber + ","
                End If

            Next
        End If
        If strError <> "" Then
            strError = strError.TrimEnd(",")
            strError = strError + " Error occured to add command for these serialnumber "
        End If
    End Sub

    ''' <summary>
    ''' Strips control characters from a typed value before it is spliced into a command line,
    ''' because command texts use vbTab to separate fields and vbLf to end the line; for example, a
    ''' PIN typed as 1001 followed by a line feed becomes 1001, and Nothing gives "".
    ''' </summary>
    Private Shared Function CommandValue(ByVal value As String) As String
        If value Is Nothing Then Return ""
        ' The result is never longer than the input, so the input length is enough capacity for
        ' the builder.
        Dim sb As New System.Text.StringBuilder(value.Length)
        For Each c As Char In value
            ' Char.IsControl is true for U+0000 to U+001F and U+007F to U+009F, which include tab,
            ' line feed and carriage return; every other character, spaces included, is kept in
            ' its original order.
            If Not Char.IsControl(c) Then sb.Append(c)
        Next
        Return sb.ToString()
    End Function

End Class
