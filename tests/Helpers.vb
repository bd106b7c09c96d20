Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports Npgsql

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A browser session against the served program: cookies, redirects and Web Forms postbacks.</summary>
Public Class Browser
    ''' <summary>
    ''' Read once from the EBIO_URL environment variable; every request path, Referer and form
    ''' action is resolved against it.
    ''' </summary>
    Public Shared ReadOnly BaseUrl As String = Environment.GetEnvironmentVariable("EBIO_URL")
    ''' <summary>
    ''' One container per Browser instance, so each instance is a separate session; tests create a
    ''' new Browser to act as a fresh visitor.
    ''' </summary>
    Public ReadOnly Cookies As New CookieContainer
    ''' <summary>
    ''' Path and query of the last page actually received, after any redirects; it serves as the
    ''' next Referer and as the base for the form action.
    ''' </summary>
    Public Property Url As String = ""
    Public Property Html As String = ""
    ''' <summary>Where the last request was first redirected to (as the Location header says), or "".</summary>
    Public Property Redirect As String = ""

    ''' <summary>
    ''' Passing a body makes the request a form POST, otherwise it is a GET; redirected is True only
    ''' on the recursive calls below, so Redirect keeps the first Location of a chain.
    ''' </summary>
    Public Function Open(ByVal path As String, Optional ByVal body As String = Nothing, Optional ByVal redirected As Boolean = False) As String
        If Not redirected Then Redirect = ""
        Dim req = CType(WebRequest.Create(New Uri(New Uri(BaseUrl), path)), HttpWebRequest)
        req.CookieContainer = Cookies
        ' Redirects are followed by hand so the first Location can be recorded and each hop goes
        ' through the same cookie container.
        req.AllowAutoRedirect = False
        If Url <> "" Then req.Referer = New Uri(New Uri(BaseUrl), Url).ToString()
        If body IsNot Nothing Then
            req.Method = "POST"
            req.ContentType = "application/x-www-form-urlencoded"
            Dim bytes = Encoding.UTF8.GetBytes(body)
            Using s = req.GetRequestStream()
                s.Write(bytes, 0, bytes.Length)
            End Using
        End If
        Dim resp As HttpWebResponse
        Try
            resp = CType(req.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            resp = CType(ex.Response, HttpWebResponse)
        End Try
        ' Any 3xx status counts, e.g. 302 \ 100 = 3; the next hop is always a GET with no body,
        ' even after a POST.
        If CInt(resp.StatusCode) \ 100 = 3 Then
            Dim location = resp.Headers("Location")
            resp.Close()
            If Redirect = "" Then Redirect = location
            ' Location may be relative, so it is resolved against the URI of the response that
            ' sent it.
            Return Open(New Uri(resp.ResponseUri, location).PathAndQuery, Nothing, True)
        End If
        Using reader As New StreamReader(resp.GetResponseStream())
            ' Url and Html change only on a final, non-redirect response.
            Url = resp.ResponseUri.PathAndQuery
            Html = reader.ReadToEnd()
        End Using
        Return Html
    End Function

    ''' <summary>
    ''' Posts the current page's form back with its hidden fields, the given fields on top (a field may
    ''' repeat, as ticked grid rows do).
    ''' </summary>
    Public Function PostBack(ByVal ParamArray fields() As String) As String
        ' Even positions hold names and odd positions their values.
        Dim names = fields.Where(Function(f, i) i Mod 2 = 0).ToList()
        Dim values As New List(Of String)
        ' Matches hidden inputs with name and id in either order and an optional value; a hidden
        ' field whose name the caller also passes is left out, so the caller's value replaces it
        ' instead of both being sent.
        For Each m As Match In Regex.Matches(Html, "<input type=""hidden"" (?:name=""([^""]+)"" id=""[^""]*""|id=""[^""]*"" name=""([^""]+)"")(?: value=""([^""]*)"")?")
            Dim name = m.Groups(1).Value & m.Groups(2).Value
            ' The value is HTML-decoded as written in the page, then URL-encoded for the form
            ' body.
            If Not names.Contains(name) Then values.Add(WebUtility.UrlEncode(name) & "=" & WebUtility.UrlEncode(WebUtility.HtmlDecode(m.Groups(3).Value)))
        Next
        ' Stepping by two stops at Length - 2, so a trailing name without a value is not posted.
        For i = 0 To fields.Length - 2 Step 2
            values.Add(WebUtility.UrlEncode(fields(i)) & "=" & WebUtility.UrlEncode(fields(i + 1)))
        Next
        Dim action = WebUtility.HtmlDecode(Regex.Match(Html, "<form [^>]*action=""([^""]*)""").Groups(1).Value)
        ' The action is resolved against the current page's path, so a page under Manage/ with a
        ' relative action posts back under Manage/.
        Dim target = New Uri(New Uri(New Uri(BaseUrl), Url), action).PathAndQuery
        Return Open(target, String.Join("&", values))
    End Function

    ''' <summary>The text of the element with this id.</summary>
    Public Function TextOf(ByVal id As String) As String
        ' Captures only the text between the element's opening tag and the next <, so the
        ' element's content must be plain text; a missing element reads as "".
        Return WebUtility.HtmlDecode(Regex.Match(Html, "id=""" & id & """[^>]*>([^<]*)<").Groups(1).Value)
    End Function

    ''' <summary>Signs in through Default.aspx as its script would: the password as nonce + Base64.</summary>
    Public Function SignIn(Optional ByVal login As String = "admin", Optional ByVal password As String = "Admin@123", Optional ByVal code As String = Nothing) As String
        Open("Default.aspx")
        ' The login page script puts a numeric nonce in front of the password; it is read from
        ' this page load, so each sign-in uses the current session's nonce.
        Dim nonce = Regex.Match(Html, "pwd.value = '(\d+)'").Groups(1).Value
        ' Without a given code the captcha text shown on the page is used, so only a test passing
        ' its own code meets the captcha refusal.
        If code Is Nothing Then code = TextOf("Captcha1")
        ' An empty password is posted as empty, not as the nonce alone, so the server's
        ' missing-password check is the one reached.
        Dim encoded = If(password = "", "", nonce & Convert.ToBase64String(Encoding.UTF8.GetBytes(password)))
        Return PostBack("txt_LoginName", login, "Txt_Password", encoded, "txtCaptcha", code, "Btn_Ok", "Login")
    End Function

    ''' <summary>A signed-in session past the evaluation page, as the program's own pages leave it.</summary>
    Public Shared Function SignedIn() As Browser
        Dim b As New Browser
        b.SignIn()
        ' Sign-in during evaluation stops on the evaluation page; posting its Continue button
        ' completes the session.
        b.PostBack("btn_Continue", "Continue")
        Return b
    End Function
End Class

''' <summary>The test database that the served program uses.</summary>
Public Class Db
    Public Shared ReadOnly ConnectionString As String = Environment.GetEnvironmentVariable("EBIO_DB")

    Public Shared Function Query(ByVal sql As String, ByVal ParamArray args() As Object) As DataTable
        Using conn As New NpgsqlConnection(ConnectionString), cmd As New NpgsqlCommand(sql, conn)
            conn.Open()
            For i = 0 To args.Length - 2 Step 2
                cmd.Parameters.AddWithValue(CStr(args(i)), args(i + 1))
            Next
            Dim dt As New DataTable
            dt.Load(cmd.ExecuteReader())
            Return dt
        End Using
    End Function

    Public Shared Function Scalar(ByVal sql As String, ByVal ParamArray args() As Object) As Object
        Dim dt = Query(sql, args)
        ' Returns the first column of the first row, or Nothing when no row comes back.
        Return If(dt.Rows.Count = 0, Nothing, dt.Rows(0)(0))
    End Function
End Class
