' Stand-in for the MSCaptcha control: a random code per page view, kept in session and shown as
' text (no image), checked by ValidateCaptcha.
Namespace MSCaptcha

    Public Class CaptchaControl
        Inherits WebControls.WebControl

        Private Shared ReadOnly Rng As New Random()

        Public Property UserValidated As Boolean

        Private ReadOnly Property SessionKey As String
            Get
                Return "MSCaptcha_" & UniqueID
            End Get
        End Property

        Public Sub ValidateCaptcha(ByVal Text As String)
            Dim code As Object = Context.Session(SessionKey)
            UserValidated = code IsNot Nothing AndAlso String.Equals(CStr(code), Text, StringComparison.OrdinalIgnoreCase)
        End Sub

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            Dim code As String = ""
            SyncLock Rng
                For i As Integer = 1 To 5
                    code &= "ABCDEFGHJKLMNPQRSTUVWXYZ23456789"(Rng.Next(32))
                Next
            End SyncLock
            Context.Session(SessionKey) = code
            writer.Write("<span id=""" & ClientID & """ class=""captcha"">" & code & "</span>")
        End Sub

    End Class

End Namespace
