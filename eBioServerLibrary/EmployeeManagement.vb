Imports eBioServerLibrary.Data.Common
Imports eBioServerLibrary.Data.Master

Namespace Manage

    ''' <summary>
    ''' EmployeeManagement reads and writes Employees and EmployeesBio, and each public method
    ''' reports failure in objErrorObj's Message instead of throwing.
    ''' </summary>
    Public Class EmployeeManagement

        ''' <summary>Every column of the employees the filter keeps, ordered by EmployeeId in the given direction.</summary>
        Public Shared Sub GetEmployeeDetailsWithFilterExperession(ByRef dvEmployees As DataView, ByVal UserAlert As String, ByVal blnAll As Boolean, ByVal FilterExpression As String, ByVal objErrorObj As ErrorObj, ByVal SortOrder As String)
            Try
                ' FilterExpression must be a non-empty SQL condition; "1=1" keeps every employee.
                ' SortOrder follows EmployeeId, so "" sorts ascending and "DESC" sorts descending.
                dvEmployees = DatabaseConnection.Query("", "SELECT * FROM Employees WHERE " & FilterExpression & " ORDER BY EmployeeId " & SortOrder).DefaultView
            Catch ex As Exception
                objErrorObj.Message = ex.Message
            End Try
        End Sub

        ''' <summary>
        ''' The employees with their device password as DevicePassword and their counts of fingerprint,
        ''' palm and face templates; with blnWithBioOnly only those that have a template.
        ''' </summary>
        Public Shared Sub GetEmployeeBioDetailsWithFilterExperession(ByRef dvEmployees As DataView, ByVal UserAlert As String, ByVal blnAll As Boolean, ByVal FilterExpression As String, ByVal objErrorObj As ErrorObj, ByVal blnWithBioOnly As Boolean, ByVal SortOrder As String)
            Try
                ' count(*) is bigint in PostgreSQL, hence the ::int casts. Wrapping the select in
                ' a derived table named Employees lets the filter and the blnWithBioOnly test use
                ' the count columns. For example, two Fingerprint rows and one Face row give
                ' FPCount 2, PalmCount 0 and FaceCount 1; a BioType outside these three is counted
                ' nowhere.
                Dim sql As String = "SELECT * FROM (SELECT e.*, e.EmployeeDevicePassword AS DevicePassword," &
                    " (SELECT count(*) FROM EmployeesBio b WHERE b.EmployeeId=e.EmployeeId AND b.BioType='Fingerprint')::int AS FPCount," &
                    " (SELECT count(*) FROM EmployeesBio b WHERE b.EmployeeId=e.EmployeeId AND b.BioType='Palm')::int AS PalmCount," &
                    " (SELECT count(*) FROM EmployeesBio b WHERE b.EmployeeId=e.EmployeeId AND b.BioType='Face')::int AS FaceCount" &
                    " FROM Employees e) Employees WHERE " & FilterExpression
                ' AND binds tighter than OR, so after a filter such as "A OR B" this test applies
                ' to B alone.
                If blnWithBioOnly Then sql &= " AND FPCount+PalmCount+FaceCount>0"
                dvEmployees = DatabaseConnection.Query("", sql & " ORDER BY EmployeeId " & SortOrder).DefaultView
            Catch ex As Exception
                objErrorObj.Message = ex.Message
            End Try
        End Sub

        ''' <summary>The template rows (EmployeesBio) the filter keeps.</summary>
        Public Shared Sub GetEmployeeBioWithFilterExperession(ByRef dvBio As DataView, ByVal FilterExpression As String, ByVal objErrorObj As ErrorObj)
            ' This runs the same query and ordering as DeviceManagement's version: EmployeeId,
            ' BioType, BioId.
            DeviceManagement.GetEmployeeBioWithFilterExperession(dvBio, FilterExpression, objErrorObj)
        End Sub

        ''' <summary>Fills the employee with this EmployeeId from its stored row.</summary>
        Public Shared Sub GetEmployeeDetailsById(ByVal objEmployee As Employee, ByVal objErrorObj As ErrorObj)
            Try
                ' Only EmployeeId is read from objEmployee. The fields below are overwritten, and
                ' the rest are left as the caller set them.
                Dim dt As DataTable = DatabaseConnection.Query("", "SELECT * FROM Employees WHERE EmployeeId=@id", "@id", objEmployee.EmployeeId)
                If dt.Rows.Count = 0 Then
                    objErrorObj.Message = "Employee not found."
                    Exit Sub
                End If
                ' ToString turns a null column into "". CInt on a null DeviceExpiryRule throws,
                ' leaving the fields before it already filled.
                Dim dr As DataRow = dt.Rows(0)
                With objEmployee
                    .EmployeeName = dr("EmployeeName").ToString()
                    .EmployeeCode = dr("EmployeeCode").ToString()
                    .DeviceCode = dr("EmployeeCodeInDevice").ToString()
                    .EmployeeRFIDNumber = dr("EmployeeRFIDNumber").ToString()
                    .EmployeeDevicePassword = dr("EmployeeDevicePassword").ToString()
                    .EmployeeDeviceGroup = dr("EmployeeDeviceGroup").ToString()
                    .Privilege = dr("C7").ToString()
                    .DeviceExpiryRule = CInt(dr("DeviceExpiryRule"))
                    .DeviceExpirySartDate = dr("DeviceExpiryStartDate").ToString()
                    .DeviceExpiryEndDate = dr("DeviceExpiryEndDate").ToString()
                    .Status = dr("Status").ToString()
                    .LastModifiedBy = dr("LastModifiedBy").ToString()
                End With
            Catch ex As Exception
                objErrorObj.Message = ex.Message
            End Try
        End Sub

        ''' <summary>Reports a code or device code that another employee already has; True when it did.</summary>
        Private Shared Function CodeTaken(ByVal objEmployee As Employee, ByVal objErrorObj As ErrorObj) As Boolean
            ' Excluding the employee's own EmployeeId lets an update keep its own codes; for a new
            ' employee, EmployeeId is 0 unless set. An EmployeeCode clash is reported in
            ' preference to a device-code clash.
            If CInt(DatabaseConnection.Scalar("", "SELECT count(*) FROM Employees WHERE EmployeeCode=@c AND EmployeeId<>@id", "@c", objEmployee.EmployeeCode, "@id", objEmployee.EmployeeId)) > 0 Then
                objErrorObj.Message = "Employee Code already exists."
            ElseIf CInt(DatabaseConnection.Scalar("", "SELECT count(*) FROM Employees WHERE EmployeeCodeInDevice=@d AND EmployeeId<>@id", "@d", objEmployee.DeviceCode, "@id", objEmployee.EmployeeId)) > 0 Then
                objErrorObj.Message = "Device Code already exists."
            End If
            ' Returns True whenever Message is non-empty, including text set before the call. A
            ' query failure throws to the caller's Try.
            Return objErrorObj.Message <> ""
        End Function

        Public Shared Sub AddEmployee(ByVal objEmployee As Employee, ByVal objErrorObj As ErrorObj)
            Try
                If CodeTaken(objEmployee, objErrorObj) Then Exit Sub
                With objEmployee
                    ' The new EmployeeId comes back through RETURNING and is written into
                    ' objEmployee. If the insert fails, EmployeeId keeps its old value.
                    .EmployeeId = CInt(DatabaseConnection.Scalar("", "INSERT INTO Employees (EmployeeName, EmployeeCode, EmployeeCodeInDevice, EmployeeRFIDNumber, EmployeeDevicePassword, C7, DeviceExpiryRule, DeviceExpiryStartDate, DeviceExpiryEndDate, Status, LastModifiedBy)" &
                        " VALUES (@n, @c, @d, @r, @p, @v, @x, @s, @e, @st, @m) RETURNING EmployeeId",
                        "@n", .EmployeeName, "@c", .EmployeeCode, "@d", .DeviceCode, "@r", .EmployeeRFIDNumber, "@p", .EmployeeDevicePassword, "@v", .Privilege,
                        "@x", .DeviceExpiryRule, "@s", .DeviceExpirySartDate, "@e", .DeviceExpiryEndDate, "@st", .Status, "@m", .LastModifiedBy))
                End With
            Catch ex As Exception
                objErrorObj.Message = ex.Message
            End Try
        End Sub

        Public Shared Sub UpdateEmployeeById(ByVal objEmployee As Employee, ByVal objErrorObj As ErrorObj)
            Try
                If CodeTaken(objEmployee, objErrorObj) Then Exit Sub
                With objEmployee
                    ' The row count from Execute tells a missing employee apart: 0 rows updated
                    ' means no such EmployeeId. Because CodeTaken runs first, a missing id whose
                    ' codes clash with another employee reports the clash instead.
                    If DatabaseConnection.Execute("", "UPDATE Employees SET EmployeeName=@n, EmployeeCode=@c, EmployeeCodeInDevice=@d, EmployeeRFIDNumber=@r, EmployeeDevicePassword=@p," &
                        " DeviceExpiryRule=@x, DeviceExpiryStartDate=@s, DeviceExpiryEndDate=@e, Status=@st, LastModifiedBy=@m WHERE EmployeeId=@id",
                        "@n", .EmployeeName, "@c", .EmployeeCode, "@d", .DeviceCode, "@r", .EmployeeRFIDNumber, "@p", .EmployeeDevicePassword,
                        "@x", .DeviceExpiryRule, "@s", .DeviceExpirySartDate, "@e", .DeviceExpiryEndDate, "@st", .Status, "@m", .LastModifiedBy, "@id", .EmployeeId) = 0 Then
                        objErrorObj.Message = "Employee not found."
                    End If
                End With
            Catch ex As Exception
                objErrorObj.Message = ex.Message
            End Try
        End Sub

        ''' <summary>Deletes the employee and their templates.</summary>
        Public Shared Sub DeleteEmployeeById(ByVal EmployeeId As Integer, ByVal LoginUser As String, ByVal objErrorObj As ErrorObj, ByVal DeviceCode As String)
            Try
                ' Templates are deleted first, on their own connection, so if the employee delete
                ' then fails the templates stay deleted. For an unknown id the first delete
                ' removes nothing and the second reports not found.
                DatabaseConnection.Execute("", "DELETE FROM EmployeesBio WHERE EmployeeId=@id", "@id", EmployeeId)
                If DatabaseConnection.Execute("", "DELETE FROM Employees WHERE EmployeeId=@id", "@id", EmployeeId) = 0 Then
                    objErrorObj.Message = "Employee not found."
                End If
            Catch ex As Exception
                objErrorObj.Message = ex.Message
            End Try
        End Sub

    End Class

End Namespace
