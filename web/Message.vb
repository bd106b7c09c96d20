''' <summary>The last error caught in Application_Error, for ErrorPage.aspx to show.</summary>
Public Module Message
    Public strError As String
    Public strErrorStack As String
End Module
