' Stand-ins for the obout Window and Dialog controls (Flyout, EasyMenu and Combobox are in OboutGrid.vb):
' plain HTML containers. A Window is shown on load when VisibleOnLoad is set; script opens and closes it through
' the object named after its ID (Open(), Close()).
Imports System.Web.UI.WebControls

Namespace OboutInc.Window

    <ParseChildren(False), PersistChildren(True)>
    Public Class Window
        Inherits WebControl

        Public Property VisibleOnLoad As Boolean
        Public Property Title As String = ""

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            writer.Write("<div id=""" & ClientID & """ class=""window"" style=""display:" & If(VisibleOnLoad, "block", "none") & """>")
            If Title <> "" Then writer.Write("<h3>" & HttpUtility.HtmlEncode(Title) & "</h3>")
            RenderChildren(writer)
            writer.Write("</div><script type=""text/javascript"">var " & ClientID & "={Open:function(){document.getElementById('" & ClientID &
                "').style.display='block';},Close:function(){document.getElementById('" & ClientID & "').style.display='none';}};</script>")
        End Sub

    End Class

    Public Class Dialog
        Inherits Window
    End Class

End Namespace
