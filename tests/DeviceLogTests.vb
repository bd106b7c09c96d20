Imports System.Net
Imports System.Text.RegularExpressions

Public Class DeviceLogTests

    ''' <summary>
    ''' xUnit creates a new instance for each test, so every test gets its own eight-character tag.
    ''' The tag is appended to names, user ids and serials, and RowOf adds it back when matching.
    ''' </summary>
    Private ReadOnly Tag As String = Guid.NewGuid().ToString("N").Substring(0, 8)

    Private Function AddDevice(ByVal name As String) As Integer
        ' RETURNING DeviceId yields the new id from the same statement.
        Return CInt(Db.Scalar("INSERT INTO Devices (DeviceSName, DeviceFName, SerialNumber) VALUES (@n, @n, @s) RETURNING DeviceId",
            "@n", name & Tag, "@s", "LOG-" & name & Tag))
    End Function

    ''' <summary>Files a log in its month table as the background job does; returns its DeviceLogId.</summary>
    Private Function AddLog(ByVal deviceId As Integer, ByVal user As String, ByVal logDate As Date, ByVal c4 As String, ByVal c5 As String,
                            Optional ByVal photo As Byte() = Nothing) As Integer
        ' DeviceLogTable gives the month table's name; for April 2091 the link test expects
        ' devicelogs_4_2091. The name is concatenated into the INSERT because a table name cannot
        ' be a parameter.
        Dim table = CStr(Db.Scalar("SELECT DeviceLogTable(@m, @y)", "@m", logDate.Month, "@y", logDate.Year))
        ' FileName is user & ".jpg" only when a photo is given, and otherwise both columns are
        ' null.
        Return CInt(Db.Scalar("INSERT INTO " & table & " (DeviceId, UserId, LogDate, C4, C5, FileName, AttendancePhoto) " &
            "VALUES (@d, @u, @l, @c4, @c5, @f, @p) RETURNING DeviceLogId", "@d", deviceId, "@u", user & Tag, "@l", logDate,
            "@c4", c4, "@c5", c5, "@f", If(photo Is Nothing, CObj(DBNull.Value), user & ".jpg"), "@p", If(photo, CObj(DBNull.Value))))
    End Function

    ''' <summary>Picks year and month (the page then refills the day lists), then the range and terminal, and Go.</summary>
    Private Shared Function ShowLogs(ByVal year As String, ByVal month As String, ByVal device As String, ByVal fromDay As String, ByVal toDay As String,
                                     Optional ByVal b As Browser = Nothing) As Browser
        If b Is Nothing Then
            b = Browser.SignedIn()
            b.Open("Manage/DeviceLogList.aspx")
            ' Landing on the page itself, not a redirect, shows the session is signed in.
            Assert.Equal("/Manage/DeviceLogList.aspx", b.Url)
        End If
        b.PostBack("txtYear", year, "ddlMonth", month, "drp_Devices", device, "ddlFromDate", "1", "ddlToDate", "1")
        ' Passing an existing browser lets one session run several searches, as the
        ' year-validation test does.
        b.PostBack("txtYear", year, "ddlMonth", month, "drp_Devices", device, "ddlFromDate", fromDay, "ddlToDate", toDay, "btnGo", "Go")
        Return b
    End Function

    ''' <summary>The grid row showing this user's log, or Nothing.</summary>
    Private Function RowOf(ByVal b As Browser, ByVal user As String) As String
        ' Limiting the search to the Dg_DeviceLogs1 table ignores matches elsewhere on the page.
        ' Splitting on "<tr" yields one chunk per row, and the user's cell must equal user & Tag.
        Dim grid = Regex.Match(b.Html, "<table id=""Dg_DeviceLogs1"".*?</table>", RegexOptions.Singleline).Value
        Return Regex.Split(grid, "<tr").FirstOrDefault(Function(r) r.Contains(">" & user & Tag & "<"))
    End Function

    <Fact>
    Public Sub LogListShowsOneTerminalOrAllInTheDayRangeWithStateAndModeNames()
        Dim d1 = AddDevice("A"), d2 = AddDevice("B")
        ' For the range 5 to 6, 8:00 on the 5th and 11:59:59 PM on the 6th fall inside, while
        ' 11:59:59 PM on the 4th and midnight on the 7th fall outside, so the range spans whole
        ' days.
        AddLog(d1, "in", #3/5/2091 8:00:00 AM#, "1", "15")
        AddLog(d2, "other", #3/6/2091 11:59:59 PM#, "0", "1")
        AddLog(d1, "before", #3/4/2091 11:59:59 PM#, "0", "1")
        AddLog(d1, "after", #3/7/2091#, "0", "1")

        Dim b = ShowLogs("2091", "3", d1.ToString(), "5", "6")
        Assert.Matches("<select name=""drp_Devices"" id=""drp_Devices"">\s*<option value=""0"">All</option>", b.Html)
        Assert.Contains(">A" & Tag & "<", b.Html)
        Dim row = RowOf(b, "in")
        Assert.Contains(">Check-Out<", row)
        Assert.Contains(">Face<", row)
        Assert.Contains(">LOG-A" & Tag & "<", row)
        Assert.Null(RowOf(b, "other"))
        Assert.Null(RowOf(b, "before"))
        Assert.Null(RowOf(b, "after"))

        b = ShowLogs("2091", "3", "0", "5", "6")
        Assert.NotNull(RowOf(b, "in"))
        row = RowOf(b, "other")
        Assert.Contains(">Check-In<", row)
        Assert.Contains(">Fingerprint<", row)
        Assert.Null(RowOf(b, "before"))
        Assert.Null(RowOf(b, "after"))
    End Sub

    <Fact>
    Public Sub LogListRefusesShortOrNonNumericYearAndEmptiesForAMonthWithoutLogs()
        Dim d = AddDevice("Y")
        AddLog(d, "jan", #1/15/2093 7:00:00 AM#, "0", "1")
        Dim b = ShowLogs("2093", "1", "0", "1", "31")
        Assert.NotNull(RowOf(b, "jan"))
        ' A three-digit year, a non-numeric year, and the temperature button with a bad year are
        ' all refused with the same message.
        ShowLogs("209", "1", "0", "1", "31", b)
        Assert.Equal("Please enter valid year", b.TextOf("lblError"))
        ShowLogs("abcd", "2", "0", "1", "28", b)
        Assert.Equal("Please enter valid year", b.TextOf("lblError"))
        b.PostBack("txtYear", "abcd", "btnLogsWithTemp", "Logs with temperature and mask")
        Assert.Equal("Please enter valid year", b.TextOf("lblError"))
        ' February 2093 has no logs, so the error is cleared and the grid has no row checkboxes.
        ShowLogs("2093", "2", "0", "1", "28", b)
        Assert.Equal("", b.TextOf("lblError"))
        Assert.DoesNotContain("Dg_DeviceLogs1$sel", b.Html)
    End Sub

    <Fact>
    Public Sub LogWithPhotoLinksToPhotoPageShowingTheStoredPicture()
        Dim d = AddDevice("P")
        ' The photo is a few fixed bytes; the test only needs them back unchanged as base64.
        Dim photo As Byte() = {&HFF, &HD8, &HFF, &HE0, 1, 2, 3, 250}
        Dim withPhoto = AddLog(d, "photo", #4/10/2091 9:00:00 AM#, "0", "15", photo)
        Dim without = AddLog(d, "nophoto", #4/10/2091 9:05:00 AM#, "0", "15")

        Dim b = ShowLogs("2091", "4", d.ToString(), "1", "30")
        ' HtmlDecode turns &amp; in the href back into & before comparing.
        Dim link = WebUtility.HtmlDecode(Regex.Match(RowOf(b, "photo"), "href=""([^""]*)""").Groups(1).Value)
        Assert.Equal("ViewAttendancePhoto.aspx?TableName=devicelogs_4_2091&Id=" & withPhoto, link)
        Assert.DoesNotContain("ViewAttendancePhoto", RowOf(b, "nophoto"))

        b.Open("Manage/" & link)
        Assert.Contains("src=""data:image;base64," & Convert.ToBase64String(photo) & """", b.Html)
        ' A log without a photo still renders the img element but with no image data.
        b.Open("Manage/ViewAttendancePhoto.aspx?TableName=devicelogs_4_2091&Id=" & without)
        Assert.Contains("id=""img_Photo""", b.Html)
        Assert.DoesNotContain("data:image", b.Html)
        ' A browser that never signed in is sent to LogOut.aspx instead of seeing the photo.
        Dim stranger As New Browser
        stranger.Open("Manage/" & link)
        Assert.Equal("/LogOut.aspx", stranger.Url)
    End Sub

End Class
