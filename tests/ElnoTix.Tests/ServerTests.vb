''' <summary>
''' Tests the Server calls against the database web API and FTP server, reading each result back
''' through Query from TestSupport. xUnit builds a new instance for every test, so the constructor's
''' StartAsProgram call runs before each one. That call resets the globals, sets ConnectionID to
''' "1", and empties the activity, event and media tables. Tests that switch ConnectionID or
''' IsDebugging to reach a refusal path can therefore leave them changed.
''' </summary>
Public Class ServerTests

    Public Sub New()
        StartAsProgram()
    End Sub

    Private Function Events() As String()
        ' Joining EventType and Message gives rows such as "1 an event", and ordering by EventID
        ' keeps them in logging order.
        Return Query("SELECT CONCAT(EventType, ' ', Message) AS E FROM tblPlayerEvents ORDER BY EventID").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("E"))).ToArray()
    End Function

    <Fact>
    Public Sub InitializeAsyncLogsOnAndSyncs()
        Assert.Equal("1", myServer.InitializeAsync().Result)
        Assert.Equal({"1", "1", "/public_html/players"}, {CustomerID, PlayerID, RemotePath})
        Assert.Equal({"#203040", "3", "4", "30"}, {BackGroundColor, IntervalKeepAlive, IntervalThumbnailUpload, IntervalLicenseCheck})
        Assert.True(IsDebugging)
        Assert.True(File.Exists(Path.Combine(LocalVideoPath, "offers.mp4")))
        ' Activities leaves out KeepAlive rows, so only the logon and the sync pair are expected
        ' here.
        Assert.Equal({"LogOn", "StartSync", "StopSync"}, Activities())
        Dim player As DataRow = Query("SELECT Status, Platform FROM tblPlayers WHERE ConnectionID = '1'").Rows(0)
        Assert.Equal({"2", "1"}, {player("Status"), player("Platform")})
    End Sub

    <Fact>
    Public Sub ConnectionIDListedTellsListedFromUnlisted()
        Assert.True(myServer.ConnectionIDListed())
        ' An id with no tblPlayers row, used to reach the not-listed path.
        ConnectionID = "unlisted"
        Assert.False(myServer.ConnectionIDListed())
    End Sub

    <Fact>
    Public Sub TheLicenceCheckRefuses()
        ' A Nothing result is the refusal, yet the attempt is still logged as a CheckLicense
        ' activity.
        Assert.Null(myServer.CheckLicenseASync().Result)
        Assert.Equal({"CheckLicense"}, Activities())
    End Sub

    <Fact>
    Public Sub SpecialCommandReturnsAPendingInstructionAndClearsIt()
        Query("UPDATE tblPlayers SET Instruction = '1' WHERE ConnectionID = '1'")
        ' Instruction "1" is handed out once and then cleared to "", while "0" below stays set and
        ' returns on every call.
        Assert.Equal("1", myServer.SpecialCommand())
        Assert.Equal("", myServer.SpecialCommand())
        Query("UPDATE tblPlayers SET Instruction = '0' WHERE ConnectionID = '1'")
        Assert.Equal("0", myServer.SpecialCommand())
        Assert.Equal("0", myServer.SpecialCommand())
        ConnectionID = "unlisted"
        Assert.Equal("", myServer.SpecialCommand())
    End Sub

    <Fact>
    Public Sub AStartedMediaIsClosedByItsId()
        ' The returned id is expected to be the MediaLoggingID of the row this call inserts.
        Dim id As String = myServer.PlayerStartMediaAsync("welcome.mp4").Result
        Dim row As DataRow = Query("SELECT MediaLoggingID, FileName FROM tblMediaLog").Rows(0)
        Assert.Equal({id, "welcome.mp4"}, {row("MediaLoggingID"), row("FileName")})
        myServer.PlayerStopMediaAsync(id).Wait()
        ' Query gives Nothing when no row comes back, so a non-null result means the row now has
        ' Stopped set.
        Assert.NotNull(Query("SELECT MediaLoggingID FROM tblMediaLog WHERE Stopped IS NOT NULL"))
    End Sub

    <Fact>
    Public Sub KeepAlivePlaylistAndLogCallsLeaveTheirRows()
        myServer.KeepAliveAsync().Wait()
        myServer.PlayerStartPlaylistAsync("Lobby").Wait()
        Assert.Equal("Lobby", Query("SELECT Playlist FROM tblPlayers WHERE ConnectionID = '1'").Rows(0)("Playlist"))
        Assert.Equal({"KeepAlive", "StartPlaylist"}, Query("SELECT Activity FROM tblPlayerActivity ORDER BY ActivityID").Rows.Cast(Of DataRow).Select(Function(r) r("Activity")))
        myServer.LogEvent("an event")
        myServer.LogError("an error")
        myServer.LogAudit("an audit")
        ' With debugging off, LogAudit writes no event row, which leaves three rows with types 1,
        ' 2 and 9.
        IsDebugging = False
        myServer.LogAudit("not audited")
        Assert.Equal({"1 an event", "2 an error", "9 an audit"}, Events())
        ' The audit line also reaches the log file, with a tab before the message.
        Assert.Contains(vbTab & "an audit", File.ReadAllText(myLogging.LogFile))
    End Sub

    <Fact>
    Public Sub ThumbnailAsyncUploadsIntoThePlayersThumbnailFolder()
        Dim thumbnail As String = Path.Combine(NewFolder(), "server-thumbnail.jpg")
        File.WriteAllText(thumbnail, "screenshot")
        Assert.Equal("1", myServer.ThumbnailAsync(thumbnail).Result)
        ' The upload is read back from the FTP root on disk, kept under its own file name.
        Assert.Equal("screenshot", File.ReadAllText(PlayerFolder & "/thumbnail/server-thumbnail.jpg"))
        ConnectionID = "unlisted"
        Assert.Equal("", myServer.ThumbnailAsync(thumbnail).Result)
    End Sub

    <Fact>
    Public Sub ConvertJsonStringToDataSetReturnsTheRowsOrNothing()
        Dim rows As DataTable = myServer.ConvertJsonStringToDataSet("{""status"":""ok"",""data"":[{""A"":""x""},{""A"":""y""}]}")
        Assert.Equal({"x", "y"}, rows.Rows.Cast(Of DataRow).Select(Function(r) r("A")))
        ' An empty data array yields Nothing rather than an empty table, and a Nothing string
        ' throws ArgumentException.
        Assert.Null(myServer.ConvertJsonStringToDataSet("{""status"":""ok"",""data"":[]}"))
        Assert.Throws(Of ArgumentException)(Function() myServer.ConvertJsonStringToDataSet(Nothing))
    End Sub

End Class
