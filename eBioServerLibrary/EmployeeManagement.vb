Imports eBioServerLibrary.Data.Common
Imports eBioServerLibrary.Data.Master

Namespace Manage

    Public Class EmployeeManagement

        Public Shared Sub GetEmployeeDetailsWithFilterExperession(ByRef dvEmployees As DataView, ByVal UserAlert As String, ByVal blnAll As Boolean, ByVal FilterExpression As String, ByVal objErrorObj As ErrorObj, ByVal SortOrder As String)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub GetEmployeeBioDetailsWithFilterExperession(ByRef dvEmployees As DataView, ByVal UserAlert As String, ByVal blnAll As Boolean, ByVal FilterExpression As String, ByVal objErrorObj As ErrorObj, ByVal blnWithBioOnly As Boolean, ByVal SortOrder As String)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub GetEmployeeBioWithFilterExperession(ByRef dvBio As DataView, ByVal FilterExpression As String, ByVal objErrorObj As ErrorObj)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub GetEmployeeDetailsById(ByVal objEmployee As Employee, ByVal objErrorObj As ErrorObj)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub AddEmployee(ByVal objEmployee As Employee, ByVal objErrorObj As ErrorObj)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub UpdateEmployeeById(ByVal objEmployee As Employee, ByVal objErrorObj As ErrorObj)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub DeleteEmployeeById(ByVal EmployeeId As Integer, ByVal LoginUser As String, ByVal objErrorObj As ErrorObj, ByVal DeviceCode As String)
            Throw New NotImplementedException()
        End Sub

    End Class

End Namespace
