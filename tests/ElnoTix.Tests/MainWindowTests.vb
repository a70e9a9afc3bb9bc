''' <summary>
''' The window as the program creates it, against the stand-ins: ConnectionID comes from the
''' Player's SerialNumber, which is "1" where the volume serial can't be read. Each test's own
''' thread shows, pumps and disposes its window.
''' </summary>
Public Class MainWindowTests

    Public Sub New()
        StartAsProgram()
    End Sub

    ''' <summary>
    ''' The not-licensed text is set last, by ApplyLicenseAsync at the end of LogOnAsync. Once it
    ''' appears, logon, sync, clean-up and the licence check have all run.
    ''' </summary>
    Private Function ShowAndLogOn() As frmMain
        Dim form As New frmMain
        form.Show()
        Assert.True(WaitFor(Function() form.lblMessage.Text = "This player is not licensed."))
        Return form
    End Function

    Private Function NothingPlays() As Boolean
        ' The check treats a Nothing result from Query as meaning no media-log row is still open.
        Return Query("SELECT MediaLoggingID FROM tblMediaLog WHERE Stopped IS NULL") Is Nothing
    End Function

    <Fact>
    Public Sub AListedPlayerLogsOnSyncsAndStopsAtTheLicenceCheck()
        Using form As frmMain = ShowAndLogOn()
            Assert.Equal({"LogOn", "StartSync", "StopSync", "CheckLicense"}, Activities())
            Assert.True(File.Exists(Path.Combine(LocalVideoPath, "welcome.mp4")))
            Assert.Equal(ColorTranslator.FromHtml("#203040"), form.BackColor)
            ' The failed licence check stops the control, and the Stopped state change closes
            ' whatever media row was open.
            Assert.True(WaitFor(AddressOf NothingPlays))
        End Using
    End Sub

    <Fact>
    Public Sub AnUnlistedPlayerShowsItsConnectionID()
        ' Moving the row makes ConnectionIDListed fail. The Finally block puts it back so that
        ' later tests still find player 1.
        Query("UPDATE tblPlayers SET ConnectionID = 'moved' WHERE ConnectionID = '1'")
        Try
            Using form As New frmMain
                form.Show()
                Assert.True(WaitFor(Function() form.lblMessage.Text = "Connection ID: 1"))
                ' LogOnAsync returns before InitializeAsync in this case, so no activity is
                ' written.
                Assert.Empty(Activities())
            End Using
        Finally
            Query("UPDATE tblPlayers SET ConnectionID = '1' WHERE ConnectionID = 'moved'")
        End Try
    End Sub

    <Fact>
    Public Sub ThePlaylistFillsThePlayerWithTheFilesOnDiskAndIsLogged()
        Using form As frmMain = ShowAndLogOn()
            ' Calling LoadPlaylistAsync directly loads the playlist even though the licence check
            ' failed.
            Dim loading As Task = form.LoadPlaylistAsync()
            Assert.True(WaitFor(Function() loading.IsCompleted))
            With form.AxWindowsMediaPlayer1.currentPlaylist
                ' retired.mp4 is listed but not on disk.
                Assert.Equal({"welcome", "offers"}, Enumerable.Range(0, .count).Select(Function(i) .item(i).name))
            End With
            ' The Playlist column receives the /Playlist/Name text that LoadPlaylistAsync passes
            ' to PlayerStartPlaylistAsync.
            Assert.Equal("Shop window", Query("SELECT Playlist FROM tblPlayers WHERE ConnectionID = '1'").Rows(0)("Playlist"))
        End Using
    End Sub

    <Fact>
    Public Sub EachPlayedItemLeavesAClosedMediaLogRow()
        Using form As frmMain = ShowAndLogOn()
            form.LoadPlaylistAsync()
            ' After the 2-second item clock, MediaEnded fires and PlayerStopMediaAsync fills in
            ' Stopped for the welcome.mp4 row.
            Assert.True(WaitFor(Function() Query("SELECT MediaLoggingID FROM tblMediaLog WHERE FileName = 'welcome.mp4' AND Stopped IS NOT NULL") IsNot Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub TheKeepAliveCarriesOutEachCommand()
        Using form As frmMain = ShowAndLogOn()
            ' tmrKeepAlive reads the Instruction through SpecialCommand on its next tick, so each
            ' step waits for the effect to appear.
            Query("UPDATE tblPlayers SET Instruction = '2' WHERE ConnectionID = '1'")
            Assert.True(WaitFor(Function() Not form.myOperatingSystem.IsMonitorOn))
            Query("UPDATE tblPlayers SET Instruction = '3' WHERE ConnectionID = '1'")
            Assert.True(WaitFor(Function() form.myOperatingSystem.IsMonitorOn))
            ' Deleting welcome.mp4 first shows that the "1" command really syncs, because the file
            ' only returns through the download.
            File.Delete(Path.Combine(LocalVideoPath, "welcome.mp4"))
            Query("UPDATE tblPlayers SET Instruction = '1' WHERE ConnectionID = '1'")
            Assert.True(WaitFor(Function() File.Exists(Path.Combine(LocalVideoPath, "welcome.mp4"))))
            ' The three command messages must appear in the same order the instructions were
            ' given.
            Assert.Equal({"Command: monitor off", "Command: monitor on", "Command: sync"},
                         Query("SELECT Message FROM tblPlayerEvents WHERE EventType = 1 ORDER BY EventID").Rows.Cast(Of DataRow).Select(Function(r) r("Message")))
        End Using
    End Sub

    <Fact>
    Public Sub ClosingLogsOff()
        Using form As frmMain = ShowAndLogOn()
            form.Close()
            ' frmMain_FormClosing calls LogOff, so it is the last activity recorded.
            Assert.Equal("LogOff", Activities().Last())
        End Using
    End Sub

End Class
