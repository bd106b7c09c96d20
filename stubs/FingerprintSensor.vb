' Stand-in for the fingerprint sensor and its capture script, a device this machine lacks: instead of
' scanning, a finger id (0-9) is chosen and its template typed in. The fingers, starting from those
' stored (TemplateDBField / FingerIdDBField, comma separated), are kept in the page's fields
' TemplateField / FingerIdField as "[t1,t2]" / "[6,7]", as the sensor's script leaves them.
Namespace FingerprintSensor

    Public Class Sensor
        Inherits WebControls.WebControl

        Public Property TemplateField As String = "fingerTemplate10"
        Public Property FingerIdField As String = "fingerId"
        Public Property TemplateDBField As String = "fingerTemplate10DB"
        Public Property FingerIdDBField As String = "fingerIdDB"

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            Dim id As String = ClientID
            writer.Write("<div id=""" & id & """ class=""fingersensor"">Finger <select id=""" & id & "_finger"">")
            For i As Integer = 0 To 9
                writer.Write("<option>" & i & "</option>")
            Next
            writer.Write("</select> Template <input type=""text"" id=""" & id & "_template"" size=""40"" /> " &
                "<input type=""button"" value=""Capture"" onclick=""" & id & ".capture()"" /> " &
                "<input type=""button"" value=""Remove all"" onclick=""" & id & ".clear()"" /> " &
                "Fingers: <span id=""" & id & "_list""></span></div>")
            writer.Write("<script type=""text/javascript"">var " & id & " = (function () {" &
                "var t = [], f = [], el = function (x) { return document.getElementById(x); };" &
                "function show() { el('" & TemplateField & "').value = '[' + t.join(',') + ']'; el('" & FingerIdField & "').value = '[' + f.join(',') + ']'; el('" & id & "_list').innerHTML = f.join(', '); }" &
                "window.addEventListener('load', function () { var a = el('" & TemplateDBField & "').value, b = el('" & FingerIdDBField & "').value;" &
                " if (a != '') { t = a.split(','); f = b.split(','); } show(); });" &
                "return { capture: function () { var v = el('" & id & "_template').value.replace(/[\s,\[\]]/g, ''), n = el('" & id & "_finger').value, i = f.indexOf(n);" &
                " if (v == '') return; if (i >= 0) { t.splice(i, 1); f.splice(i, 1); } t.push(v); f.push(n); el('" & id & "_template').value = ''; show(); }," &
                " clear: function () { t = []; f = []; show(); } }; })();</script>")
        End Sub

    End Class

End Namespace
