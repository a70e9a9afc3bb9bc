''' <summary>
''' Tests FTPService's sync, upload and CleanUpFiles, judged only by the files on disk, the remote
''' player folder and the tblPlayers row with ConnectionID '1'. xUnit makes a new instance for each
''' test, so the constructor's StartAsProgram call runs before every test. Each test then lays down
''' the local files it needs in LocalVideoPath or a new folder, calls one FTPService method, and
''' checks what is left afterwards.
''' </summary>
Public Class FTPServiceTests

    Private ReadOnly ftp As New FTPService

    Public Sub New()
        StartAsProgram()
    End Sub

    ''' <summary>
    ''' Sorting the names lets the asserts compare arrays without depending on the order the file
    ''' system lists them in.
    ''' </summary>
    Private Function FileNames(folder As String) As String()
        Return Directory.GetFiles(folder).Select(AddressOf Path.GetFileName).OrderBy(Function(n) n).ToArray()
    End Function

    <Fact>
    Public Sub SyncMirrorsTheRemoteFilesAndDeletesALocalExtra()
        Dim old As String = Path.Combine(LocalVideoPath, "old.mp4")
        File.WriteAllText(old, "old")
        ' The sync runs on another thread so that this thread can poll SyncInProgress while the
        ' transfer is still going on.
        Dim sync As Task = Task.Run(Sub() ftp.sync(1, ftp.FTPServer, ftp.FTPUsername, ftp.FTPPassword, LocalVideoPath, "/public_html/players"))
        ' The sync stays in progress, which holds off CleanUpFiles, until the last file is in and
        ' the extra is gone.
        Dim started, clearedEarly As Boolean
        ' Busy-polls until the sync ends. started latches the first time the flag is seen set, and
        ' clearedEarly records that the flag went off again while old.mp4 had not yet been
        ' deleted.
        While Not sync.IsCompleted
            Dim inProgress As Boolean = ftp.SyncInProgress()
            If started AndAlso Not inProgress AndAlso File.Exists(old) Then clearedEarly = True
            started = started OrElse inProgress
        End While
        sync.Wait()
        Assert.False(clearedEarly)
        Assert.Equal({"offers.mp4", "playlist.xml", "welcome.mp4"}, FileNames(LocalVideoPath))
        Assert.Equal(File.ReadAllText(PlayerFolder & "/files/welcome.mp4"), File.ReadAllText(Path.Combine(LocalVideoPath, "welcome.mp4")))
        ' The same Status value is expected after a good sync and after a failed one.
        Assert.Equal("2", Query("SELECT Status FROM tblPlayers WHERE ConnectionID = '1'").Rows(0)("Status"))
    End Sub

    <Fact>
    Public Sub AWrongPasswordReachesTheCallerOfSync()
        ftp.FTPPassword = "wrong"
        ' A wrong password must surface as an exception from sync itself and leave LocalVideoPath
        ' empty.
        Assert.ThrowsAny(Of Exception)(Sub() ftp.sync(1, ftp.FTPServer, ftp.FTPUsername, ftp.FTPPassword, LocalVideoPath, "/public_html/players"))
        Assert.Empty(Directory.GetFiles(LocalVideoPath))
        Assert.Equal("2", Query("SELECT Status FROM tblPlayers WHERE ConnectionID = '1'").Rows(0)("Status"))
    End Sub

    <Fact>
    Public Sub UploadPutsTheFileIntoTheFolderAndRemovesTheLocalCopyOrThrows()
        Dim thumbnail As String = Path.Combine(NewFolder(), "upload.jpg")
        File.WriteAllText(thumbnail, "thumbnail")
        ' The remote path ends in "/", so the file keeps its own name inside the thumbnail folder.
        ' A failed upload must leave the local copy in place.
        Assert.ThrowsAny(Of Exception)(Sub() ftp.upload("1", "127.0.0.1", FtpAccount, "wrong", "/public_html/players/1/thumbnail/", thumbnail))
        Assert.True(File.Exists(thumbnail))
        ftp.upload("1", "127.0.0.1", FtpAccount, FtpAccount, "/public_html/players/1/thumbnail/", thumbnail)
        Assert.False(File.Exists(thumbnail))
        Assert.Equal("thumbnail", File.ReadAllText(PlayerFolder & "/thumbnail/upload.jpg"))
    End Sub

    <Fact>
    Public Sub CleanUpDeletesOnlyTheFilesThePlaylistDoesNotName()
        File.Copy(PlayerFolder & "/files/playlist.xml", Path.Combine(LocalVideoPath, "playlist.xml"))
        File.WriteAllText(Path.Combine(LocalVideoPath, "welcome.mp4"), "named")
        File.WriteAllText(Path.Combine(LocalVideoPath, "stray.mp4"), "not named")
        ' The copied playlist names welcome.mp4, so only stray.mp4 is expected to go.
        ftp.CleanUpFiles()
        Assert.Equal({"playlist.xml", "welcome.mp4"}, FileNames(LocalVideoPath))
    End Sub

    <Fact>
    Public Sub AMediaEntryWithFewerThanSixChildrenAbortsTheCleanUp()
        File.WriteAllText(Path.Combine(LocalVideoPath, "playlist.xml"),
                          "<Playlist><Medias><Media><MediaID>1</MediaID><Source>a.mp4</Source></Media></Medias></Playlist>")
        File.WriteAllText(Path.Combine(LocalVideoPath, "stray.mp4"), "not named")
        ' The entry has two children, so reading the sixth one fails. Because stray.mp4 must
        ' survive, the whole playlist is read before anything is deleted.
        Assert.ThrowsAny(Of Exception)(Sub() ftp.CleanUpFiles())
        Assert.Equal({"playlist.xml", "stray.mp4"}, FileNames(LocalVideoPath))
    End Sub

End Class
