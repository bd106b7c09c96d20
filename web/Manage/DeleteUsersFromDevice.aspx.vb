Imports Obout.Grid
Imports Obout.ComboBox
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports eBioServerLibrary
Imports eBioServerLibrary.Security
Imports eBioServerLibrary.Device
Imports eBioServerLibrary.Data.Services
Imports eBioServerLibrary.Security.User

''' <summary>
''' Lets a logged-in operator pick employees in a grid and queue a "delete user" command for each of
''' them on the devices named in the query string. Page_Load checks the session token and then binds
''' the grid. The button click gathers the selected rows and calls UploadUsers. UploadUsers sends
''' each selected employee's device code to ExecuteDeviceCommands_DeleteUser, which queues the
''' command for each serial number and, for master devices, for each of their slaves. The DeviceId,
''' MasterId and SerialNumber query values are comma lists read in parallel by position.
''' </summary>
Public Class Manage_DeleteUsersFromDevice
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents MyHeader As header
    Protected Column10 As Obout.Grid.Column
    Protected Column2 As Obout.Grid.Column
    Protected Column11 As Obout.Grid.Column
    Protected Column1 As Obout.Grid.Column
    Protected Column7 As Obout.Grid.Column
    Protected Column3 As Obout.Grid.Column
    Protected Column4 As Obout.Grid.Column
    Protected Column5 As Obout.Grid.Column
    Protected Column6 As Obout.Grid.Column
    Protected Column8 As Obout.Grid.Column
    Protected Column9 As Obout.Grid.Column
    Protected Column12 As Obout.Grid.Column
    Protected WithEvents CheckTemplate As Obout.Grid.GridTemplate
    Protected WithEvents CheckAllTemplate As Obout.Grid.GridTemplate
    Protected WithEvents DevicePassword_Template As Obout.Grid.GridTemplate
    Protected WithEvents Dg_Employees As Obout.Grid.Grid
    Protected WithEvents btn_Delete As System.Web.UI.WebControls.Button
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm

    Protected ReadOnly Property Profile() As System.Web.Profile.DefaultProfile
        Get
            Return CType(Context.Profile, System.Web.Profile.DefaultProfile)
        End Get
    End Property

    Protected ReadOnly Property ApplicationInstance() As ASP.global_asax
        Get
            Return CType(Context.ApplicationInstance, ASP.global_asax)
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load


        ' The session token must exist, the cookie must exist and the two must match exactly;
        ' otherwise the user is sent to LogOut.aspx.
        If Session("AuthToken") IsNot Nothing AndAlso Request.Cookies("AuthToken") IsNot Nothing Then
            If Not Session("AuthToken").ToString().Equals(Request.Cookies("AuthToken").Value) Then
                Response.Redirect("~/LogOut.aspx")
            End If
        Else
            Response.Redirect("~/LogOut.aspx")
        End If

        If Session("LoginUser") Is Nothing Then

            Exit Sub

        Else
            ' Load runs before control events, so the grid is bound on every request, postbacks
            ' included, before btn_Delete_Click reads its selection.
            PopulateDatagrid()

        End If

    End Sub

    Private Sub PopulateDatagrid()

        Dim dvEmployees As New DataView
        Dim ErrorObj As New eBioServerLibrary.Data.Common.ErrorObj
        Dim FilterExpresstion As String = ""
        Dim role As Boolean

        ' Only employees with a positive EmployeeId are listed, sorted ascending.
        FilterExpresstion = " EmployeeId>0 "
        Dim UserAlert As String = ""
        role = False
        eBioServerLibrary.Manage.EmployeeManagement.GetEmployeeBioDetailsWithFilterExperession(dvEmployees, UserAlert, True, FilterExpresstion, ErrorObj, role, " asc")

        Dg_Employees.DataSource = dvEmployees
        Dg_Employees.DataBind()


    End Sub

    Public Sub UploadUsers(ByVal FilterExpression As String)

        Dim i As Integer = 0


        If Not Dg_Employees.SelectedRecords Is Nothing Then

            ' Each selected record is a Hashtable keyed by the grid's data field names.
            While (i < Dg_Employees.SelectedRecords.Count)

                Dim objht As Hashtable = Dg_Employees.SelectedRecords.Item(i)

                Dim EmployeeCode As String
                Dim DeviceGroup As String
                Dim EmpName As String

                Dim EmpRFIDCard As String


                Dim EmpId As Integer

                Dim DevicePassword As String


                Dim type As String

                EmployeeCode = ""
                EmpName = ""
                DeviceGroup = ""
                EmpRFIDCard = ""
                DevicePassword = ""
                type = "0"

                EmployeeCode = objht.Item("EmployeeCodeInDevice")
                EmpName = objht.Item("EmployeeName")
                DevicePassword = objht.Item("DevicePassword")
                DeviceGroup = objht.Item("EmployeeDeviceGroup")
                EmpRFIDCard = objht.Item("EmployeeRFIDNumber")
                EmpId = objht.Item("EmployeeId")
                ' The trimmed device code becomes the PIN of the delete command, so " 42 " is sent
                ' as "42".
                ExecuteDeviceCommands_DeleteUser(Trim(EmployeeCode))

                i = i + 1

            End While
            ' This runs even when a device error was reported earlier, but ShowMessage always uses
            ' the same script key, so an earlier error alert is the one emitted.
            ShowMessage("Command Added Successfully.")

        End If

    End Sub

    Public Sub ExecuteDeviceCommands_DeleteUser(ByVal UserPin As String)

        Dim ErrorObj As New eBioServerLibrary.Data.Common.ErrorObj
        Dim DateAdded As String
        Dim dvdevices As DataView
        Dim index As Integer
        Dim objComand As New eBioServerLibrary.Data.Master.DeviceCommand

        ' For PIN "42" the text is "C:UniqueId:DATA DEL_USER PIN=42" followed by a line feed.
        objComand.DeviceCommand = "C:UniqueId:DATA DEL_USER" + " PIN=" + UserPin + vbLf
        objComand.Type = "Delete User"
        Dim DummyDate As String = "1900-01-01"
        ' The timestamp has minute precision, and the 1900-01-01 value fills the second date
        ' argument of AddDeviceCommand.
        DateAdded = Now.ToString("yyyy-MM-dd HH:mm")


        Dim deviceIds() As String
        Dim masterIds() As String
        deviceIds = CStr(Request.QueryString("DeviceId")).Split(",")
        Dim i As Integer = 0
        masterIds = CStr(Request.QueryString("MasterId")).Split(",")
        Dim mId As String
        Dim sNumbers() As String = CStr(Request.QueryString("SerialNumber")).Split(",")
        ' The counter i links each serial number to the MasterId and DeviceId at the same
        ' position. It advances even for skipped empty entries, which keeps the three lists
        ' aligned.
        For Each sNumber As String In sNumbers
            mId = sNumber
            ' Empty entries, such as the one after the trailing comma in "A,B,", are skipped.
            If (mId <> "") Then
                objComand.Title = objComand.Type & " " & UserPin
                eBioServerLibrary.Manage.DeviceManagement.AddDeviceCommand(mId, objComand, DateAdded, DummyDate, ErrorObj)
                ' The first failure stops queuing to the remaining devices for this PIN, and the
                ' caller moves on to the next employee.
                If (ErrorObj.Message <> "") Then
                    ShowMessage(ErrorObj.Message)
                    Exit For
                Else

                    ' A MasterId of "1" marks a master device. Its slaves are looked up by the
                    ' DeviceId at the same position, and each slave gets the same command object.
                    If (masterIds(i).ToString() = "1") Then
                        dvdevices = New DataView
                        ErrorObj = New eBioServerLibrary.Data.Common.ErrorObj
                        index = 0

                        eBioServerLibrary.Manage.DeviceManagement.GetSlaveDeviceListByMaster(dvdevices, deviceIds(i).ToString(), ErrorObj)

                        For Each dr As DataRowView In dvdevices
                            Dim slaveSerialNumber As String = dr("SerialNumber")

                            eBioServerLibrary.Manage.DeviceManagement.AddDeviceCommand(slaveSerialNumber, objComand, DateAdded, DummyDate, ErrorObj)

                        Next
                        ' The error object is shared across all the slave calls and is checked
                        ' once, after the loop.
                        If (ErrorObj.Message <> "") Then ShowMessage(ErrorObj.Message)
                    End If

                End If

            End If

            i += 1
        Next

    End Sub

    Sub ShowMessage(ByVal Msg As String)

        ' JavaScriptStringEncode escapes quotes and line breaks, so the message cannot break out
        ' of the single-quoted alert string.
        Dim message As String = "<script language=JavaScript> alert('" & HttpUtility.JavaScriptStringEncode(Msg) & "'); </script>"
        ' RegisterStartupScript ignores a key that is already registered, so only the first
        ' message in a request is shown.
        Me.Page.RegisterStartupScript("regJSval", message)
    End Sub

    Protected Sub btn_Delete_Click(sender As Object, e As EventArgs) Handles btn_Delete.Click

        If Not Dg_Employees.SelectedRecords Is Nothing Then
            Dim objHt As Hashtable
            Dim Index As Integer = 0
            Dim Count As Integer = 0
            Dim employeeIds As String = ""
            ' Ids 3 and 7 produce "3,7,", which is trimmed below to " EmployeeId in (3,7)".
            For Each objHt In Dg_Employees.SelectedRecords

                employeeIds = employeeIds + objHt.Item("EmployeeId").ToString() + ","
                Count = Count + 1
            Next

            If (employeeIds <> "") Then
                employeeIds = employeeIds.Remove(employeeIds.LastIndexOf(","))
                employeeIds = " EmployeeId in (" + employeeIds + ")"
            End If

            ' The filter string is passed to UploadUsers even when it is empty.
            UploadUsers(employeeIds)
        End If

    End Sub
End Class
