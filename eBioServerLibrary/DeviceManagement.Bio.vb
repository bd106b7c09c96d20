Imports eBioServerLibrary.Data.Admin
Imports eBioServerLibrary.Data.Common
Imports eBioServerLibrary.Data.Master

Namespace Manage

    Partial Public Class DeviceManagement

        Public Shared Sub GetEmployeeBioWithFilterExperession(ByRef dvBio As DataView, ByVal FilterExpression As String, ByVal objErrorObj As ErrorObj)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub DeleteEmployeeFingerBioFromWeb(ByVal FilterExpression As String, ByVal objErrorObj As ErrorObj)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub SaveEmployeeBioSensorFromWeb(ByVal EmployeeId As Integer, ByVal EmployeeName As String, ByVal Password As String, ByVal UserGroup As Integer, ByVal lstTemplates As ArrayList, ByVal PrimaryKey As String, ByVal BioVersion As String, ByVal objErrorObj As ErrorObj, ByVal BioId As Integer)
            Throw New NotImplementedException()
        End Sub

    End Class

End Namespace
