' Lets a signed-in user pick unlinked devices and attach them as slaves of the device given in the
' query string, then queues commands that copy that device's employees onto each new slave.
' Page_Load checks the session token against its cookie, keeps the query values in hidden fields,
' and lists candidate devices on every load. On the button click, AddDevice links each selected
' device, fetches the employees stored under the page's device and passes each one to
' AddEmployeeToDevice. AddEmployeeToDevice loads the employee's details and biometric rows, and
' the ExecuteDeviceCommands_ methods turn them into tab-separated command text queued per device
' serial number. Queueing failures come back as exceptions and are shown as a message on the page.
Imports System
Imports System.Data
Imports System.Collections
Imports System.Web.Security

Partial Class Manage_AddSlaveDevices
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Runs on every request, including the postback of the add button, so the grid is rebound here
    ''' before btn_AddDevice_Click reads the selection.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The session and cookie tokens must both exist and match exactly; otherwise the request
        ' goes to LogOut.aspx, and Response.Redirect ends the response there.
        If Session("AuthToken") IsNot Nothing AndAlso Request.Cookies("AuthToken") IsNot Nothing Then
            If Not Session("AuthToken").ToString().Equals(Request.Cookies("AuthToken").Value) Then
                Response.Redirect("~/LogOut.aspx")
            End If
        Else
            Response.Redirect("~/LogOut.aspx")
        End If
        If (Session("LoginUser") Is Nothing) Then
            ' Navigates the parent window rather than this page, so the whole outer page returns
            ' to Default.aspx when the login user has gone from the session.
            Response.Write("<script type='text/javascript'>window.parent.location.href='../Default.aspx'</script>")
            Exit Sub
        End If

        ' DeviceSName and DeviceId must both be in the query string on first load, since ToString
        ' is called on them directly. They are kept in hidden fields so later postbacks still know
        ' the target device, and only the label copy is HTML-encoded.
        If (Not Page.IsPostBack) Then


            lbl_DeviceName.Text = Server.HtmlEncode(Request.QueryString("DeviceSName").ToString())
            hdn_DeviceSName.Value = Request.QueryString("DeviceSName").ToString()
            hdn_DeviceId.Value = Request.QueryString("DeviceId").ToString()
        End If
        PopulateDataGrid()
    End Sub

    ''' <summary>
    ''' Fills the selectable grid. On a null table or any library error it returns without binding,
    ''' so the grid keeps whatever it showed before.
    ''' </summary>
    Sub PopulateDataGrid()
        Dim DataViewDevice As New DataView
        Dim ObjError As New eBioServerLibrary.Data.Common.ErrorObj
        Dim strWhereCondition As String
        ' Only devices with MasterId 0 are offered, and those named Mobile are left out.
        strWhereCondition = " MasterId=0 and DeviceSName Not in ('Mobile') "
        eBioServerLibrary.Manage.DeviceManagement.GetDeviceDetails(DataViewDevice, ObjError, "DeviceSName", strWhereCondition)

        If DataViewDevice.Table IsNot Nothing Then
            ' Gives the upper-case columns from the library the mixed-case names used for the grid
            ' and for the DeviceId key that AddDevice reads from the selected records.
            DataViewDevice.Table.Columns("LASTPING").ColumnName = "LastPing"
            DataViewDevice.Table.Columns("DEVICEID").ColumnName = "DeviceId"
        Else
            Exit Sub
        End If

        If ObjError.Message <> "" Then
            Exit Sub
        Else
            DataViewDevice.Table.Columns("DEVICEID").ColumnName = "DeviceId"
            DataViewDevice.Table.Columns("DEVICESNAME").ColumnName = "DeviceSName"
            DataViewDevice.Table.Columns("SERIALNUMBER").ColumnName = "SerialNumber"
            Dg_Employees.DataSource = DataViewDevice
            Dg_Employees.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' For each selected device it first links the device, then queues every employee of the page's
    ''' device onto it. With two devices selected and three employees, that makes two link calls,
    ''' two employee fetches and six AddEmployeeToDevice calls. The loop stops at the first reported
    ''' error.
    ''' </summary>
    Sub AddDevice()
        Dim ObjError As New eBioServerLibrary.Data.Common.ErrorObj
        Dim al As New ArrayList
        Dim i As Integer
        If Dg_Employees.SelectedRecords IsNot Nothing Then
            ' Each selected record is a Hashtable keyed by column name, and only its DeviceId is
            ' kept.
            For Each entry As Hashtable In Dg_Employees.SelectedRecords
                al.Add(entry("DeviceId"))
            Next
        End If
        ' With nothing selected, no link is attempted and only the prompt is shown.
        If al.Count = 0 Then
            lbl_Message.Text = "Please Select Atleast One Device. "
            Exit Sub
        End If
        For i = 0 To al.Count - 1
            ' The selected device goes first and the page's device second.
            eBioServerLibrary.Manage.DeviceManagement.AddSlaveDevices(al(i), hdn_DeviceId.Value.ToString(), ObjError)
            If ObjError.Message <> "" Then Exit For

            Dim Dv_Employee As New DataView
            Dim strEmployees As String
            Dim objEmployee As eBioServerLibrary.Data.Master.Employee
            Dim drvEmployee As DataRowView
            ' A fresh error object is used for the employee fetch and the adds that follow it.
            ObjError = New eBioServerLibrary.Data.Common.ErrorObj
            strEmployees = ""
            ' The employee list is looked up by the page's device id, not by the selected one, so
            ' each new slave receives the page device's employees.
            eBioServerLibrary.Manage.DeviceManagement.GetEmployeesByMasterId(Dv_Employee, hdn_DeviceId.Value.ToString(), ObjError)
            For Each drvEmployee In Dv_Employee
                objEmployee = New eBioServerLibrary.Data.Master.Employee
                objEmployee.EmployeeId = drvEmployee("EmployeeId")
                objEmployee.EmployeeName = drvEmployee("EmployeeName")
                objEmployee.EmployeeCode = drvEmployee("EmployeeCode")
                objEmployee.DeviceCode = drvEmployee("EmployeeCodeInDevice")
                ' A null privilege becomes an empty string rather than failing the assignment.
                objEmployee.Privilege = IIf(IsDBNull(drvEmployee("C7")), "", drvEmployee("C7"))
                ' Optional card, password and group values are copied only when present, so null
                ' columns leave the Employee defaults in place.
                If (Not (IsDBNull(drvEmployee("EmployeeRFIDNumber")) Or drvEmployee("EmployeeRFIDNumber") Is Nothing)) Then
                    objEmployee.EmployeeRFIDNumber = drvEmployee("EmployeeRFIDNumber")
                End If
                If (Not (IsDBNull(drvEmployee("EmployeeDevicePassword")) Or drvEmployee("EmployeeDevicePassword") Is Nothing)) Then
                    objEmployee.EmployeeDevicePassword = drvEmployee("EmployeeDevicePassword")
                End If
                If (Not (IsDBNull(drvEmployee("EmployeeDeviceGroup")) Or drvEmployee("EmployeeDeviceGroup") Is Nothing)) Then
                    objEmployee.EmployeeDeviceGroup = drvEmployee("EmployeeDeviceGroup")
                End If
                AddEmployeeToDevice(objEmployee, al(i), ObjError)
            Next
            If ObjError.Message <> "" Then Exit For
        Next
        ' The error link and label are turned on only when an error message exists, and the text
        ' turns blue only on success.
        If ObjError.Message <> "" Then
            lnk_DisplayError.Enabled = True
            lbl_DisplayError.Text = ObjError.Message
            lbl_Message.Text = "Error while adding slave devices.You can see by click on Display Error"
        Else
            lnk_DisplayError.Enabled = False
            lbl_Message.ForeColor = Drawing.Color.Blue
            lbl_Message.Text = "Slave device added successfully. "
        End If
        ' Clearing the selection lets the rebind in btn_AddDevice_Click show no rows as selected.
        Dg_Employees.SelectedRecords = Nothing

    End Sub

    ''' <summary>
    ''' Commands are queued per device row in this order: the user record first, then all
    ''' fingerprints, then all faces. A failure is reported in objAddError.
    ''' </summary>
    Sub AddEmployeeToDevice(ByVal objEmployee As eBioServerLibrary.Data.Master.Employee, ByVal DeviceId As Integer, ByVal objAddError As eBioServerLibrary.Data.Common.ErrorObj)
        Dim strDeviceCode As String = ""
        Dim strName As String = ""
        Dim Card As String = ""
        Dim Password As String = ""
        Dim Group As String = ""
        Dim EmployeeId As Integer
        ' The privilege starts as "0" and is replaced by whatever objEmployee holds.
        Dim Privilege As String = "0"
        Dim strDeviceExpiryRule As String = ""
        Dim strDeviceExpiryStartDate As String = ""
        Dim strDeviceExpiryEndDate As String = ""

        Dim ObjError As New eBioServerLibrary.Data.Common.ErrorObj
        ' AddDevice has already partly filled this object from the employee row. The expiry fields
        ' read below are not copied there, so their values come from objEmployee as it stands
        ' after this call.
        eBioServerLibrary.Manage.EmployeeManagement.GetEmployeeDetailsById(objEmployee, ObjError)
        Dim Dv_Biodetails As New DataView
        ' All biometric rows for this employee are fetched once and then reused for every device
        ' row.
        eBioServerLibrary.Manage.EmployeeManagement.GetEmployeeBioWithFilterExperession(Dv_Biodetails, " EmployeeId=" & objEmployee.EmployeeId & " ", ObjError)
        strDeviceCode = objEmployee.DeviceCode
        strName = objEmployee.EmployeeName
        Password = objEmployee.EmployeeDevicePassword
        Group = objEmployee.EmployeeDeviceGroup
        Card = objEmployee.EmployeeRFIDNumber
        EmployeeId = objEmployee.EmployeeId
        strDeviceExpiryRule = objEmployee.DeviceExpiryRule
        strDeviceExpiryStartDate = objEmployee.DeviceExpirySartDate
        strDeviceExpiryEndDate = objEmployee.DeviceExpiryEndDate
        Try
            Privilege = objEmployee.Privilege
        Catch ex As Exception
        End Try
        'Device Dataview
        Dim Dv_Device As New DataView
        ' The device is looked up by id to get its serial number, master id and FaceDeviceType,
        ' which decide both where commands are queued and which command format is used.
        eBioServerLibrary.Manage.DeviceManagement.GetDeviceDetails(Dv_Device, ObjError, "", " DeviceId=" & DeviceId & " ")
        ' An exception anywhere in this block stops the remaining commands for this employee, and
        ' its message is reported.
        Try
            ObjError = New eBioServerLibrary.Data.Common.ErrorObj
            For Each DrvDevice As DataRowView In Dv_Device
                Dim drDevice As DataRow = DrvDevice.Row
                Dim SerialNumber As String = ""
                Dim MasterId As String = ""
                Dim deviceFaceType As String = ""
                SerialNumber = drDevice("SerialNumber").ToString()
                MasterId = drDevice("MasterId").ToString()
                deviceFaceType = drDevice("FaceDeviceType").ToString()

                ' Values are trimmed before they go into the tab-separated command, so stray
                ' spaces never reach the device fields.
                ExecuteDeviceCommands_AddUser(Trim(strDeviceCode), Trim(strName), Trim(Privilege), Trim(Password), Trim(Card), Trim(Group), SerialNumber, DeviceId, MasterId, Trim(strDeviceExpiryRule), Trim(strDeviceExpiryStartDate), Trim(strDeviceExpiryEndDate))
                If Dv_Biodetails.Table IsNot Nothing Then
                    Dv_Biodetails.RowFilter = " EmployeeId=" & EmployeeId & ""
                    For Each drvBio As DataRowView In Dv_Biodetails
                        ' Only rows whose BioType is exactly "Fingerprint" are sent here, and any
                        ' other type is skipped in this pass.
                        If drvBio("BioType") = "Fingerprint" Then
                            Dim Biodata As String = ""
                            Dim Biotmp As String = ""
                            Dim Version1 As String = ""
                            Biodata = drvBio("BioId")
                            Biotmp = drvBio("Bio")
                            Version1 = drvBio("BioVersion")
                            ExecuteDeviceCommands_AddUserFingerPrint(Trim(strDeviceCode), Biodata, Biotmp, SerialNumber, DeviceId, MasterId, Version1, deviceFaceType)
                        End If
                    Next
                    Try
                        For Each drvBio As DataRowView In Dv_Biodetails
                            ' Face rows are handled in a separate pass after every fingerprint. A
                            ' failure in this pass is caught by the inner handler below, so the
                            ' loop still moves on to the next device row.
                            If drvBio("BioType") = "Face" Then
                                Dim Biodata As String = ""
                                Dim Face1 As String = ""
                                Dim Face2 As String = ""
                                ' A missing or null FaceBio column is ignored here, leaving
                                ' Biodata as far as it got before the error.
                                Try
                                    Face1 = drvBio("FaceBio1")
                                    Face2 = drvBio("FaceBio2")
                                    Biodata = Face1 + Face2
                                Catch ex As Exception
                                End Try
                                Dim Biotmp As String
                                ' When DBTypeCode is "123" the face comes from the two joined
                                ' FaceBio columns; otherwise it comes from the Bio column. Either
                                ' way it is decrypted before being queued.
                                If eBioServerLibrary.DatabaseConnection.DBTypeCode = "123" Then
                                    Biotmp = eBioServerLibrary.Utilities.Encryption64.Decrypt(Biodata, "YOUR_ENCRYPTION_KEY")
                                Else
                                    Biotmp = eBioServerLibrary.Utilities.Encryption64.Decrypt(drvBio("Bio"), "YOUR_ENCRYPTION_KEY")
                                End If

                                Dim Biodata1 As String = ""
                                Dim Biotmp1 As String = ""
                                Biodata1 = drvBio("BioId")
                                Biotmp1 = Biotmp
                                ExecuteDeviceCommands_AddUserFace(Trim(strDeviceCode), Biodata1, Biotmp, SerialNumber, DeviceId, MasterId, deviceFaceType)
                            End If
                        Next
                    Catch ex As Exception
                        ' The message is written into the caller's error object, since the local
                        ' ObjError is never returned.
                        objAddError.Message = ex.Message
                    End Try
                End If
            Next
        Catch ex As Exception
            objAddError.Message = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Builds one DATA USER line of tab-separated key=value fields ending in a line feed, and
    ''' queues it for the device with this serial number. An empty serial number queues nothing and
    ''' raises no error.
    ''' </summary>
    Sub ExecuteDeviceCommands_AddUser(ByVal UserPin As String, ByVal UserName As String, ByVal Privilege As String, ByVal Password As String, ByVal Card As String, ByVal UserGroup As String, ByVal SerialNumber As String, ByVal DeviceId As String, ByVal MasterId As String, ByVal DeviceExpiryRule As String, ByVal DeviceExpiryStartDate As String, ByVal DeviceExpiryEndDate As String)
        Dim OperatationBy As String
        Dim RequestOn As String
        Dim Cmd1 As eBioServerLibrary.Data.Master.DeviceCommand
        Dim ObjError As New eBioServerLibrary.Data.Common.ErrorObj
        Cmd1 = New eBioServerLibrary.Data.Master.DeviceCommand()
        Dim strHexa As String = ""
        If Card <> "" Then
            ' The pattern is unanchored, so any card with at least one letter or digit, such as
            ' "12345", is sent as is. Only a card with neither, such as "---", goes through
            ' ConvertToHex.
            If Text.RegularExpressions.Regex.IsMatch(Card, "[a-zA-Z0-9]") Then
                strHexa = Card
            Else
                eBioServerLibrary.Utilities.CommonFunctions.ConvertToHex(Card, strHexa)
            End If
        End If

        Cmd1.DeviceCommand = "C:UniqueId:DATA USER PIN=" & UserPin & vbTab & "Name=" & UserName & vbTab & "Pri=" & Privilege & vbTab & "Passwd=" & Password & vbTab & "Card=" & strHexa & vbTab & "Grp=" & UserGroup & vbTab & "Verify=0"
        Try
            ' When the rule is not "0", both dates must parse as dates and are written as
            ' yyyy-MM-dd. If either fails, the whole right side throws before the append, so the
            ' command is sent with no Expires field at all.
            If DeviceExpiryRule <> "0" Then
                Cmd1.DeviceCommand += vbTab & "Expires=" & DeviceExpiryRule & "" & vbTab & "StartDatetime=" & CType(DeviceExpiryStartDate, Date).ToString("yyyy-MM-dd") & vbTab & "EndDatetime=" & CType(DeviceExpiryEndDate, Date).ToString("yyyy-MM-dd") & ""
            Else
                Cmd1.DeviceCommand += vbTab & "Expires=" & DeviceExpiryRule & ""
            End If
        Catch ex As Exception
        End Try
        Cmd1.DeviceCommand += vbLf
        Cmd1.Type = "Add User"
        OperatationBy = "1900-01-01"
        ' The request time has minute precision, in server local time.
        RequestOn = Now.ToString("yyyy-MM-dd HH:mm")
        If SerialNumber <> "" Then
            Cmd1.Title = Cmd1.Type & " " & UserPin
            eBioServerLibrary.Manage.DeviceManagement.AddDeviceCommand(SerialNumber, Cmd1, RequestOn, OperatationBy, ObjError)
            ' Library errors are turned into exceptions so that AddEmployeeToDevice stops the
            ' remaining commands for this employee.
            If ObjError.Message <> "" Then
                Throw New Exception(ObjError.Message)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds two forms of the fingerprint command, and only one is queued for each device. Android
    ''' devices get the UPDATE BIODATA form, and every other FaceDeviceType gets the FP form.
    ''' </summary>
    Sub ExecuteDeviceCommands_AddUserFingerPrint(ByVal UserPin As String, ByVal FID As String, ByVal FingerPrint As String, _
                        ByVal SerialNumber As String, ByVal DeviceId As String, ByVal MasterId As String, ByVal Version As String, ByVal DeviceFaceType As String)
        Dim FingerBioData As String
        Dim OperatationBy As String
        Dim RequestOn As String
        Dim Cmd1 As eBioServerLibrary.Data.Master.DeviceCommand
        Dim ObjError As New eBioServerLibrary.Data.Common.ErrorObj
        Cmd1 = New eBioServerLibrary.Data.Master.DeviceCommand()
        ' Size is the character length of the template string as passed in.
        Dim size As Integer = FingerPrint.Length
        ' Every ".0" is removed from the version, so "12.0" becomes MajorVer=12.
        FingerBioData = "C:UniqueId:DATA UPDATE BIODATA Pin=" & UserPin & vbTab & "No=" & FID & vbTab & "Index=0" & vbTab & "Valid=1" & vbTab & "Duress=0" & vbTab & "Type=1" & vbTab & "MajorVer=" & Version.Replace(".0", "") & vbTab & "MinorVer=0" & vbTab & "Format=0" & vbTab & "Tmp=" & FingerPrint & vbLf
        Dim FingerAndroid As String = "C:UniqueId:DATA FP PIN=" & UserPin & vbTab & "FID=" & FID & vbTab & "Valid=1" & vbTab & "Size=" & size.ToString() & vbTab & "TMP=" & FingerPrint & vbLf
        Cmd1.DeviceCommand = FingerAndroid
        Cmd1.Type = "Add User Fingerprint"
        OperatationBy = "1900-01-01"
        RequestOn = Now.ToString("yyyy-MM-dd HH:mm")
        If SerialNumber <> "" Then
            Cmd1.DeviceCommand = FingerAndroid
            If DeviceFaceType = "Android" Then
                Cmd1.DeviceCommand = FingerBioData
            End If
            Cmd1.Title = "Add User " & UserPin & " Fingerprint " & FID
            eBioServerLibrary.Manage.DeviceManagement.AddDeviceCommand(SerialNumber, Cmd1, RequestOn, OperatationBy, ObjError)
            If ObjError.Message <> "" Then
                Throw New Exception(ObjError.Message)
            End If
        End If
    End Sub


    Sub ExecuteDeviceCommands_AddUserPalm(ByVal UserPin As String, ByVal PalmID As String, ByVal Palm As String, ByVal Version As String, ByVal SerialNumber As String, ByVal DeviceId As String, ByVal MasterId As String)
        Dim OperatationBy As String
        Dim RequestOn As String
        Dim Cmd1 As eBioServerLibrary.Data.Master.DeviceCommand
        Dim ObjError As New eBioServerLibrary.Data.Common.ErrorObj
        Cmd1 = New eBioServerLibrary.Data.Master.DeviceCommand()
        ' Puts the palm id in Index with No fixed at 0, the reverse of the fingerprint form, and
        ' marks the record as Type=8.
        Cmd1.DeviceCommand = "C:UniqueId:DATA UPDATE BIODATA Pin=" & UserPin & vbTab & "No=0" & vbTab & "Index=" & PalmID & vbTab & "Valid=1" & vbTab & "Duress=0" & vbTab & "Type=8" & vbTab & "MajorVer=" & Version.Replace(".0", "") & vbTab & "MinorVer=0" & vbTab & "Format=0" & vbTab & "Tmp=" & Palm & vbLf
        Cmd1.Type = "Add User Palm"
        OperatationBy = "1900-01-01"
        RequestOn = Now.ToString("yyyy-MM-dd HH:mm")
        If SerialNumber <> "" Then
            Cmd1.Title = "Add User " & UserPin & " Palm " & PalmID
            eBioServerLibrary.Manage.DeviceManagement.AddDeviceCommand(SerialNumber, Cmd1, RequestOn, OperatationBy, ObjError)
            If ObjError.Message <> "" Then
                Throw New Exception(ObjError.Message)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Which faces are queued depends on FID and FaceDeviceType. FID "121" becomes a BIOPHOTO
    ''' command queued only for Android devices, and any other FID uses the UPDATE FACE command,
    ''' queued only for non-Android devices.
    ''' </summary>
    Sub ExecuteDeviceCommands_AddUserFace(ByVal UserPin As String, ByVal FID As String, ByVal Face As String, _
                    ByVal SerialNumber As String, ByVal DeviceId As String, ByVal MasterId As String, ByVal DeviceFaceType As String)
        Dim OperatationBy As String
        Dim RequestOn As String
        Dim Cmd1 As eBioServerLibrary.Data.Master.DeviceCommand
        Dim ObjError As New eBioServerLibrary.Data.Common.ErrorObj
        Cmd1 = New eBioServerLibrary.Data.Master.DeviceCommand()
        Cmd1.DeviceFaceBioId = "0"
        Cmd1.DeviceCommand = "C:UniqueId:DATA UPDATE FACE PIN=" & UserPin & vbTab & "FID=" & FID & vbTab & "SIZE=1648" & vbTab & "Valid=1" & vbTab & "TMP=" & Face & vbLf
        Cmd1.Type = "Add User Face"
        OperatationBy = "1900-01-01"
        RequestOn = Now.ToString("yyyy-MM-dd HH:mm")
        Dim i As Integer = 0
        If SerialNumber <> "" Then
            ' When DBTypeCode is "123" the photo content is left empty in the command text and the
            ' face travels in DeviceFaceBio instead, which is set just below.
            If FID = "121" Then
                If eBioServerLibrary.DatabaseConnection.DBTypeCode = "123" Then
                    Cmd1.DeviceCommand = "C:UniqueId:DATA UPDATE BIOPHOTO PIN=" & UserPin & vbTab & "FileName=" & "" & UserPin & ".jpg" & vbTab & "Type=2" & vbTab & "SIZE=309520" & vbTab & "Content="
                Else
                    Cmd1.DeviceCommand = "C:UniqueId:DATA UPDATE BIOPHOTO PIN=" & UserPin & vbTab & "FileName=" & "" & UserPin & ".jpg" & vbTab & "Type=2" & vbTab & "SIZE=309520" & vbTab & "Content=" & Face & vbLf
                End If
                If DeviceFaceType = "Android" Then
                    Cmd1.Title = "Add User " & UserPin & " Face " & FID
                    Cmd1.DeviceFaceBio = Face
                    Cmd1.DeviceFaceBioId = "121"
                    eBioServerLibrary.Manage.DeviceManagement.AddDeviceCommand(SerialNumber, Cmd1, RequestOn, OperatationBy, ObjError)
                    If ObjError.Message <> "" Then
                        Throw New Exception(ObjError.Message)
                    End If
                End If
            Else
                ' A non-"121" face on an Android device is silently skipped, with no error.
                If DeviceFaceType <> "Android" Then
                    Cmd1.Title = "Add User " & UserPin & " Face " & FID
                    eBioServerLibrary.Manage.DeviceManagement.AddDeviceCommand(SerialNumber, Cmd1, RequestOn, OperatationBy, ObjError)
                    If ObjError.Message <> "" Then
                        Throw New Exception(ObjError.Message)
                    End If
                End If
            End If
        End If
        i = i + 1
    End Sub

    ''' <summary>
    ''' Rebinds after AddDevice, so the grid is read again with the MasterId=0 filter and without
    ''' the old selection.
    ''' </summary>
    Protected Sub btn_AddDevice_Click(sender As Object, e As EventArgs) Handles btn_AddDevice.Click
        AddDevice()
        PopulateDataGrid()
    End Sub


End Class
