' Lets an operator pick employees and devices, then queues text commands that load each employee's
' user record, photo and one chosen kind of biometric template onto every selected device. Each
' request rebinds the employee grid and the device grid; the device grid is filtered by a location
' drop-down that is filled on first load. The upload button turns the selected employees into a
' filter and calls UploadUsers. UploadUsers reads the biometric rows once, then for every employee
' and device pair calls the ExecuteDeviceCommands_ methods. Each of those builds a tab-separated
' command, stores it with AddDeviceCommand under the device's serial number and, when the device
' row's MasterId is "1", stores it again for each slave device that GetSlaveDeviceListByMaster
' returns.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.HtmlControls.HtmlTableRow
Imports System.Web.UI.Page
Imports System.Web.Configuration
Imports System.Web.Security
Imports eBioServerLibrary
Imports Obout.Grid
Imports System.Drawing.Color
Imports System.Web.UI.HtmlControls.HtmlGenericControl
Imports System.Web.UI.HtmlControls.HtmlControl
Imports System.Web.UI.HtmlControls.HtmlContainerControl
Imports System.Text.RegularExpressions
Imports eBioServerLibrary.Data.Common
Imports eBioServerLibrary.Manage
Imports eBioServerLibrary.Data.Master

Public Class Manage_UploadUsersToMultipleDevice
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' These fields are the page's server controls. Controls whose events are handled in this class
    ''' (btn_Upload, Chk_ListEmpWithBioDetails) must stay WithEvents, because the Handles clauses
    ''' below depend on it.
    ''' </summary>
    Protected WithEvents MyHeader As Global.header
    Protected WithEvents Td1 As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected Column10 As Global.Obout.Grid.Column
    Protected Column2 As Global.Obout.Grid.Column
    Protected Column11 As Global.Obout.Grid.Column
    Protected Column1 As Global.Obout.Grid.Column
    Protected Column7 As Global.Obout.Grid.Column
    Protected Column3 As Global.Obout.Grid.Column
    Protected Column4 As Global.Obout.Grid.Column
    Protected Column5 As Global.Obout.Grid.Column
    Protected Column6 As Global.Obout.Grid.Column
    Protected Column8 As Global.Obout.Grid.Column
    Protected Column9 As Global.Obout.Grid.Column
    Protected Column12 As Global.Obout.Grid.Column
    Protected Column37 As Global.Obout.Grid.Column
    Protected Column29 As Global.Obout.Grid.Column
    Protected Column30 As Global.Obout.Grid.Column
    Protected Column31 As Global.Obout.Grid.Column
    Protected Column34 As Global.Obout.Grid.Column
    Protected Column35 As Global.Obout.Grid.Column
    Protected Column36 As Global.Obout.Grid.Column
    Protected WithEvents CheckTemplate As Global.Obout.Grid.GridTemplate
    Protected WithEvents CheckAllTemplate As Global.Obout.Grid.GridTemplate
    Protected WithEvents DevicePassword_Template As Global.Obout.Grid.GridTemplate
    Protected WithEvents PalmCount_Template As Global.Obout.Grid.GridTemplate
    Protected WithEvents FaceCount_Template As Global.Obout.Grid.GridTemplate
    Protected WithEvents Dg_Employees As Global.Obout.Grid.Grid
    Protected WithEvents drp_FilterLocation As Global.System.Web.UI.WebControls.DropDownList
    Protected Column28 As Global.Obout.Grid.Column
    Protected Column13 As Global.Obout.Grid.Column
    Protected Column14 As Global.Obout.Grid.Column
    Protected Column15 As Global.Obout.Grid.Column
    Protected Column16 As Global.Obout.Grid.Column
    Protected Column17 As Global.Obout.Grid.Column
    Protected Column18 As Global.Obout.Grid.Column
    Protected Column19 As Global.Obout.Grid.Column
    Protected Column20 As Global.Obout.Grid.Column
    Protected Column21 As Global.Obout.Grid.Column
    Protected Column22 As Global.Obout.Grid.Column
    Protected Column23 As Global.Obout.Grid.Column
    Protected Column24 As Global.Obout.Grid.Column
    Protected Column25 As Global.Obout.Grid.Column
    Protected Column26 As Global.Obout.Grid.Column
    Protected Column27 As Global.Obout.Grid.Column
    Protected Column33 As Global.Obout.Grid.Column
    Protected Column32 As Global.Obout.Grid.Column
    Protected WithEvents TemplateWithCheckbox As Global.Obout.Grid.GridTemplate
    Protected WithEvents GridDivHeaderTemplate As Global.Obout.Grid.GridTemplate
    Protected WithEvents LastPing_Template As Global.Obout.Grid.GridTemplate
    Protected WithEvents DeviceStatus_Template As Global.Obout.Grid.GridTemplate
    Protected WithEvents grid_Devices As Global.Obout.Grid.Grid
    Protected WithEvents Chk_ListEmpWithBioDetails As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents drp_ToGroup As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddl_Verification As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents Chk_UserInfo As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chk_Card As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chk_Password As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chk_UserPic As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chk_FingerPrints As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chk_Palms As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chk_Face As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents btn_Upload As Global.System.Web.UI.WebControls.Button
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Gives typed access to the current request's profile by casting Context.Profile.
    ''' </summary>
    Protected ReadOnly Property Profile() As Global.System.Web.Profile.DefaultProfile
        Get
            Return CType(Me.Context.Profile, Global.System.Web.Profile.DefaultProfile)
        End Get
    End Property

    ''' <summary>
    ''' Gives typed access to the application object by casting Context.ApplicationInstance to the
    ''' site's global_asax class.
    ''' </summary>
    Protected ReadOnly Property ApplicationInstance() As Global.ASP.global_asax
        Get
            Return CType(Me.Context.ApplicationInstance, Global.ASP.global_asax)
        End Get
    End Property

    ''' <summary>
    ''' Without a "LoginUser" session entry, neither grid is bound and the drop-down is not filled.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Session("LoginUser") Is Nothing Then
            Return
        End If

        ' The employee grid is rebound on every request, postbacks included, using the current
        ' state of the bio-details checkbox.
        Me.PopulateDatagrid()

        If Not (Me.IsPostBack) Then
            ' The location list must be loaded before PopulateDeviceDatagrid runs. On the first
            ' request the drop-down then shows "All", its first item, so no location filter is
            ' applied. If it were loaded afterwards, the drop-down text would still be "" and the
            ' filter would become DeviceLocation=''.
            Me.LoadFilterLocation()
        End If

        Me.PopulateDeviceDatagrid()
    End Sub

    ''' <summary>
    ''' Fills the employee grid from the library query and renames upper-case columns to the
    ''' mixed-case names that UploadUsers later reads from selected records. Each rename needs its
    ''' column to exist: a missing name returns Nothing and the assignment throws.
    ''' </summary>
    Private Sub PopulateDatagrid()
        Dim EmpBioDetailsList As DataView = New DataView
        Dim objdrp_statusError As New eBioServerLibrary.Data.Common.ErrorObj

        Dim FilterStr As String = ""
        ' Limits the query to rows whose EmployeeId is greater than zero.
        FilterStr = " EmployeeId>0 "
        Dim ListEmpWithBioDetailsChecked As Boolean = Me.Chk_ListEmpWithBioDetails.Checked

        ' The bio-details checkbox state is passed through, so toggling it changes which employees
        ' the query returns.
        eBioServerLibrary.Manage.EmployeeManagement.GetEmployeeBioDetailsWithFilterExperession(EmpBioDetailsList, "", True, FilterStr, objdrp_statusError, ListEmpWithBioDetailsChecked, " asc")
        EmpBioDetailsList.Table.Columns("FACECOUNT").ColumnName = "FaceCount"
        EmpBioDetailsList.Table.Columns("FPCOUNT").ColumnName = "FPCount"
        EmpBioDetailsList.Table.Columns("DEVICEEXPIRYRULE").ColumnName = "DeviceExpiryRule"
        EmpBioDetailsList.Table.Columns("DEVICEEXPIRYSTARTDATE").ColumnName = "DeviceExpiryStartDate"
        EmpBioDetailsList.Table.Columns("DEVICEEXPIRYENDDATE").ColumnName = "DeviceExpiryEndDate"

        Dim dt As DataTable
        ' The renames were made on the view's table before ToTable copies it, so the copy carries
        ' the new column names.
        dt = EmpBioDetailsList.ToTable

        ' BIOPhoto2 is added to every row but is filled only in the branch below. Under any other
        ' DBTypeCode it stays DBNull, and UploadUsers reads BIOPhoto1 instead.
        dt.Columns.Add("BIOPhoto2", GetType(System.String))

        ' Only when DBTypeCode is "123" are the raw photo bytes turned into base64 text, for
        ' example 3 bytes become 4 characters.
        If (DatabaseConnection.DBTypeCode = "123") Then

            Dim i As Integer = 0
            Dim ImgSrc As String = ""
            While i < dt.Rows.Count
                Try

                    Dim bytes As Byte() = Nothing
                    ' A DBNull or non-byte value makes this assignment or the base64 call throw.
                    ' The catch then stores "" so that employee simply has no photo to upload, and
                    ' the loop continues with the next row.
                    bytes = dt.Rows(i).Item("BIOPhotoPic")
                    ImgSrc = Convert.ToBase64String(bytes)
                    dt.Rows(i).Item("BIOPhoto2") = ImgSrc

                Catch ex As Exception
                    dt.Rows(i).Item("BIOPhoto2") = ""
                End Try
                i = i + 1
            End While

        End If
        Me.Dg_Employees.DataSource = dt
        Me.Dg_Employees.DataBind()
    End Sub

    ''' <summary>
    ''' Rebinds the device grid, filtered by the location chosen in the drop-down. Any choice other
    ''' than "All" becomes an equality filter.
    ''' </summary>
    Public Sub PopulateDeviceDatagrid()
        Dim objDevice As New DataView
        Dim objStatus As New eBioServerLibrary.Data.Common.ErrorObj
        Dim FilterStr As String = ""
        If Me.drp_FilterLocation.Text <> "All" Then
            ' Single quotes are doubled so the location stays inside the quoted literal, for
            ' example O'Hare becomes 'O''Hare'.
            FilterStr = " DeviceLocation='" + Me.drp_FilterLocation.Text.Replace("'", "''") + "'"
        End If

        eBioServerLibrary.Manage.DeviceManagement.GetDeviceDetails(objDevice, objStatus, "", FilterStr)

        ' Returns before the renames when the library produced no table, leaving the grid's
        ' previous binding in place.
        If objDevice.Table Is Nothing Then : Exit Sub : End If
        objDevice.Table.Columns("LASTPING").ColumnName = "LastPing"
        objDevice.Table.Columns("DEVICEID").ColumnName = "DeviceId"
        objDevice.Table.Columns("FACEDEVICETYPE").ColumnName = "FaceDeviceType"

        ' The renames above run before this check, so a reported error still leaves renamed
        ' columns but skips binding.
        If objStatus.Message <> "" Then : Exit Sub : End If
        grid_Devices.DataSource = objDevice
        grid_Devices.DataBind()
    End Sub

    ''' <summary>
    ''' Fills the location drop-down only when the library reports no error message. "All" goes
    ''' first and acts as the no-filter value checked in PopulateDeviceDatagrid.
    ''' </summary>
    Public Sub LoadFilterLocation()
        Dim objStatus As New ErrorObj
        Dim locationList As New ArrayList
        eBioServerLibrary.Manage.DeviceManagement.GetLocationlist(locationList, objStatus)

        If objStatus.Message = "" Then
            Me.drp_FilterLocation.Items.Insert(0, "All")
            For Each location As String In locationList
                Me.drp_FilterLocation.Items.Add(location)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Has an event-handler signature but no Handles clause here. All it does is rebind the device
    ''' grid.
    ''' </summary>
    Public Sub RebindGrid(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.PopulateDeviceDatagrid()
    End Sub

    ''' <summary>
    ''' Builds an SQL-style filter of the selected employee ids, narrows it to one biometric type
    ''' and hands it to UploadUsers. rec counts the selected employees, and zero produces the
    ''' "select any employee" alert.
    ''' </summary>
    Protected Sub btn_Upload_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_Upload.Click
        Dim rowcount As Integer = 0
        Dim rec As Integer = 0
        Dim filterStr As String = ""


        If Not (Me.Dg_Employees.SelectedRecords Is Nothing) Then
            For Each record As Hashtable In Me.Dg_Employees.SelectedRecords
                ' For selected ids 5 and 9, the loop produces "5,9,". The trailing comma is
                ' removed below, which gives " EmployeeId in (5,9)".
                filterStr = filterStr + record("EmployeeId").ToString + ","
                rec = rec + 1
            Next
            If filterStr <> "" Then
                filterStr = filterStr.Remove(filterStr.LastIndexOf(","))
                filterStr = " EmployeeId in (" + filterStr + ")"
                ' Only one type is appended even when several boxes are checked, with precedence
                ' Fingerprint, then Palm, then Face. UploadUsers uses the same precedence.
                If chk_FingerPrints.Checked Then
                    filterStr = filterStr + " and BioType = 'Fingerprint'"
                ElseIf chk_Palms.Checked Then
                    filterStr = filterStr + " and BioType = 'Palm'"
                ElseIf chk_Face.Checked Then
                    filterStr = filterStr + " and BioType = 'Face'"
                End If
            End If

            If rec > 0 Then UploadUsers(filterStr)
        End If
        If rec = 0 Then
            ShowMessage("Please select any employee to upload")
        End If
    End Sub

    ''' <summary>
    ''' Queues commands for every selected employee on every selected device, and for each of those
    ''' device's slaves. CheckCount counts employee and device pairs, for example 2 employees and 3
    ''' devices give 6. It stays zero only when no device is selected.
    ''' </summary>
    Public Sub UploadUsers(ByVal FilterExpression As String)
        Dim EmployeeBioData As New DataView
        Dim objStatus As New eBioServerLibrary.Data.Common.ErrorObj
        Dim i As Integer = 0
        Dim Palmcout As Integer
        Dim facecount As Integer
        Dim FPcount As Integer
        Dim NoOfDevices As Integer = 0
        Dim CheckCount As Integer = 0

        ' Biometric rows are read once, and only if a biometric box is checked. Otherwise
        ' EmployeeBioData has no Table, and the template section below is skipped for every pair.
        If chk_FingerPrints.Checked = True Or chk_Palms.Checked = True Or chk_Face.Checked = True Then
            eBioServerLibrary.Manage.EmployeeManagement.GetEmployeeBioWithFilterExperession(EmployeeBioData, FilterExpression, objStatus)
        End If

        facecount = 0
        FPcount = 0
        Palmcout = 0
        If Not (Me.Dg_Employees.SelectedRecords Is Nothing) Then
            While i < Dg_Employees.SelectedRecords.Count
                Dim Record As Hashtable = DirectCast(Dg_Employees.SelectedRecords(i), Hashtable)
                Dim PIN As String = ""
                Dim Name As String = ""
                Dim Password As String = ""
                Dim UserGroup As String = ""
                Dim Card As String = ""
                ' Every user command is sent with privilege "0".
                Dim Privilege As String = "0"
                Dim BioPhotoContent As String = ""
                Dim BioPhoto As String = ""
                Dim DeviceExpiryRule As String = ""
                Dim DeviceExpiryStartDate As String = ""
                Dim DeviceExpiryEndDate As String = ""

                PIN = Record("EmployeeCodeInDevice")
                Name = Record("EmployeeName")
                Password = Record("DevicePassword")
                UserGroup = Record("EmployeeDeviceGroup")
                Card = Record("EmployeeRFIDNumber")
                Dim EmployeeId = CInt(Record("EmployeeId"))
                DeviceExpiryRule = Record("DeviceExpiryRule")
                DeviceExpiryStartDate = Record("DeviceExpiryStartDate")
                DeviceExpiryEndDate = Record("DeviceExpiryEndDate")

                ' The photo column is chosen with the same DBTypeCode test as PopulateDatagrid,
                ' which fills BIOPhoto2 only under that code.
                If eBioServerLibrary.DatabaseConnection.DBTypeCode = "123" Then
                    BioPhotoContent = Record("BIOPhoto2")
                    BioPhoto = BioPhotoContent.Trim()

                Else
                    BioPhotoContent = Record("BIOPhoto1")
                    BioPhoto = BioPhotoContent.Trim()
                End If


                ' When the box is unchecked the field is blanked rather than left out, so the user
                ' command still carries an empty Passwd= or Card= field. An empty card also skips
                ' the hex conversion in ExecuteDeviceCommands_AddUser.
                If chk_Password.Checked = False Then
                    Password = ""
                End If
                If chk_Card.Checked = False Then
                    Card = ""
                End If
                If Not (Me.grid_Devices.SelectedRecords Is Nothing) Then

                    Dim DeviceFaceType As String = ""
                    Dim SerialNumber As String = ""
                    Dim MasterId As String = ""
                    Dim DeviceId As String = ""

                    For Each DeviceRecord As Hashtable In Me.grid_Devices.SelectedRecords
                        SerialNumber = DeviceRecord("SerialNumber").ToString
                        DeviceFaceType = DeviceRecord("FaceDeviceType").ToString
                        DeviceId = DeviceRecord("DeviceId").ToString
                        MasterId = DeviceRecord("MasterId").ToString
                        ' The user record is queued for each pair before any photo or template,
                        ' whatever the checkboxes say, so each device receives the user before
                        ' that user's biometric data.
                        ExecuteDeviceCommands_AddUser(Trim(PIN), Trim(Name), Trim(Privilege), Trim(Password), Trim(Card), Trim(UserGroup), SerialNumber, Trim(MasterId), Trim(DeviceId), Trim(DeviceExpiryRule), Trim(DeviceExpiryStartDate), Trim(DeviceExpiryEndDate))

                        If chk_UserPic.Checked Then
                            If BioPhoto <> "" Then
                                ExecuteDeviceCommands_AddUserPic(Trim(PIN), BioPhoto, SerialNumber, Trim(MasterId), Trim(DeviceId))
                            End If
                        End If
                        Dim BioData1 As New DataView
                        ' DataView is a reference type, so BioData1 and EmployeeBioData name the
                        ' same view. Each RowFilter set below applies to that shared view.
                        BioData1 = EmployeeBioData
                        If EmployeeBioData.Table Is Nothing = False Then
                            If chk_FingerPrints.Checked Then
                                ' The filter is replaced for each employee and device pair, for
                                ' example " EmployeeId=42 and BioType='Fingerprint' ". Each pair
                                ' therefore sees only that employee's rows of one type.
                                EmployeeBioData.RowFilter = " EmployeeId=" & EmployeeId & " and BioType='Fingerprint' "
                                For Each row As DataRowView In EmployeeBioData
                                    Dim BioId As String = ""
                                    Dim Bio As String = ""
                                    Dim Version As String = ""

                                    BioId = row("BioId")
                                    Bio = row("Bio")
                                    Version = row("BioVersion")

                                    ' BioId becomes the finger number. Version is passed as stored
                                    ' and trimmed later, for example "10.0" becomes MajorVer=10 in
                                    ' the Android form of the command.
                                    ExecuteDeviceCommands_AddUserFingerPrint(Trim(PIN), BioId, Bio, SerialNumber, Trim(MasterId), Trim(DeviceId), Version, DeviceFaceType)

                                Next
                            ElseIf chk_Palms.Checked Then
                                EmployeeBioData.RowFilter = " EmployeeId=" & EmployeeId & " and BioType='Palm' "
                                For Each row As DataRowView In EmployeeBioData
                                    Dim PalmID1 As String = ""
                                    Dim Palm As String = ""
                                    Dim Version As String = ""

                                    PalmID1 = row("BioId")
                                    Palm = row("Bio")
                                    Version = row("BioVersion")
                                    ExecuteDeviceCommands_AddUserPalm(Trim(PIN), PalmID1, Palm, Version, SerialNumber, Trim(MasterId), Trim(DeviceId))
                                Next
                            ElseIf chk_Face.Checked Then
                                EmployeeBioData = New DataView
                                ' The new DataView is replaced at once by BioData1, so the filter
                                ' and sort below act on the same shared view used by the other
                                ' branches.
                                EmployeeBioData = BioData1
                                EmployeeBioData.RowFilter = " EmployeeId=" & EmployeeId & " and BioType='Face' "
                                ' Sorting by BioId sends each employee's face entries in BioId
                                ' order.
                                EmployeeBioData.Sort = "BioId"
                                For Each row As DataRowView In EmployeeBioData
                                    Dim FaceBio2 As String = ""
                                    Dim FaceBio1 As String = ""
                                    Dim FaceBio As String = ""
                                    ' FaceBio is set only after both parts are read. If either
                                    ' read throws, FaceBio stays "" and decryption below works on
                                    ' an empty string.
                                    Try
                                        FaceBio1 = row("FaceBio1")
                                        FaceBio2 = row("FaceBio2")
                                        FaceBio = FaceBio1 + FaceBio2
                                    Catch ex As Exception

                                    End Try
                                    Dim FaceBio64 As String
                                    ' Under DBTypeCode "123" the face data comes from the two
                                    ' joined columns. Otherwise it comes from the Bio column.
                                    ' Either way it is decrypted before it is sent.
                                    If eBioServerLibrary.DatabaseConnection.DBTypeCode = "123" Then
                                        FaceBio64 = Utilities.Encryption64.Decrypt(FaceBio, "YOUR_ENCRYPTION_KEY")
                                    Else
                                        FaceBio64 = Utilities.Encryption64.Decrypt(row("Bio"), "YOUR_ENCRYPTION_KEY")
                                    End If

                                    Dim BioId As String = ""
                                    Dim Bio As String = ""
                                    BioId = row("BioId")
                                    Bio = FaceBio64
                                    ' BioId is passed as FID. ExecuteDeviceCommands_AddUserFace
                                    ' treats FID "121" as a photo and any other value as a face
                                    ' template.
                                    ExecuteDeviceCommands_AddUserFace(Trim(PIN), BioId, FaceBio64, SerialNumber, DeviceFaceType, Trim(MasterId), Trim(DeviceId))
                                Next
                            End If

                        End If
                        CheckCount = CheckCount + 1
                    Next

                End If
                i = i + 1
            End While


            ' ShowMessage always uses the same script key, so only the first message registered
            ' during this request reaches the browser. An earlier error alert therefore replaces
            ' this summary.
            If CheckCount = 0 Then
                ShowMessage("Please select any device to upload")
            Else
                ShowMessage("Command Added Successfully.")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Rebinds the employee grid so the list reflects the checkbox's new state.
    ''' </summary>
    Protected Sub Chk_ListEmpWithBioDetails_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Chk_ListEmpWithBioDetails.CheckedChanged
        Me.PopulateDatagrid()
    End Sub

    ''' <summary>
    ''' Shows Msg as a browser alert on the next page render. JavaScriptStringEncode escapes quotes,
    ''' so a message such as "Can't" cannot end the JavaScript string early.
    ''' </summary>
    Public Sub ShowMessage(ByVal Msg As String)

        Dim strMsg As String = "<script language=JavaScript> alert('" & HttpUtility.JavaScriptStringEncode(Msg) & "'); </script>"

        ' Registration is keyed by "regJSval", so a second call in the same request leaves the
        ' first message in place.
        Page.RegisterStartupScript("regJSval", strMsg)

    End Sub

    ''' <summary>
    ''' Builds the user-record command and queues it for the device and, for a master, for each
    ''' slave. A card value is sent as typed or converted to hex first. Expiry fields are appended
    ''' according to DeviceExpiryRule.
    ''' </summary>
    Public Sub ExecuteDeviceCommands_AddUser(ByVal UserPin As String, ByVal UserName As String, ByVal Privilege As String, ByVal Password As String, ByVal Card As String, ByVal UserGroup As String, ByVal SerialNumber As String, ByVal MasterId As String, ByVal DeviceId As String, ByVal DeviceExpiryRule As String, ByVal DeviceExpiryStartDate As String, ByVal DeviceExpiryEndDate As String)

        Dim Stamp As String
        Dim OpStamp As String
        Dim objDeviceError As New ErrorObj
        Dim objDeviceCmd As New DeviceCommand
        Dim HexString As String = ""
        If (Card <> "") Then
            ' The pattern is unanchored, so any card containing at least one letter or digit,
            ' including an all-digit "1234", is sent as typed. Only a card with neither reaches
            ' the CInt and hex conversion.
            If (Regex.IsMatch(Card, "[a-zA-Z0-9]")) Then
                HexString = Card
            Else
                Utilities.CommonFunctions.ConvertToHex(CInt(Card), HexString)
            End If
        End If

        ' Fields are tab-separated and the line is closed with a line feed below. Verify comes
        ' from the verification drop-down, which applies the same mode to every user in this
        ' upload.
        objDeviceCmd.DeviceCommand = "C:UniqueId:DATA USER PIN=" + UserPin + vbTab + "Name=" + UserName + vbTab + "Pri=" + Privilege + vbTab + "Passwd=" + Password + vbTab + "Card=" + HexString + vbTab + "Grp=" + UserGroup + vbTab + "Verify=" + Me.ddl_Verification.SelectedValue
        ' The expiry text is built in one expression. If either date fails CDate, the exception is
        ' shown and no Expires field is appended at all.
        Try
            ' A rule of "0" sends only "Expires=0" with no date fields. Any other rule also sends
            ' both dates, reformatted to year-month-day.
            If (DeviceExpiryRule <> "0") Then

                objDeviceCmd.DeviceCommand = objDeviceCmd.DeviceCommand + vbTab + "Expires=" + DeviceExpiryRule + vbTab + "StartDatetime=" + CDate(DeviceExpiryStartDate).ToString("yyyy-MM-dd") + vbTab + "EndDatetime=" + CDate(DeviceExpiryEndDate).ToString("yyyy-MM-dd")
            Else
                objDeviceCmd.DeviceCommand = objDeviceCmd.DeviceCommand + vbTab + "Expires=" + DeviceExpiryRule
            End If
        Catch ex As Exception
            Me.ShowMessage(ex.Message)
        End Try

        ' The line feed ends the command whether or not the expiry fields were added.
        objDeviceCmd.DeviceCommand = objDeviceCmd.DeviceCommand + vbLf
        objDeviceCmd.Type = "Add User"
        ' OpStamp is fixed and Stamp is the current time to the minute, so every command queued in
        ' the same minute shares one Stamp.
        OpStamp = "1900-01-01"
        Stamp = Now.ToString("yyyy-MM-dd HH:mm")

        ' An empty serial number means nothing is queued, not even for slaves, because the slave
        ' lookup sits inside this check.
        If SerialNumber <> "" Then
            objDeviceCmd.Title = objDeviceCmd.Type + " " + UserPin
            Manage.DeviceManagement.AddDeviceCommand(SerialNumber, objDeviceCmd, Stamp, OpStamp, objDeviceError)
            If objDeviceError.Message <> "" Then
                Me.ShowMessage(objDeviceError.Message)
            ElseIf MasterId = "1" Then
                Dim DeviceCmd_SearchList = New DataView
                objDeviceError = New ErrorObj
                Dim SerialNums As String = ""
                SerialNumber = ""
                eBioServerLibrary.Manage.DeviceManagement.GetSlaveDeviceListByMaster(DeviceCmd_SearchList, DeviceId, objDeviceError)
                For Each row As DataRowView In DeviceCmd_SearchList
                    SerialNumber = row("SerialNumber")
                    Manage.DeviceManagement.AddDeviceCommand(SerialNumber, objDeviceCmd, Stamp, OpStamp, objDeviceError)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Queues one fingerprint template in one of two command forms, picked for each device by its
    ''' FaceDeviceType. "Android" devices get the BIODATA form and all others get the FP form, whose
    ''' Size is the template's character count.
    ''' </summary>
    Public Sub ExecuteDeviceCommands_AddUserFingerPrint(ByVal UserPin As String, ByVal FID As String, ByVal FingerPrint As String, ByVal SerialNumber As String, ByVal MasterId As String, ByVal DeviceId As String, ByVal Version As String, ByVal DeviceFaceType As String)
        Dim Stamp As String
        Dim OpStamp As String
        Dim objDeviceError As New ErrorObj
        Dim objDeviceCmd As New DeviceCommand
        Dim c = FingerPrint.Length
        Dim CmdNormal As String
        Dim CmdAndroid As String

        ' Version.Replace removes every ".0", for example "12.0" becomes MajorVer=12.
        CmdAndroid = "C:UniqueId:DATA UPDATE BIODATA Pin=" + UserPin + vbTab + "No=" + FID + vbTab + "Index=0" + vbTab + "Valid=1" + vbTab + "Duress=0" + vbTab + "Type=1" + vbTab + "MajorVer=" + Version.Replace(".0", "") + vbTab + "MinorVer=0" + vbTab + "Format=0" + vbTab + "Tmp=" + FingerPrint + vbLf
        CmdNormal = "C:UniqueId:DATA FP PIN=" + UserPin + vbTab + "FID=" + FID + vbTab + "Valid=1" + vbTab + "Size=" + c.ToString + vbTab + "TMP=" + FingerPrint + vbLf

        objDeviceCmd.DeviceCommand = CmdNormal

        objDeviceCmd.Type = "Add User Fingerprint"
        OpStamp = "1900-01-01"
        Stamp = Now.ToString("yyyy-MM-dd HH:mm")

        If SerialNumber <> "" Then
            ' The normal form is set again here because the Android form replaces it only for this
            ' device. Slaves choose their own form below.
            objDeviceCmd.DeviceCommand = CmdNormal

            If DeviceFaceType = "Android" Then
                objDeviceCmd.DeviceCommand = CmdAndroid
            End If
            objDeviceCmd.Title = "Add User " + UserPin + " Fingerprint " + FID
            Manage.DeviceManagement.AddDeviceCommand(SerialNumber, objDeviceCmd, Stamp, OpStamp, objDeviceError)
            If objDeviceError.Message <> "" Then
                Me.ShowMessage(objDeviceError.Message)
            ElseIf MasterId = "1" Then
                Dim DeviceCmd_SearchList = New DataView
                objDeviceError = New ErrorObj
                Dim SerialNums As String = ""
                SerialNumber = ""
                eBioServerLibrary.Manage.DeviceManagement.GetSlaveDeviceListByMaster(DeviceCmd_SearchList, DeviceId, objDeviceError)
                For Each row As DataRowView In DeviceCmd_SearchList
                    ' The command is reset for each slave, so an Android slave's form does not
                    ' carry over to the next non-Android slave.
                    objDeviceCmd.DeviceCommand = CmdNormal

                    If row("FaceDeviceType") = "Android" Then
                        objDeviceCmd.DeviceCommand = CmdAndroid
                    End If
                    SerialNumber = row("SerialNumber")
                    Manage.DeviceManagement.AddDeviceCommand(SerialNumber, objDeviceCmd, Stamp, OpStamp, objDeviceError)
                Next

            End If
        End If
    End Sub

    ''' <summary>
    ''' Queues one palm template in BIODATA form for the device and its slaves. The palm id goes in
    ''' Index, No is fixed at 0, and the version is trimmed the same way as for fingerprints.
    ''' </summary>
    Public Sub ExecuteDeviceCommands_AddUserPalm(ByVal UserPin As String, ByVal PalmID As String, ByVal Palm As String, ByVal Version As String, ByVal SerialNumber As String, ByVal MasterId As String, ByVal DeviceId As String)
        Dim Stamp As String
        Dim OpStamp As String
        Dim objDeviceError As New eBioServerLibrary.Data.Common.ErrorObj
        Dim objDeviceCmd As New DeviceCommand

        objDeviceCmd.DeviceCommand = "C:UniqueId:DATA UPDATE BIODATA Pin=" + UserPin + vbTab + "No=0" + vbTab + "Index=" + PalmID + vbTab + "Valid=1" + vbTab + "Duress=0" + vbTab + "Type=8" + vbTab + "MajorVer=" + Version.Replace(".0", "") + vbTab + "MinorVer=0" + vbTab + "Format=0" + vbTab + "Tmp=" + Palm + vbLf
        objDeviceCmd.Type = "Add User Palm"
        OpStamp = "1900-01-01"
        Stamp = Now.ToString("yyyy-MM-dd HH:mm")

        If SerialNumber <> "" Then
            objDeviceCmd.Title = "Add User " + UserPin + " Palm " + PalmID
            Manage.DeviceManagement.AddDeviceCommand(SerialNumber, objDeviceCmd, Stamp, OpStamp, objDeviceError)
            If objDeviceError.Message <> "" Then
                Me.ShowMessage(objDeviceError.Message)
            ElseIf MasterId = "1" Then
                Dim DeviceCmd_SearchList = New DataView
                objDeviceError = New ErrorObj
                Dim SerialNums As String = ""
                SerialNumber = ""
                eBioServerLibrary.Manage.DeviceManagement.GetSlaveDeviceListByMaster(DeviceCmd_SearchList, DeviceId, objDeviceError)
                For Each row As DataRowView In DeviceCmd_SearchList
                    SerialNumber = row("SerialNumber")
                    Manage.DeviceManagement.AddDeviceCommand(SerialNumber, objDeviceCmd, Stamp, OpStamp, objDeviceError)
                Next

            End If
        End If
    End Sub

    ''' <summary>
    ''' Queues the employee photo for the device and its slaves. Under DBTypeCode "123" the content
    ''' travels in DeviceFaceBio with id "121", and the command text stops at "Content=" with no
    ''' line feed. Otherwise the content is appended inline and a line feed ends the command.
    ''' </summary>
    Public Sub ExecuteDeviceCommands_AddUserPic(ByVal UserPin As String, ByVal BioPhotoContent As String, ByVal SerialNumber As String, ByVal MasterId As String, ByVal DeviceId As String)
        Dim Stamp As String
        Dim OpStamp As String
        Dim objDeviceError As New eBioServerLibrary.Data.Common.ErrorObj
        Dim objDeviceCmd As New DeviceCommand
        Dim SerialNums As String = ""
        If eBioServerLibrary.DatabaseConnection.DBTypeCode = "123" Then
            ' SIZE is the length of the base64 text, not of the decoded image, for example 8
            ' characters for 4 bytes.
            objDeviceCmd.DeviceCommand = "C:UniqueId:DATA UPDATE USERPIC PIN=" + UserPin + vbTab + "FileName=" + UserPin + ".jpg" + vbTab + "SIZE=" + BioPhotoContent.Length.ToString + vbTab + "Content="
            objDeviceCmd.DeviceFaceBio = BioPhotoContent
            objDeviceCmd.DeviceFaceBioId = "121"

        Else
            objDeviceCmd.DeviceCommand = "C:UniqueId:DATA UPDATE USERPIC PIN=" + UserPin + vbTab + "FileName=" + UserPin + ".jpg" + vbTab + "SIZE=" + BioPhotoContent.Length.ToString + vbTab + "Content=" + BioPhotoContent + vbLf
        End If
        objDeviceCmd.Type = "Add User Pic"

        OpStamp = "1900-01-01"
        Stamp = Now.ToString("yyyy-MM-dd HH:mm")


        If SerialNumber <> "" Then
            objDeviceCmd.Title = objDeviceCmd.Type + " " + UserPin
            Manage.DeviceManagement.AddDeviceCommand(SerialNumber, objDeviceCmd, Stamp, OpStamp, objDeviceError)
            If objDeviceError.Message <> "" Then
                Me.ShowMessage(objDeviceError.Message)
            ElseIf MasterId = "1" Then
                Dim DeviceCmd_SearchList = New DataView
                objDeviceError = New ErrorObj
                Dim SerialNums1 As String = ""
                SerialNumber = ""
                eBioServerLibrary.Manage.DeviceManagement.GetSlaveDeviceListByMaster(DeviceCmd_SearchList, DeviceId, objDeviceError)
                For Each row As DataRowView In DeviceCmd_SearchList
                    SerialNumber = row("SerialNumber")
                    Manage.DeviceManagement.AddDeviceCommand(SerialNumber, objDeviceCmd, Stamp, OpStamp, objDeviceError)
                Next

            End If
        End If
    End Sub

    ''' <summary>
    ''' Queues one face entry for the device and its slaves. FID "121" is sent as a BIOPHOTO
    ''' command, but only to devices typed "Android" or "FaceTMP". Any other FID is sent as a FACE
    ''' template, but only to devices of other types.
    ''' </summary>
    Public Sub ExecuteDeviceCommands_AddUserFace(ByVal UserPin As String, ByVal FID As String, ByVal Face As String, ByVal SerialNumber As String, ByVal DeviceFaceType As String, ByVal MasterId As String, ByVal DeviceId As String)
        Dim Stamp As String
        Dim OpStamp As String
        Dim objDeviceError As New eBioServerLibrary.Data.Common.ErrorObj
        Dim objDeviceCmd As New DeviceCommand
        Dim SerialNums As String = ""
        ' The default id is "0". Only the FID "121" path sets "121" and attaches the content to
        ' DeviceFaceBio.
        objDeviceCmd.DeviceFaceBioId = "0"
        objDeviceCmd.DeviceCommand = "C:UniqueId:DATA UPDATE FACE PIN=" + UserPin + vbTab + "FID=" + FID + vbTab + "SIZE=1648" + vbTab + "Valid=1" + vbTab + "TMP=" + Face + vbLf
        objDeviceCmd.Type = "Add User Face"

        OpStamp = "1900-01-01"
        Stamp = Now.ToString("yyyy-MM-dd HH:mm")

        If SerialNumber <> "" Then
            If FID = "121" Then

                If eBioServerLibrary.DatabaseConnection.DBTypeCode = "123" Then
                    objDeviceCmd.DeviceCommand = "C:UniqueId:DATA UPDATE BIOPHOTO PIN=" + UserPin + vbTab + "FileName=" + UserPin + ".jpg" + vbTab + "Type=2" + vbTab + "SIZE=309520" + vbTab + "Content="
                Else
                    objDeviceCmd.DeviceCommand = "C:UniqueId:DATA UPDATE BIOPHOTO PIN=" + UserPin + vbTab + "FileName=" + UserPin + ".jpg" + vbTab + "Type=2" + vbTab + "SIZE=309520" + vbTab + "Content=" + Face + vbLf
                End If

                ' When the master's type does not qualify, nothing is queued for this FID, and its
                ' slaves are not checked either.
                If DeviceFaceType = "Android" Or DeviceFaceType = "FaceTMP" Then
                    objDeviceCmd.Title = "Add User " + UserPin + " Face " + FID
                    objDeviceCmd.DeviceFaceBio = Face
                    objDeviceCmd.DeviceFaceBioId = "121"
                    Manage.DeviceManagement.AddDeviceCommand(SerialNumber, objDeviceCmd, Stamp, OpStamp, objDeviceError)
                    If objDeviceError.Message <> "" Then
                        Me.ShowMessage(objDeviceError.Message)
                    ElseIf MasterId = "1" Then
                        Dim DeviceCmd_SearchList = New DataView
                        objDeviceError = New ErrorObj
                        Dim SerialNums1 As String = ""
                        SerialNumber = ""
                        eBioServerLibrary.Manage.DeviceManagement.GetSlaveDeviceListByMaster(DeviceCmd_SearchList, DeviceId, objDeviceError)
                        For Each row As DataRowView In DeviceCmd_SearchList
                            SerialNumber = row("SerialNumber")
                            ' Each slave is filtered by its own FaceDeviceType, so a master's
                            ' queue and its slaves' queues can differ.
                            If row("FaceDeviceType") = "Android" Or row("FaceDeviceType") = "FaceTMP" Then
                                Manage.DeviceManagement.AddDeviceCommand(SerialNumber, objDeviceCmd, Stamp, OpStamp, objDeviceError)
                            End If

                        Next
                    End If

                End If


            Else
                ' The master test uses Contains("FaceTMP"), while the slave test below compares
                ' for equality. A type that only contains "FaceTMP" is therefore excluded here but
                ' could still pass the slave check.
                If DeviceFaceType <> "Android" AndAlso Not DeviceFaceType.Contains("FaceTMP") Then
                    objDeviceCmd.Title = "Add User " + UserPin + " Face " + FID
                    Manage.DeviceManagement.AddDeviceCommand(SerialNumber, objDeviceCmd, Stamp, OpStamp, objDeviceError)
                    If objDeviceError.Message <> "" Then
                        Me.ShowMessage(objDeviceError.Message)
                    ElseIf MasterId = "1" Then
                        Dim DeviceCmd_SearchList = New DataView
                        objDeviceError = New ErrorObj
                        Dim SerialNums1 As String = ""
                        SerialNumber = ""
                        eBioServerLibrary.Manage.DeviceManagement.GetSlaveDeviceListByMaster(DeviceCmd_SearchList, DeviceId, objDeviceError)
                        For Each row As DataRowView In DeviceCmd_SearchList
                            SerialNumber = row("SerialNumber")
                            If Not row("FaceDeviceType") = "Android" AndAlso Not row("FaceDeviceType") = "FaceTMP" Then
                                Manage.DeviceManagement.AddDeviceCommand(SerialNumber, objDeviceCmd, Stamp, OpStamp, objDeviceError)
                            End If

                        Next
                    End If
                End If
            End If
        End If
    End Sub
End Class
