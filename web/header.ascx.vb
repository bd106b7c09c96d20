''' <summary>The header that the Manage pages place at their top.</summary>
Partial Public Class header
    Inherits System.Web.UI.UserControl
End Class
