' Stand-in for the maker's device activation web service (its generated proxy). The real service is
' not available, so this one always refuses and makes no network call.
Namespace DeviceActivationReference

    Public Class DeviceActivationCodeWebService
        Implements IDisposable

        Public Property Timeout As Integer

        ''' <summary>Refuses every terminal: returns the refusal text and leaves the code as it is.</summary>
        Public Function CheckForDeviceActivationCode(ByVal SourceTable As DataTable, ByRef DeviceActivationCode As String) As String
            Return "Device activation refused: the activation service is not available."
        End Function

        ''' <summary>Returns "": no password on the old cryptography can be converted.</summary>
        Public Function GetEncryptedMD5Password(ByVal Password As String, ByRef OutPassword As String) As String
            Return ""
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
