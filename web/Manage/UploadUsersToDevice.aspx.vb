' Lists employees in a grid and, on upload, queues device commands that push the selected
' employees' user records, photos and stored fingerprint, palm and face templates to devices named
' in the query string. Page_Load checks the session token and binds the grid through
' PopulateDatagrid. btn_Upload_Click turns the selected employee ids and checked template types
' into a filter for UploadUsers, which loads the templates once and calls the
' ExecuteDeviceCommands_* methods for each selected employee. Each of those methods builds
' tab-separated command text and walks the comma-separated SerialNumber, DeviceId, MasterId (and
' DeviceFaceType) query values in step. It queues the command per device and, where the MasterId
' entry is "1", for that device's slaves too.
Imports eBioServerLibrary
Imports eBioServerLibrary.Data.Master
Imports eBioServerLibrary.Data.Common
Imports eBioServerLibrary.Manage
Imports eBioServerLibrary.Utilities

Partial Class Manage_UploadUsersToDevice
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' The session AuthToken must equal the AuthToken cookie. A missing value on either side, or a
    ''' mismatch, sends the user to LogOut. The grid is rebound on every load, postbacks included,
    ''' but only when LoginUser is in session.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load


        ' Response.Redirect with one argument ends the request, so the code below runs only when
        ' both tokens exist and match.
        If Not Session("AuthToken") Is Nothing AndAlso Not Request.Cookies("AuthToken") Is Nothing Then
            If Not Session("AuthToken").ToString().Equals(Request.Cookies("AuthToken").Value) Then
                Response.Redirect("~/LogOut.aspx")
            End If
        Else

            Response.Redirect("~/LogOut.aspx")
        End If

        ' Without LoginUser the grid stays unbound and the page shows no rows.
        If Session("LoginUser") Is Nothing Then
            Exit Sub
        End If

        PopulateDatagrid()

    End Sub

    ''' <summary>
    ''' Loads every employee with an id above zero and renames upper-case result columns to the
    ''' mixed-case names read elsewhere. UploadUsers, for instance, reads DeviceExpiryRule and
    ''' BIOPhoto1 from the selected grid records. It also adds a Base64 photo column before binding.
    ''' </summary>
    Private Sub PopulateDatagrid()

        Dim dvEmployee As DataTable
        Dim err As New ErrorObj
        Dim Filter As String
        Dim DG As New DataView

        Filter = ""

        ''Code for Fillup  the  Employee Datatable---- Start----
        Filter = " EmployeeId>0 "

        ' Whether employees are listed with their bio details follows Chk_ListEmpWithBioDetails,
        ' so toggling that box changes the rows returned here.
        EmployeeManagement.GetEmployeeBioDetailsWithFilterExperession(DG, "", True, Filter, err, Chk_ListEmpWithBioDetails.Checked, " asc")

        ' Columns(name) gives Nothing for an absent column, so the result must contain all six of
        ' these columns or the rename throws.
        DG.Table.Columns("PALMCOUNT").ColumnName = "PalmCount"
        DG.Table.Columns("FACECOUNT").ColumnName = "FaceCount"
        DG.Table.Columns("BIOPHOTO1").ColumnName = "BIOPhoto1"

        DG.Table.Columns("DEVICEEXPIRYRULE").ColumnName = "DeviceExpiryRule"
        DG.Table.Columns("DEVICEEXPIRYSTARTDATE").ColumnName = "DeviceExpiryStartDate"
        DG.Table.Columns("DEVICEEXPIRYENDDATE").ColumnName = "DeviceExpiryEndDate"

        ' ToTable copies the view's rows into a new table, so the extra column below is added to
        ' the copy and not to the source table.
        dvEmployee = DG.ToTable

        ' BIOPhoto2 is filled only when DBTypeCode is "123" and stays DBNull otherwise.
        ' UploadUsers reads BIOPhoto2 under that same code and BIOPhoto1 in every other case.
        dvEmployee.Columns.Add("BIOPhoto2", GetType(String))


        If DatabaseConnection.DBTypeCode = "123" Then

            Dim i As Integer = 0
            Dim s As String = ""

            For i = 0 To dvEmployee.Rows.Count - 1

                Try

                    Dim bytes As Byte()
                    ' A DBNull or non-byte value makes this cast throw. The catch stores "", so
                    ' the row still binds and UploadUsers later skips the photo command for it,
                    ' because its FaceContent is empty.
                    bytes = dvEmployee.Rows(i).Item("BIOPhotoPic")
                    s = Convert.ToBase64String(bytes)

                    dvEmployee.Rows(i).Item("BIOPhoto2") = s

                Catch ex As Exception
                    dvEmployee.Rows(i).Item("BIOPhoto2") = ""
                End Try

            Next

        End If

        ''Code for Fillup  the  Employee Datatable---- End----

        Dg_Employees.DataSource = dvEmployee
        Dg_Employees.DataBind()

    End Sub


    ''' <summary>
    ''' Queues one "DATA USER" command per target device and per slave of each master device. The
    ''' optional Expires fields follow the expiry rule.
    ''' </summary>
    Public Sub ExecuteDeviceCommands_AddUser(ByVal UserPin As String, ByVal UserName As String, ByVal Privilege As String, ByVal Password As String, ByVal Card As String, ByVal UserGroup As String, ByVal DeviceExpiryRule As String, ByVal DeviceExpiryStartDate As String, ByVal DeviceExpiryEndDate As String)
        Dim CommandDateTime As String
        Dim CommandDueDateTime As String
        Dim DC As New DeviceCommand
        Dim Err As New ErrorObj
        Dim SingleDevice As String

        Dim MasterIdBreak As String()
        Dim DeviceIdBreak As String()
        Dim DeviceEnumerator As Integer
        Dim CardHex As String

        CardHex = ""

        ' An empty card stays empty, and "Card=" is still sent.
        If (Card <> "") Then

            ' IsMatch succeeds if any single letter or digit appears anywhere in Card. "12345"
            ' therefore passes through unchanged, and only text with no letter or digit at all
            ' goes through ConvertToHex.
            If System.Text.RegularExpressions.Regex.IsMatch(Card, "[a-zA-Z0-9]") Then

                CardHex = Card

            Else

                CommonFunctions.ConvertToHex(Card, CardHex)

            End If

        End If

        With DC
            ' The Verify value comes from ddl_Verification, so every employee in one upload gets
            ' the same verification mode.
            .DeviceCommand = "C:UniqueId:DATA USER PIN=" + UserPin + vbTab + "Name=" + UserName + vbTab + "Pri=" + Privilege + vbTab + "Passwd=" + Password + vbTab + "Card=" + CardHex + vbTab + "Grp=" + UserGroup + vbTab + _
                             "Verify=" + ddl_Verification.SelectedValue
        End With

        ' If CDate fails on either date, the exception is raised before the assignment, so the
        ' command gets no Expires field at all and the error is shown. An empty rule is not "0",
        ' so it also takes this path.
        Try
            ' When the rule is "0", only "Expires=0" is appended. Any other rule also adds both
            ' dates, parsed by CDate under the current culture and rewritten as yyyy-MM-dd.
            If DeviceExpiryRule <> "0" Then
                With DC
                    .DeviceCommand = DC.DeviceCommand + vbTab + "Expires=" + DeviceExpiryRule + vbTab + "StartDatetime=" + CDate(DeviceExpiryStartDate).ToString("yyyy-MM-dd") + vbTab + "EndDatetime=" + CDate(DeviceExpiryEndDate).ToString("yyyy-MM-dd")
                End With

            Else

                With DC
                    .DeviceCommand = DC.DeviceCommand + vbTab + "Expires=" + DeviceExpiryRule
                End With
            End If

        Catch ex As Exception
            ShowMessage(ex.Message)
        End Try

        With DC
            ' The trailing line feed ends the command text. Type is set here because the loop
            ' builds Title from it.
            .DeviceCommand = DC.DeviceCommand + vbLf
            .Type = "Add User"
        End With

        ' The due time and the timestamp, to the minute, are fixed once, so every device queued in
        ' this call gets the same values.
        CommandDueDateTime = "1900-01-01"
        CommandDateTime = Now.ToString("yyyy-MM-dd HH:mm")

        ' The three lists are matched by position: entry k of SerialNumber pairs with entry k of
        ' DeviceId and MasterId. Each list needs at least as many entries as SerialNumber.
        DeviceIdBreak = Request.QueryString("DeviceId").Split(",")
        MasterIdBreak = Request.QueryString("MasterId").Split(",")
        DeviceEnumerator = 0

        For Each SingleDevice In Request.QueryString("SerialNumber").Split(",")

            ' Empty serial entries queue nothing, but the index still advances below, which keeps
            ' positions aligned. With SerialNumber "A,,B" and MasterId "0,0,1", device B reads
            ' index 2 and its slaves are queued.
            If SingleDevice <> "" Then
                DC.Title = DC.Type + " " + UserPin

                DeviceManagement.AddDeviceCommand(SingleDevice, DC, CommandDateTime, CommandDueDateTime, Err)

                ' The first failure on a listed device shows the error and stops the method, so
                ' later devices in the list get no command.
                If Err.Message <> "" Then
                    ShowMessage(Err.Message)
                    Exit Sub
                End If

                If MasterIdBreak(DeviceEnumerator).ToString = "1" Then

                    Dim dvSlaves As New DataView
                    Dim ErrDev As New ErrorObj
                    Dim Exp As String = ""

                    ' Slaves are found by the DeviceId at the same position. Each slave gets the
                    ' same command object, Title included. Slave errors go into ErrDev, which is
                    ' not inspected, so they neither stop the loop nor show a message.
                    DeviceManagement.GetSlaveDeviceListByMaster(dvSlaves, DeviceIdBreak(DeviceEnumerator).ToString, ErrDev)

                    For Each drv As DataRowView In dvSlaves

                        Dim SrrNo As String = drv("SerialNumber")
                        DeviceManagement.AddDeviceCommand(SrrNo, DC, CommandDateTime, CommandDueDateTime, ErrDev)

                    Next

                End If

            End If

            DeviceEnumerator += 1

        Next

    End Sub

    ''' <summary>
    ''' Two command texts are built once per fingerprint. The BIODATA form (Type=1) goes to devices
    ''' whose face type is "Android". The "DATA FP" form, with Size set to the template's character
    ''' count, goes to all others.
    ''' </summary>
    Public Sub ExecuteDeviceCommands_AddUserFingerPrint(ByVal UserPin As String, ByVal FID As String, ByVal FingerPrint As String, ByVal Version As String)
        Dim CommandDateTime As String
        Dim CommandDueDateTime As String
        Dim Err As New ErrorObj
        Dim DC As New DeviceCommand
        Dim SingleDevice As String
        Dim DeviceIdBreak As String()

        Dim MasterIdBreak As String()
        Dim DeviceFaceType As String()
        Dim DeviceEnumerator As Integer
        Dim FaceDeviceEnumerator As Integer

        Dim CommnadBfor100UPro As String = ""
        Dim FingerTmpLength As Integer = FingerPrint.Length


        ' MajorVer drops every ".0" from Version, so "10.0" becomes "10".
        CommnadBfor100UPro = "C:UniqueId:DATA UPDATE BIODATA Pin=" & UserPin & vbTab & "No=" & FID & vbTab & "Index=0" & vbTab & "Valid=1" & vbTab & "Duress=0" & vbTab & "Type=1" & vbTab & "MajorVer=" & Version.Replace(".0", "") & vbTab & "MinorVer=0" & vbTab & "Format=0" & vbTab & "Tmp=" & FingerPrint & vbLf


        Dim CommnadBfor100U As String = "C:UniqueId:DATA FP PIN=" & UserPin & vbTab & "FID=" & FID & vbTab & "Valid=1" & vbTab & "Size=" & FingerTmpLength.ToString & vbTab & "TMP=" & FingerPrint & vbLf

        With DC
            .DeviceCommand = CommnadBfor100U
            .Type = "Add User Fingerprint"
        End With


        CommandDueDateTime = "1900-01-01"
        CommandDateTime = Now.ToString("yyyy-MM-dd HH:mm")

        DeviceFaceType = Request.QueryString("DeviceFaceType").Split(",")
        DeviceIdBreak = Request.QueryString("DeviceId").Split(",")
        MasterIdBreak = Request.QueryString("MasterId").Split(",")
        DeviceEnumerator = 0
        FaceDeviceEnumerator = 0

        ' DeviceFaceType is indexed by position like the other lists. FaceDeviceEnumerator starts
        ' and advances together with DeviceEnumerator, so both always point at the same entry.
        For Each SingleDevice In Request.QueryString("SerialNumber").Split(",")

            If SingleDevice <> "" Then

                ' The command object is reused across iterations, so the FP form is restored
                ' first. Without this, an Android device earlier in the list would leave the
                ' BIODATA text for every later device.
                With DC
                    .DeviceCommand = CommnadBfor100U
                    If DeviceFaceType(FaceDeviceEnumerator).ToString = "Android" Then
                        .DeviceCommand = CommnadBfor100UPro
                    End If

                    .Title = "Add User " + UserPin + " Fingerprint " + FID

                End With

                DeviceManagement.AddDeviceCommand(SingleDevice, DC, CommandDateTime, CommandDueDateTime, Err)


                If Err.Message <> "" Then
                    ShowMessage(Err.Message)
                    Exit Sub
                End If

                If MasterIdBreak(DeviceEnumerator).ToString = "1" Then

                    Dim dvSlaves As New DataView
                    Dim ErrDev As New ErrorObj
                    Dim Exp As String = ""

                    DeviceManagement.GetSlaveDeviceListByMaster(dvSlaves, DeviceIdBreak(DeviceEnumerator).ToString, ErrDev)

                    For Each drv As DataRowView In dvSlaves

                        ' Each slave picks its form from its own FaceDeviceType column, not from
                        ' the master's. The reset keeps one Android slave from changing what the
                        ' next slave receives.
                        With DC
                            .DeviceCommand = CommnadBfor100U
                        End With

                        Dim SrrNo As String = drv("SerialNumber")

                        If drv("FaceDeviceType") = "Android" Then
                            With DC
                                .DeviceCommand = CommnadBfor100UPro
                            End With
                        End If

                        DeviceManagement.AddDeviceCommand(SrrNo, DC, CommandDateTime, CommandDueDateTime, ErrDev)

                    Next

                End If
            End If

            DeviceEnumerator = DeviceEnumerator + 1
            FaceDeviceEnumerator += 1


        Next


    End Sub

    ''' <summary>
    ''' Queues a user photo command. When DBTypeCode is "123", the text stops at "Content=" and the
    ''' photo travels in DeviceFaceBio with DeviceFaceBioId "121". Otherwise the photo is appended
    ''' inline and ended with a line feed. In both cases SIZE is the character length of the Base64
    ''' text.
    ''' </summary>
    Public Sub ExecuteDeviceCommands_AddUserPic(ByVal UserPin As String, ByVal BioPhotoContent As String)
        Dim CommandDateTime As String
        Dim CommandDueDateTime As String
        Dim Err As New ErrorObj
        Dim DC As New DeviceCommand
        Dim SingleDevice As String

        Dim MasterIdBreak As String()
        Dim DeviceIdBreak As String()
        Dim DeviceEnumerator As Integer

        If DatabaseConnection.DBTypeCode = "123" Then

            With DC
                .DeviceCommand = "C:UniqueId:DATA UPDATE USERPIC PIN=" + UserPin + vbTab + "FileName=" + UserPin + ".jpg" + vbTab + "SIZE=" + BioPhotoContent.Length.ToString + vbTab + "Content="
                .DeviceFaceBio = BioPhotoContent
                .DeviceFaceBioId = "121"
                .Type = "Add User Pic"

            End With

        Else

            With DC
                .DeviceCommand = "C:UniqueId:DATA UPDATE USERPIC PIN=" + UserPin + vbTab + "FileName=" + UserPin + ".jpg" + vbTab + "SIZE=" + BioPhotoContent.Length.ToString + vbTab + "Content=" + BioPhotoContent + vbLf
                .Type = "Add User Pic"

            End With

        End If

        CommandDueDateTime = "1900-01-01"
        CommandDateTime = Now.ToString("yyyy-MM-dd HH:mm")

        DeviceIdBreak = Request.QueryString("DeviceId").Split(",")
        MasterIdBreak = Request.QueryString("MasterId").Split(",")
        DeviceEnumerator = 0

        For Each SingleDevice In Request.QueryString("SerialNumber").Split(",")

            If SingleDevice <> "" Then

                DC.Title = DC.Type + " " + UserPin

                DeviceManagement.AddDeviceCommand(SingleDevice, DC, CommandDateTime, CommandDueDateTime, Err)

                If Err.Message <> "" Then
                    ShowMessage(Err.Message)
                    Exit Sub
                End If

                If MasterIdBreak(DeviceEnumerator).ToString = "1" Then

                    Dim dvSlaves As New DataView
                    Dim ErrDev As New ErrorObj
                    Dim Exp As String = ""

                    DeviceManagement.GetSlaveDeviceListByMaster(dvSlaves, DeviceIdBreak(DeviceEnumerator).ToString, ErrDev)

                    For Each drv As DataRowView In dvSlaves

                        Dim SrrNo As String = drv("SerialNumber")

                        DeviceManagement.AddDeviceCommand(SrrNo, DC, CommandDateTime, CommandDueDateTime, ErrDev)

                    Next

                End If

            End If

            DeviceEnumerator += 1

        Next

    End Sub

    ''' <summary>
    ''' Sends a face entry by FID. FID "121" becomes a BIOPHOTO command and goes only to devices
    ''' typed "Android" or "FaceTMP". Any other FID is sent as an UPDATE FACE template, and only to
    ''' devices that are not "Android" and whose type does not contain "FaceTMP".
    ''' </summary>
    Public Sub ExecuteDeviceCommands_AddUserFace(ByVal UserPin As String, ByVal FID As String, ByVal Face As String)
        Dim CommandDateTime As String
        Dim CommandDueDateTime As String
        Dim Err As New ErrorObj
        Dim DC As New DeviceCommand
        Dim SingleDevice As String
        Dim DeviceIdBreak As String()

        Dim MasterIdBreak As String()
        Dim DeviceFaceType As String()
        Dim DeviceEnumerator As Integer
        Dim FaceDeviceEnumerator As Integer

        ' DeviceFaceBioId starts at "0". The "121" branch changes it, along with DeviceFaceBio,
        ' and because the object is shared those values stay for later devices in the loop.
        DC.DeviceFaceBioId = "0"


        With DC
            .DeviceCommand = "C:UniqueId:DATA UPDATE FACE PIN=" + UserPin + vbTab + "FID=" + FID + vbTab + "SIZE=1648" + vbTab + "Valid=1" + vbTab + "TMP=" + Face + vbLf
            .Type = "Add User Face"
        End With

        CommandDueDateTime = "1900-01-01"
        CommandDateTime = Now.ToString("yyyy-MM-dd HH:mm")

        DeviceFaceType = Request.QueryString("DeviceFaceType").Split(",")

        FaceDeviceEnumerator = 0


        DeviceIdBreak = Request.QueryString("DeviceId").Split(",")
        MasterIdBreak = Request.QueryString("MasterId").Split(",")
        DeviceEnumerator = 0

        For Each SingleDevice In Request.QueryString("SerialNumber").Split(",")
            If SingleDevice <> "" Then


                ' For the photo FID the template command is replaced per device. When DBTypeCode
                ' is "123", the content is not inlined; Face is carried in DeviceFaceBio, which is
                ' set below.
                If FID = "121" Then
                    If DatabaseConnection.DBTypeCode = "123" Then

                        With DC
                            .DeviceCommand = "C:UniqueId:DATA UPDATE BIOPHOTO PIN=" + UserPin + vbTab + "FileName=" + UserPin + ".jpg" + vbTab + "Type=2" + vbTab + "SIZE=309520" + vbTab + "Content="
                        End With


                    Else

                        With DC
                            .DeviceCommand = "C:UniqueId:DATA UPDATE BIOPHOTO PIN=" + UserPin + vbTab + "FileName=" + UserPin + ".jpg" + vbTab + "Type=2" + vbTab + "SIZE=309520" + vbTab + "Content=" + Face + vbLf

                        End With

                    End If


                    ' The device type gates queuing for both the master and its slaves. A device
                    ' of another type gets nothing, and its slaves are not looked up.
                    If DeviceFaceType(FaceDeviceEnumerator).ToString = "Android" Or DeviceFaceType(FaceDeviceEnumerator).ToString = "FaceTMP" Then

                        With DC
                            .Title = "Add User " + UserPin + " Face " + FID
                            .DeviceFaceBio = Face
                            .DeviceFaceBioId = "121"
                        End With

                        DeviceManagement.AddDeviceCommand(SingleDevice, DC, CommandDateTime, CommandDueDateTime, Err)

                        If Err.Message <> "" Then
                            ShowMessage(Err.Message)
                            Exit Sub
                        End If

                        If MasterIdBreak(DeviceEnumerator).ToString = "1" Then

                            Dim dvSlaves As New DataView
                            Dim ErrDev As New ErrorObj
                            Dim Exp As String = ""

                            DeviceManagement.GetSlaveDeviceListByMaster(dvSlaves, DeviceIdBreak(DeviceEnumerator).ToString, ErrDev)

                            For Each drv As DataRowView In dvSlaves

                                Dim SrrNo As String = drv("SerialNumber")


                                ' Slaves are filtered by their own FaceDeviceType, so a master of
                                ' a matching type can still skip slaves of another type.
                                If drv("FaceDeviceType") = "Android" Or drv("FaceDeviceType") = "FaceTMP" Then
                                    DeviceManagement.AddDeviceCommand(SrrNo, DC, CommandDateTime, CommandDueDateTime, ErrDev)
                                End If

                            Next

                        End If

                    End If
                Else

                    ' This test is the complement of the photo branch's test. A plain face
                    ' template therefore never goes to Android devices or to types containing
                    ' "FaceTMP".
                    If DeviceFaceType(FaceDeviceEnumerator).ToString <> "Android" And DeviceFaceType(FaceDeviceEnumerator).ToString.Contains("FaceTMP") = False Then

                        With DC
                            .Title = "Add User " + UserPin + " Face " + FID
                        End With

                        DeviceManagement.AddDeviceCommand(SingleDevice, DC, CommandDateTime, CommandDueDateTime, Err)

                        If Err.Message <> "" Then
                            ShowMessage(Err.Message)
                            Exit Sub
                        End If

                        If MasterIdBreak(DeviceEnumerator).ToString = "1" Then

                            Dim dvSlaves As New DataView
                            Dim ErrDev As New ErrorObj
                            Dim Exp As String = ""

                            DeviceManagement.GetSlaveDeviceListByMaster(dvSlaves, DeviceIdBreak(DeviceEnumerator).ToString, ErrDev)

                            For Each drv As DataRowView In dvSlaves

                                Dim SrrNo As String = drv("SerialNumber")


                                If drv("FaceDeviceType") <> "Android" And drv("FaceDeviceType").Contains("FaceTMP") = False Then

                                    DeviceManagement.AddDeviceCommand(SrrNo, DC, CommandDateTime, CommandDueDateTime, ErrDev)

                                End If


                            Next

                        End If

                    End If
                End If


            End If

            DeviceEnumerator = DeviceEnumerator + 1
            FaceDeviceEnumerator += 1


        Next


    End Sub
    ''' <summary>
    ''' Queues one palm template as a BIODATA command (Type=8, No=0, Index=PalmID) to every listed
    ''' device and to every slave of a master. No device-type check is made.
    ''' </summary>
    Public Sub ExecuteDeviceCommands_AddUserPalm(ByVal UserPin As String, ByVal PalmID As String, ByVal Palm As String, ByVal Version As String)
        Dim CommandDateTime As String
        Dim CommandDueDateTime As String
        Dim Err As New ErrorObj
        Dim DC As New DeviceCommand
        Dim SingleDevice As String

        Dim MasterIdBreak As String()
        Dim DeviceIdBreak As String()
        Dim DeviceEnumerator As Integer

        With DC
            ' As with fingerprints, "10.0" becomes MajorVer "10".
            .DeviceCommand = "C:UniqueId:DATA UPDATE BIODATA Pin=" + UserPin + vbTab + "No=0" + vbTab + "Index=" + PalmID + vbTab + "Valid=1" + vbTab + "Duress=0" + vbTab + "Type=8" + vbTab + "MajorVer=" + _
                             Version.Replace(".0", "") + vbTab + "MinorVer=0" + vbTab + "Format=0" + vbTab + "Tmp=" + Palm + vbLf
            .Type = "Add User Palm"
        End With

        CommandDueDateTime = "1900-01-01"
        CommandDateTime = Now.ToString("yyyy-MM-dd HH:mm")

        DeviceIdBreak = Request.QueryString("DeviceId").Split(",")
        MasterIdBreak = Request.QueryString("MasterId").Split(",")
        DeviceEnumerator = 0

        For Each SingleDevice In Request.QueryString("SerialNumber").Split(",")

            If SingleDevice <> "" Then

                DC.Title = "Add User " + UserPin + " Palm " + PalmID

                DeviceManagement.AddDeviceCommand(SingleDevice, DC, CommandDateTime, CommandDueDateTime, Err)


                If Err.Message <> "" Then
                    ShowMessage(Err.Message)
                    Exit Sub
                End If

                If MasterIdBreak(DeviceEnumerator).ToString = "1" Then

                    Dim dvSlaves As New DataView
                    Dim ErrDev As New ErrorObj
                    Dim Exp As String = ""

                    DeviceManagement.GetSlaveDeviceListByMaster(dvSlaves, DeviceIdBreak(DeviceEnumerator).ToString, ErrDev)

                    For Each drv As DataRowView In dvSlaves

                        Dim SrrNo As String = drv("SerialNumber")

                        DeviceManagement.AddDeviceCommand(SrrNo, DC, CommandDateTime, CommandDueDateTime, ErrDev)

                    Next

                End If
            End If

            DeviceEnumerator += 1

        Next

    End Sub
    ''' <summary>
    ''' Collects the integer EmployeeId of each selected grid row into a comma list and adds a
    ''' BioType clause for the checked template types. Selected ids 5 and 9 with Fingerprint and
    ''' Face checked give " EmployeeId in (5,9) and BioType in ('Fingerprint','Face')".
    ''' </summary>
    Protected Sub btn_Upload_Click(sender As Object, e As System.EventArgs) Handles btn_Upload.Click
        Dim i As Integer = 0
        Dim j As Integer = 0
        Dim sSelectedItemCodes As String = ""


        If Dg_Employees.SelectedRecords Is Nothing = False Then

            For Each drSelectedData As Hashtable In Dg_Employees.SelectedRecords
                Dim SelectedEmployeeId As Integer
                ' Only ids that parse as integers enter the list, so the IN clause holds only
                ' digits and commas. Rows with other ids are left out of it.
                If Integer.TryParse(drSelectedData("EmployeeId").ToString(), SelectedEmployeeId) Then
                    sSelectedItemCodes = sSelectedItemCodes & SelectedEmployeeId.ToString() & ","
                End If
                j += 1
            Next

            If (sSelectedItemCodes <> "") Then
                ' Removing from the last comma drops the trailing separator, so "5,9," becomes
                ' "5,9".
                sSelectedItemCodes = sSelectedItemCodes.Remove(sSelectedItemCodes.LastIndexOf(","))

                sSelectedItemCodes = " EmployeeId in (" & sSelectedItemCodes & ")"

                ' The BioType clause names every checked template type. The per-type loops in
                ' UploadUsers then filter the loaded rows again by their own BioType.
                If chk_FingerPrints.Checked = True Then

                    sSelectedItemCodes = sSelectedItemCodes + " and BioType in ('Fingerprint'" + If(chk_Palms.Checked, ",'Palm'", "") + If(chk_Face.Checked, ",'Face'", "") + ")"


                ElseIf chk_Palms.Checked = True Then

                    sSelectedItemCodes = sSelectedItemCodes + " and BioType in ('Palm'" + If(chk_Face.Checked, ",'Face'", "") + ")"

                ElseIf chk_Face.Checked = True Then

                    sSelectedItemCodes = sSelectedItemCodes + " and BioType = 'Face'"

                End If

            End If

            ' If no id parsed, the filter is still "" and is passed on as it is.
            UploadUsers(sSelectedItemCodes)


        End If
    End Sub

    ''' <summary>
    ''' Loads the template rows once for the whole selection. For each selected grid record it then
    ''' queues the user command, the optional photo, and the fingerprint, palm and face templates in
    ''' that order, each narrowed by RowFilter to the employee and type.
    ''' </summary>
    Public Sub UploadUsers(ByVal FilterExpression As String)

        Dim i As Integer
        Dim dvSelectedEmployees As New DataView
        Dim Err As New ErrorObj
        Dim EmployeeCount As Integer

        EmployeeCount = 0
        Dim EmpId As Integer

        Dim TotalFC As Integer = 0
        i = 0


        ' The load runs only when at least one template box is checked. Otherwise the view has no
        ' Table, and the template section below is skipped.
        If chk_FingerPrints.Checked = True Or chk_Palms.Checked = True Or chk_Face.Checked = True Then EmployeeManagement.GetEmployeeBioWithFilterExperession(dvSelectedEmployees, FilterExpression, Err)
        If Err.Message <> "" Then
            ShowMessage(Err.Message)
            Exit Sub
        End If


        EmpId = 0


        If Dg_Employees.SelectedRecords Is Nothing = False Then

            While i < Dg_Employees.SelectedRecords.Count


                Dim ht As Hashtable = DirectCast(Dg_Employees.SelectedRecords(i), Hashtable)

                Dim UserPin As String = ""
                Dim UserName As String = ""
                Dim Password As String = ""
                Dim Card As String = ""
                Dim UserType As String = "0"
                Dim UserGroup As String = ""
                Dim FaceContent As String = ""
                Dim DeviceExpiryRule As String = ""
                Dim DeviceExpiryStartDate As String = ""
                Dim DeviceExpiryEndDate As String = ""

                UserPin = ht("EmployeeCodeInDevice")
                UserName = ht("EmployeeName")
                Password = ht("DevicePassword")
                UserGroup = ht("EmployeeDeviceGroup")
                Card = ht("EmployeeRFIDNumber")
                EmpId = ht("EmployeeId")
                DeviceExpiryRule = ht("DeviceExpiryRule")
                DeviceExpiryStartDate = ht("DeviceExpiryStartDate")
                DeviceExpiryEndDate = ht("DeviceExpiryEndDate")
                Dim EmployeePic As String = ""
                ' The photo source must match PopulateDatagrid: under DBTypeCode "123" the Base64
                ' BIOPhoto2 column is used, otherwise BIOPhoto1.
                If DatabaseConnection.DBTypeCode = "123" Then
                    EmployeePic = ht("BIOPhoto2")
                    FaceContent = EmployeePic.Trim
                Else
                    EmployeePic = ht("BIOPhoto1")
                    FaceContent = EmployeePic.Trim
                End If


                Try


                    ' If reading this entry throws, UserType keeps "0", which is sent as Pri=0.
                    UserType = ht("C7")
                Catch ex As Exception

                End Try

                ' Clearing these fields when their boxes are unchecked still sends empty Passwd
                ' and Card fields in the user command.
                If chk_Password.Checked = False Then
                    Password = ""
                End If

                If chk_Card.Checked = False Then
                    Card = ""
                End If

                ' The user command is queued before this employee's photo and templates.
                ExecuteDeviceCommands_AddUser(Trim(UserPin), Trim(UserName), Trim(UserType), Trim(Password), Trim(Card), Trim(UserGroup), Trim(DeviceExpiryRule), Trim(DeviceExpiryStartDate), Trim(DeviceExpiryEndDate))

                If chk_UserPic.Checked = True Then
                    If FaceContent <> "" Then
                        ExecuteDeviceCommands_AddUserPic(Trim(UserPin), FaceContent)
                    End If
                End If

                Dim dvEmpBio As New DataView
                ' dvEmpBio points to the same DataView object, not a copy. The reassignment in the
                ' face step therefore yields this same view again, and its RowFilter is simply
                ' replaced.
                dvEmpBio = dvSelectedEmployees


                If dvSelectedEmployees.Table Is Nothing = False Then

                    If chk_FingerPrints.Checked = True Then

                        ' Each step sets a fresh RowFilter for the employee and type, so a filter
                        ' left by the previous step does not limit the next one.
                        dvSelectedEmployees.RowFilter = " EmployeeId=" & EmpId & " and BioType='Fingerprint' "

                        For Each drv As DataRowView In dvSelectedEmployees
                            Dim FId As String = ""
                            Dim FingerPrint_ As String = ""
                            Dim FigerPrintVersion As String = ""
                            FId = drv("BioId")
                            FingerPrint_ = drv("Bio")
                            FigerPrintVersion = drv("BioVersion")
                            ExecuteDeviceCommands_AddUserFingerPrint(Trim(UserPin), FId, FingerPrint_, FigerPrintVersion)
                        Next


                    End If


                    If chk_Palms.Checked = True Then

                        dvSelectedEmployees.RowFilter = " EmployeeId=" & EmpId & " and BioType='Palm' "

                        For Each drv As DataRowView In dvSelectedEmployees

                            Dim PId As String = ""
                            Dim Palm_ As String = ""
                            Dim PalmVersion As String = ""
                            PId = drv("BioId")
                            Palm_ = drv("Bio")

                            PalmVersion = drv("BioVersion")

                            ExecuteDeviceCommands_AddUserPalm(Trim(UserPin), PId, Palm_, PalmVersion)

                        Next

                    End If


                    If chk_Face.Checked = True Then

                        dvSelectedEmployees = New DataView
                        dvSelectedEmployees = dvEmpBio

                        dvSelectedEmployees.RowFilter = " EmployeeId=" & EmpId & " and BioType='Face' "
                        ' Face rows are queued in BioId order.
                        dvSelectedEmployees.Sort = "BioId"

                        For Each drv As DataRowView In dvSelectedEmployees
                            Dim FId As String
                            Dim FaceContent1 As String = ""
                            Dim FaceContent2 As String = ""
                            Dim FaceContentSeason As String = ""

                            ' If either part fails to read, the combined text stays "". For
                            ' example, when FaceBio2 throws, FaceContentSeason remains empty even
                            ' though FaceContent1 was read.
                            Try
                                FaceContent1 = drv("FaceBio1")
                                FaceContent2 = drv("FaceBio2")

                                FaceContentSeason = FaceContent1 + FaceContent2


                            Catch ex As Exception

                            End Try

                            Dim strFace As String

                            ' Under DBTypeCode "123" the face comes from the two concatenated
                            ' parts; otherwise it comes from the Bio column. Either way it is
                            ' decrypted before it is sent.
                            If DatabaseConnection.DBTypeCode = "123" Then
                                strFace = Encryption64.Decrypt(FaceContentSeason, "YOUR_ENCRYPTION_KEY")
                            Else
                                strFace = Encryption64.Decrypt(drv("Bio"), "YOUR_ENCRYPTION_KEY")
                            End If

                            FId = ""
                            FId = drv("BioId")

                            ExecuteDeviceCommands_AddUserFace(Trim(UserPin), FId, strFace)

                        Next


                    End If


                End If

                i += 1
            End While

            ' This success alert uses the same script key as any earlier error alert. An error
            ' already registered in this request is therefore the one that appears.
            ShowMessage("Command Added Successfully.")

        End If

    End Sub

    ''' <summary>
    ''' JavaScriptStringEncode escapes quotes and line breaks so the message fits inside the
    ''' single-quoted alert literal. With the fixed key "regJSval", only the first message
    ''' registered in a request is emitted.
    ''' </summary>
    Public Sub ShowMessage(ByVal Msg As String)
        Dim strScript As String = "<script language=JavaScript> alert('" + HttpUtility.JavaScriptStringEncode(Msg) + "'); </script>"
        Me.Page.RegisterStartupScript("regJSval", strScript)
    End Sub

    ''' <summary>
    ''' Rebinds the grid so the list follows the new state of Chk_ListEmpWithBioDetails, which
    ''' PopulateDatagrid passes to the employee query.
    ''' </summary>
    Protected Sub Chk_ListEmpWithBioDetails_CheckedChanged(sender As Object, e As EventArgs) Handles Chk_ListEmpWithBioDetails.CheckedChanged

        PopulateDatagrid()

    End Sub
End Class
