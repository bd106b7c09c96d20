''' <summary>
''' Exercises the terminal polling page getrequest.aspx by seeding Devices, DeviceActivation and
''' DeviceCommands rows directly, then reading both the plain-text reply and the Status each queued
''' command is left with. NewTerminal gives every test a serial number of its own, with or without a
''' matching activation row. Queue stores a command with a chosen creation time and returns its id,
''' which StatusOf then uses to read the outcome. Together the tests show that an activated terminal
''' receives its pending recent commands once, while commands for unactivated or unknown terminals,
''' or older than a day, are never sent and get an error or expiry status instead.
''' </summary>
Public Class PollingTests

    ''' <summary>A terminal with its own serial number and activation code; activated when a DeviceActivation row matches.</summary>
    Private Shared Function NewTerminal(ByVal activated As Boolean) As String
        ' "PT" plus 12 hex digits gives a serial number no other test uses.
        Dim sn = "PT" & Guid.NewGuid().ToString("N").Substring(0, 12)
        Db.Query("INSERT INTO Devices (SerialNumber, DeviceActivationCode) VALUES (@s, @c)", "@s", sn, "@c", "ACT-" & sn)
        If activated Then Db.Query("INSERT INTO DeviceActivation (SerialNumber, ActivationCode) VALUES (@s, @c)", "@s", sn, "@c", "ACT-" & sn)
        Return sn
    End Function

    Private Shared Function Queue(ByVal sn As String, ByVal command As String, ByVal created As Date) As Integer
        Return CInt(Db.Scalar("INSERT INTO DeviceCommands (SerialNumber, Title, DeviceCommand, CreationDate) VALUES (@s, 'Query', @c, @d) RETURNING DeviceCommandId",
            "@s", sn, "@c", command, "@d", created))
    End Function

    Private Shared Function StatusOf(ByVal id As Integer) As String
        Return CStr(Db.Scalar("SELECT Status FROM DeviceCommands WHERE DeviceCommandId=@id", "@id", id))
    End Function

    <Fact>
    Public Sub ActivatedTerminalGetsEachQueuedCommandOnce()
        Dim sn = NewTerminal(True)
        Dim id1 = Queue(sn, "C:UniqueId:DATA QUERY USERINFO PIN=1" & vbLf, Date.Now)
        Dim id2 = Queue(sn, "C:UniqueId:CHECK" & vbLf, Date.Now)
        Dim b As New Browser
        b.Open("getrequest.aspx?SN=" & sn)
        ' Commands arrive in id order, each with UniqueId replaced by its own DeviceCommandId, and
        ' the reply ends with OK and a line feed.
        Assert.Equal("C:" & id1 & ":DATA QUERY USERINFO PIN=1" & vbLf & "C:" & id2 & ":CHECK" & vbLf & "OK" & vbLf, b.Html)
        Assert.Equal("Sent", StatusOf(id1))
        Assert.IsType(Of DateTime)(Db.Scalar("SELECT LastPing FROM Devices WHERE SerialNumber=@s", "@s", sn))
        ' A second poll returns only OK: a command marked Sent is not handed out again.
        b.Open("getrequest.aspx?SN=" & sn)
        Assert.Equal("OK" & vbLf, b.Html)
    End Sub

    <Fact>
    Public Sub TerminalWithoutActivationGetsOnlyOkAndItsCommandsReadWError()
        Dim sn = NewTerminal(False)
        Dim id = Queue(sn, "C:UniqueId:CHECK" & vbLf, Date.Now)
        Dim b As New Browser
        b.Open("getrequest.aspx?SN=" & sn)
        Assert.Equal("OK" & vbLf, b.Html)
        Assert.Equal("W-Error", StatusOf(id))
        ' An unknown serial number is no error: no redirect, and its commands are not handed out either.
        Dim unknown = "PTX" & Guid.NewGuid().ToString("N").Substring(0, 12)
        Dim id2 = Queue(unknown, "C:UniqueId:CHECK" & vbLf, Date.Now)
        b.Open("getrequest.aspx?SN=" & unknown)
        ' Url equal to the requested address shows no redirect happened.
        Assert.Equal("/getrequest.aspx?SN=" & unknown, b.Url)
        Assert.Equal("OK" & vbLf, b.Html)
        Assert.Equal("W-Error", StatusOf(id2))
    End Sub

    <Fact>
    Public Sub CommandOlderThanADayReadsTimeExpired()
        Dim sn = NewTerminal(True)
        Dim old = Queue(sn, "C:UniqueId:OLD" & vbLf, Date.Now.AddDays(-2))
        ' 23 hours old falls inside the one-day window and 2 days outside it, so only the recent
        ' command is sent.
        Dim recent = Queue(sn, "C:UniqueId:RECENT" & vbLf, Date.Now.AddHours(-23))
        Dim b As New Browser
        b.Open("getrequest.aspx?SN=" & sn)
        Assert.Equal("C:" & recent & ":RECENT" & vbLf & "OK" & vbLf, b.Html)
        Assert.Equal("Time Expired", StatusOf(old))
        Assert.Equal("Sent", StatusOf(recent))
    End Sub

End Class
