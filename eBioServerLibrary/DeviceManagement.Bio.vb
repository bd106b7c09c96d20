Imports eBioServerLibrary.Data.Admin
Imports eBioServerLibrary.Data.Common
Imports eBioServerLibrary.Data.Master

Namespace Manage

    Partial Public Class DeviceManagement

        ''' <summary>The template rows of EmployeesBio that the filter keeps, in BioId order.</summary>
        Public Shared Sub GetEmployeeBioWithFilterExperession(ByRef dvBio As DataView, ByVal FilterExpression As String, ByVal objErrorObj As ErrorObj)
            Try
                ' FilterExpression is a SQL condition pasted after WHERE. When it is blank the
                ' statement does not parse, the error goes to objErrorObj, and dvBio keeps
                ' whatever the caller passed.
                dvBio = DatabaseConnection.Query("", "SELECT * FROM EmployeesBio WHERE " & FilterExpression & " ORDER BY EmployeeId, BioType, BioId").DefaultView
            Catch ex As Exception
                objErrorObj.Message = ex.Message
            End Try
        End Sub

        Public Shared Sub DeleteEmployeeFingerBioFromWeb(ByVal FilterExpression As String, ByVal objErrorObj As ErrorObj)
            ' Every template row the condition matches is removed; matching no rows is not an
            ' error.
            DatabaseConnection.TryExecute(objErrorObj, "", "DELETE FROM EmployeesBio WHERE " & FilterExpression)
        End Sub

        ''' <summary>Stores each template of lstTemplates as the employee's fingerprint BioId, replacing the one stored there.</summary>
        Public Shared Sub SaveEmployeeBioSensorFromWeb(ByVal EmployeeId As Integer, ByVal EmployeeName As String, ByVal Password As String, ByVal UserGroup As Integer, ByVal lstTemplates As ArrayList, ByVal PrimaryKey As String, ByVal BioVersion As String, ByVal objErrorObj As ErrorObj, ByVal BioId As Integer)
            Try
                ' All templates go to the same BioId as Fingerprint. An empty list saves nothing,
                ' and a failure stops the loop with the earlier templates already saved.
                For Each template As String In lstTemplates
                    ServiceManagement.SaveBio("", EmployeeId, "Fingerprint", BioId, template, BioVersion, 1)
                Next
            Catch ex As Exception
                objErrorObj.Message = ex.Message
            End Try
        End Sub

    End Class

End Namespace
