Imports eBioServerLibrary.Data.Admin
Imports eBioServerLibrary.Data.Common

Namespace Manage

    Public Class UserManagement

        ''' <summary>Records this library's version as the product version in MasterSettings.</summary>
        Public Shared Sub AutoUpdateProductVersion(ByVal objErrorObj As ErrorObj)
            DatabaseConnection.TryExecute(objErrorObj, "", "UPDATE MasterSettings SET Version=@v WHERE Version IS DISTINCT FROM @v",
                "@v", GetType(UserManagement).Assembly.GetName().Version.ToString())
        End Sub

        ''' <summary>Sets MigrateToOtherCryptography from the stored account; an unknown login keeps the value given.</summary>
        Public Shared Sub CheckForMigratedToOtherCryptography(ByVal objUser As User, ByVal objErrorObj As ErrorObj)
            Try
                ' Scalar's Nothing is taken as no account with this login, so the property keeps
                ' its value.
                Dim value As Object = DatabaseConnection.Scalar("", "SELECT MigrateToOtherCryptography FROM Users WHERE Login=@l", "@l", objUser.Login)
                If value IsNot Nothing Then objUser.MigrateToOtherCryptography = CInt(value)
            Catch ex As Exception
                objErrorObj.Message = ex.Message
            End Try
        End Sub

        ''' <summary>
        ''' Finds the account whose login and stored password match, and fills its id and permissions;
        ''' UserId stays 0 when none does. An account signing in on the old cryptography has its password
        ''' replaced by NewPassword.
        ''' </summary>
        Public Shared Sub GetLoginDetails(ByVal objUser As User, ByVal objErrorObj As ErrorObj)
            Try
                ' The password is compared exactly as supplied, so the caller must pass it in
                ' stored form. @p<>'' stops an empty password from matching an account whose
                ' stored password is empty.
                Dim dt As DataTable = DatabaseConnection.Query("", "SELECT UserId FROM Users WHERE Login=@l AND Password=@p AND @p<>''",
                    "@l", objUser.Login, "@p", objUser.Password)
                ' No match: UserId keeps the caller's value and the permission list is not
                ' touched.
                If dt.Rows.Count = 0 Then Exit Sub
                objUser.UserId = CInt(dt.Rows(0)("UserId"))
                ' The password is replaced only after the old one matched, and the flag is set to
                ' 1 in the same statement.
                If objUser.NewPassword <> "" Then
                    DatabaseConnection.Execute("", "UPDATE Users SET Password=@p, MigrateToOtherCryptography=1 WHERE UserId=@id",
                        "@p", objUser.NewPassword, "@id", objUser.UserId)
                End If
                ' Cleared first, so a reused User object does not accumulate permissions across
                ' calls.
                objUser.PermissionNameList.Clear()
                For Each dr As DataRow In DatabaseConnection.Query("", "SELECT PermissionName FROM UserPermissions WHERE UserId=@id", "@id", objUser.UserId).Rows
                    objUser.PermissionNameList.Add(CStr(dr("PermissionName")))
                Next
            Catch ex As Exception
                objErrorObj.Message = ex.Message
            End Try
        End Sub

    End Class

    Public Class MasterSettingsManagement

        Public Shared Sub GetMasterSettingsDetails(ByVal objMasterSettings As MasterSettings, ByVal objErrorObj As ErrorObj, ByVal blnWithLicense As Boolean)
            Try
                ' With several rows and no ORDER BY, which row LIMIT 1 returns is not fixed.
                Dim dt As DataTable = DatabaseConnection.Query("", "SELECT * FROM MasterSettings LIMIT 1")
                If dt.Rows.Count = 0 Then
                    ' The settings object is left untouched.
                    objErrorObj.Message = "Master settings not found."
                    Exit Sub
                End If
                Dim dr As DataRow = dt.Rows(0)
                With objMasterSettings
                    .Version = dr("Version").ToString()
                    .License = dr("LicenseKey").ToString()
                    .ActivationCode = dr("ActivationCode").ToString()
                    .LicenseStatus = dr("LicenseStatus").ToString()
                    ' A NULL ExpiryDate makes CDate throw; the fields assigned above it stay set
                    ' and the ones below keep their old values.
                    .ExpiryDate = CDate(dr("ExpiryDate"))
                    .LEmployees = CInt(dr("LEmployees"))
                    .LDevices = CInt(dr("LDevices"))
                    .WebhookURL = dr("WebhookURL").ToString()
                    .WebhookEncryptionPassword = dr("WebhookEncryptionPassword").ToString()
                    .WebhookBackMonthProcess = CInt(dr("WebhookBackMonthProcess"))
                End With
            Catch ex As Exception
                objErrorObj.Message = ex.Message
            End Try
        End Sub

        ''' <summary>
        ''' The maker's licence key check. No key format is known here, so every key is refused: the
        ''' result is False, the limits 0 and the flags False.
        ''' </summary>
        Public Shared Function ValidateLicense(ByVal LicenseKey As String, ByVal ActivationCode As String, ByRef LEmployees As Integer, ByRef LDevices As Integer, ByRef Blocked As Boolean, ByRef ValidUpto As Boolean) As Boolean
            LEmployees = 0
            LDevices = 0
            Blocked = False
            ValidUpto = False
            Return False
        End Function

        Public Shared Sub SaveLicenseKey(ByVal objMasterSettings As MasterSettings)
            ' There is no WHERE clause, so every MasterSettings row gets the key and status.
            ' Errors are not caught here.
            DatabaseConnection.Execute("", "UPDATE MasterSettings SET LicenseKey=@k, LicenseStatus=@s",
                "@k", objMasterSettings.License, "@s", objMasterSettings.LicenseStatus)
        End Sub

    End Class

End Namespace
