' Serves a page that lists employees in an Obout grid and lets the grid add, update and delete
' them through EmployeeManagement. Each request first requires matching session and cookie auth
' tokens and the DeviceManagement permission, then rebinds the grid from a fresh query. The insert
' and delete handlers read the employee id from Hdn_EmployeeId and the details from form controls,
' and report results by writing a message into the record's "Error" field. The date dropdowns get
' defaults only on the first request, so posted selections survive postbacks.
Imports System.Data
Imports Obout.Grid
Imports eBioServerLibrary.Data.Common
Imports eBioServerLibrary.DatabaseConnection
Imports eBioServerLibrary.Data.Admin
Imports eBioServerLibrary.Manage
Imports eBioServerLibrary.Data.Master
Imports eBioServerLibrary.Utilities

Partial Public Class Manage_Employees
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Only a present and matching token pair lets the request continue; a mismatch or either
        ' token missing sends it to the logout page.
        If Session("AuthToken") IsNot Nothing AndAlso _
         Request.Cookies("AuthToken") IsNot Nothing AndAlso _
         Not Session("AuthToken").ToString().Equals(Request.Cookies("AuthToken").Value) Then
            Response.Redirect("~/LogOut.aspx")
        ElseIf Session("AuthToken") Is Nothing OrElse Request.Cookies("AuthToken") Is Nothing Then
            Response.Redirect("~/LogOut.aspx")
        End If
        ' Runs on postbacks too, so grid callbacks are also gated by the permission.
        CheckPermission()
        If Not IsPostBack Then
            Session("DataLimit") = "50"
            LoadValueInStartAndEndDate()
        End If
        ' Rebinds on every request, including after an insert or delete, so the grid shows current
        ' data.
        PopulateDatagrid()
    End Sub

    Sub LoadValueInStartAndEndDate()

        CommonFunctions.LoadCalender(drp_StartYear, drp_Startmonth, drp_Startday)
        CommonFunctions.LoadCalender(drp_EndYear, drp_EndMonth, drp_Endday)

        ' "0" & 1 gives "01", the two-digit form the month and day lists use; these defaults match
        ' the 2000-01-01 and 2025-01-01 fallback dates used when saving.
        drp_StartYear.Value = 2000
        drp_Startmonth.Value = "0" & 1
        drp_Startday.Value = "0" & 1

        drp_EndYear.Value = 2025
        drp_EndMonth.Value = "0" & 1
        drp_Endday.Value = "0" & 1
    End Sub

    Sub CheckPermission()

        If Not DirectCast(Session("LoginUser"), User).PermissionNameList.Contains("DeviceManagement") Then
            Response.Redirect("~/UserPermissions.aspx")
            Exit Sub
        End If

    End Sub


    Private Sub PopulateDatagrid()
        Dim Result As New System.Data.DataView
        Dim Info As New ErrorObj
        Dim DTEmp As DataTable

        EmployeeManagement.GetEmployeeDetailsWithFilterExperession(Result, "", True, " EmployeeId>0 ", Info, " asc")

        If Not Result.Table Is Nothing Then

            ' Renames the upper-case columns returned by the query to the names the grid binds to;
            ' a column absent from the result makes the lookup return Nothing and the rename
            ' throw.
            Result.Table.Columns("EMPLOYEEID").ColumnName = "EmployeeId"
            Result.Table.Columns("EMPLOYEENAME").ColumnName = "EmployeeName"
            Result.Table.Columns("EMPLOYEECODE").ColumnName = "EmployeeCode"
            Result.Table.Columns("BIOPHOTO1").ColumnName = "BIOPhoto1"
            Result.Table.Columns("DEVICEEXPIRYRULE").ColumnName = "DeviceExpiryRule"
            Result.Table.Columns("DEVICEEXPIRYSTARTDATE").ColumnName = "DeviceExpiryStartDate"
            Result.Table.Columns("DEVICEEXPIRYENDDATE").ColumnName = "DeviceExpiryEndDate"

            DTEmp = Result.ToTable

            ' The column is added for every database type but filled only when DBTypeCode is
            ' "123"; otherwise it stays DBNull.
            DTEmp.Columns.Add("BIOPhoto2", GetType(String))

            If eBioServerLibrary.DatabaseConnection.DBTypeCode = "123" Then

                Dim i As Integer = 0
                Dim strBioPhoto As String = ""

                While i < DTEmp.Rows.Count
                    Try

                        Dim photo As Byte() = Nothing
                        ' A DBNull or non-byte value makes this cast throw, and the catch stores
                        ' an empty string instead. Base64 turns every 3 bytes into 4 characters,
                        ' so a 3-byte photo becomes a 4-character string.
                        photo = DTEmp.Rows(i)("BIOPhotoPic")
                        strBioPhoto = Convert.ToBase64String(photo)
                        DTEmp.Rows(i)("BIOPhoto2") = strBioPhoto

                    Catch ex As Exception
                        DTEmp.Rows(i)("BIOPhoto2") = ""
                    End Try
                    i += 1
                End While

            End If

            ' On a query error the grid is not rebound and keeps its previous data.
            If Info.Message <> "" Then
                Exit Sub
            End If

            Dg_Employee.DataSource = DTEmp
            Dg_Employee.DataBind()

        End If

    End Sub

    Sub InsertRecord(ByVal sender As Object, ByVal e As Obout.Grid.GridRecordEventArgs)
        AddOrUpdateEmployeeDetails(e)
    End Sub

    Sub AddOrUpdateEmployeeDetails(ByVal e As Obout.Grid.GridRecordEventArgs)

        Dim Emp As New eBioServerLibrary.Data.Master.Employee
        Dim Info As New ErrorObj

        ' An id of 0 selects adding; any other id selects updating further down.
        Emp.EmployeeId = Hdn_EmployeeId.Value
        Emp.EmployeeName = Trim(txt_employeeName.Text)
        Emp.EmployeeCode = Trim(txt_Employeecode.Text)
        Emp.CompanyId = 1
        Emp.DepartmentId = 1
        Emp.CategoryId = 1
        Emp.ShiftGroupId = 0
        Emp.Status = "Working"
        Emp.EmployeeRFIDNumber = txt_CardNumber.Text
        Emp.EmployeeDevicePassword = ""

        ' A blank or whitespace-only entry leaves the password empty, but a non-blank one is
        ' stored untrimmed.
        If txt_EmpDevicePassword.Text.Trim() <> "" Then
            Emp.EmployeeDevicePassword = txt_EmpDevicePassword.Text
        End If

        Emp.DOJ = Date.Now.ToString("yyyy-MM-dd")
        Emp.DOC = Date.Now.ToString("yyyy-MM-dd")
        Emp.Designation = ""
        Emp.EmployementType = "Permanent"
        Emp.Location = ""
        Emp.Gender = "Male"
        Emp.Grade = ""
        Emp.Team = ""
        Emp.HolidayGroup = -1
        Emp.ShiftRosterId = 0
        Emp.BloodGroup = ""
        Emp.DOR = Nothing

        Emp.DeviceCode = txt_DeviceCode.Text
        Emp.DeviceExpiryRule = 0
        Emp.DeviceExpirySartDate = "2000-01-01"
        Emp.DeviceExpiryEndDate = "2025-01-01"

        ' With the box unchecked, rule 0 and the fixed default dates are saved, whatever the
        ' dropdowns show.
        If chk_DeviceExpiryRule.Checked Then

            Emp.DeviceExpiryRule = 1

            Try
                ' Builds "year-month-day" from the dropdowns, e.g. "2024-02-30"; CDate rejects
                ' impossible dates like that one, which lands in the catch.
                Emp.DeviceExpirySartDate = (CDate(drp_StartYear.Value & "-" & drp_Startmonth.Value & "-" & drp_Startday.Value)).ToString("yyyy-MM-dd")
                Emp.DeviceExpiryEndDate = (CDate(drp_EndYear.Value & "-" & drp_EndMonth.Value & "-" & drp_Endday.Value)).ToString("yyyy-MM-dd")

            Catch ex As Exception

                Emp.DeviceExpiryRule = 0
                e.Record("Error") = "Please select valid date. "
                ' Leaves before any save, so the record carries only the date error.
                Exit Sub
            End Try

        End If

        Emp.LastModifiedBy = DirectCast(Session("LoginUser"), User).Login

        If (Emp.EmployeeId = 0) Then
            EmployeeManagement.AddEmployee(Emp, Info)

            'error message show
            If Info.Message <> "" Then
                e.Record("Error") = Info.Message
            Else
                e.Record("Error") = "Employee Added Successfully."
            End If
        Else
            EmployeeManagement.UpdateEmployeeById(Emp, Info)
            If Info.Message <> "" Then
                e.Record("Error") = Info.Message
            Else
                e.Record("Error") = "Employee Updated Successfully."
            End If

        End If

    End Sub


    Sub DeleteRecord(ByVal sender As Object, ByVal e As Obout.Grid.GridRecordEventArgs)
        Dim Info As New ErrorObj
        Dim EmpId As Integer
        Dim LoginUser As String
        Dim DevEmpId As String


        EmpId = Hdn_EmployeeId.Value

        LoginUser = DirectCast(Session("LoginUser"), User).Login

        ' The device-side code comes from the grid record, while the employee id comes from the
        ' hidden control.
        DevEmpId = e.Record("EmployeeCodeInDevice")

        EmployeeManagement.DeleteEmployeeById(EmpId, LoginUser, Info, DevEmpId)

        If Info.Message <> "" Then
            e.Record("Error") = Info.Message
        Else
            e.Record("Error") = "Employee Deleted Successfully. "
        End If

    End Sub
End Class
