''' <summary>
''' The player's full-screen window. It creates the process-wide objects of Globals, logs on once
''' the Connection ID is listed, and runs the keep-alive, thumbnail and licence timers.
''' </summary>
Public Class frmMain

    Private myPlayer As Player
    Friend myOperatingSystem As OperatingSystem
    Private IsLicensed As Boolean

    Private Async Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        myLogging = New Logging("ValneRio", "ElnoTix", System.Reflection.Assembly.GetExecutingAssembly().GetName.Version.ToString)
        myServer = New Server
        myPlayer = New Player With {.VideoPlayerControl = AxWindowsMediaPlayer1}
        myOperatingSystem = New OperatingSystem
        ConnectionID = myPlayer.SerialNumber
        Dim ProgramFolder As String = AppDomain.CurrentDomain.BaseDirectory
        LocalVideoPath = IO.Path.Combine(ProgramFolder, "Videos")
        LocalThumbnailPath = IO.Path.Combine(ProgramFolder, "Thumbnails")
        IO.Directory.CreateDirectory(LocalVideoPath)
        IO.Directory.CreateDirectory(LocalThumbnailPath)
        myOperatingSystem.DisableScreenSaver()
        AxWindowsMediaPlayer1.settings.setMode("loop", True)
        myPlayer.Intro = IO.Path.Combine(ProgramFolder, "intro.mp4")
        myPlayer.PlayIntro()
        Await LogOnAsync()
    End Sub

    ''' <summary>
    ''' An unlisted Connection ID is shown on screen and asked for again by tmrRegistration. A
    ''' listed one logs on and syncs, takes the player's settings, cleans up and checks the licence.
    ''' </summary>
    Private Async Function LogOnAsync() As Task
        Try
            If Not myServer.ConnectionIDListed() Then
                lblMessage.Text = "Connection ID: " & ConnectionID
                tmrRegistration.Start()
                Return
            End If
            lblMessage.Text = ""
            Await myServer.InitializeAsync()
            Me.BackColor = ColorTranslator.FromHtml(BackGroundColor)
            ' The intervals come in seconds.
            tmrKeepAlive.Interval = CInt(IntervalKeepAlive) * 1000
            tmrThumbnail.Interval = CInt(IntervalThumbnailUpload) * 1000
            tmrLicense.Interval = CInt(IntervalLicenseCheck) * 1000
            tmrKeepAlive.Start()
            tmrThumbnail.Start()
            tmrLicense.Start()
            Await myServer.CleanUpFilesAsync()
            Await ApplyLicenseAsync()
        Catch ex As Exception
            myServer.LogError(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Not licensed: playback stops and the window says so. Licensed again: the playlist plays.
    ''' </summary>
    Private Async Function ApplyLicenseAsync() As Task
        Dim WasLicensed As Boolean = IsLicensed
        IsLicensed = (Await myServer.CheckLicenseASync()) IsNot Nothing
        If Not IsLicensed Then
            AxWindowsMediaPlayer1.Ctlcontrols.stop()
            lblMessage.Text = "This player is not licensed."
            lblMessage.Visible = True
        ElseIf Not WasLicensed Then
            lblMessage.Visible = False
            Await LoadPlaylistAsync()
        End If
    End Function

    ''' <summary>
    ''' Fills the player from playlist.xml in LocalVideoPath, where the sixth child of each media
    ''' names its file; a file that is not on disk is skipped. The playlist plays round and round.
    ''' </summary>
    Friend Async Function LoadPlaylistAsync() As Task
        Try
            Dim xmldocPlaylist As New Xml.XmlDocument
            xmldocPlaylist.Load(IO.Path.Combine(LocalVideoPath, "playlist.xml"))
            AxWindowsMediaPlayer1.Ctlcontrols.stop()
            myPlayer.PlaylistClear()
            For Each media As Xml.XmlNode In xmldocPlaylist.GetElementsByTagName("Medias")(0).ChildNodes
                Dim mediafile As String = IO.Path.Combine(LocalVideoPath, IO.Path.GetFileName(media.ChildNodes(5).InnerText))
                If IO.File.Exists(mediafile) AndAlso Not myPlayer.PlaylistContains(mediafile) Then
                    myPlayer.PlaylistAppendItem(mediafile)
                End If
            Next
            If myPlayer.PlaylistCount > 0 Then AxWindowsMediaPlayer1.Ctlcontrols.play()
            Await myServer.PlayerStartPlaylistAsync(xmldocPlaylist.SelectSingleNode("/Playlist/Name").InnerText)
        Catch ex As Exception
            myServer.LogError(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Logs each media item: its start opens a row whose id is kept in MediaID, and its end or a
    ''' stop closes that row.
    ''' </summary>
    Private Async Sub AxWindowsMediaPlayer1_PlayStateChange(sender As Object, e As AxWMPLib._WMPOCXEvents_PlayStateChangeEvent) Handles AxWindowsMediaPlayer1.PlayStateChange
        Try
            Select Case e.newState
                Case 3 ' Playing
                    MediaID = Await myServer.PlayerStartMediaAsync(myPlayer.PlaylistCurrentMedia)
                Case 1, 8 ' Stopped, MediaEnded
                    Await myServer.PlayerStopMediaAsync(MediaID)
            End Select
        Catch ex As Exception
            myServer.LogError(ex.Message)
        End Try
    End Sub

    Private Async Sub tmrRegistration_Tick(sender As Object, e As EventArgs) Handles tmrRegistration.Tick
        tmrRegistration.Stop()
        Await LogOnAsync()
    End Sub

    ''' <summary>
    ''' Keeps the connection alive, then carries out the special command that is waiting: "1"
    ''' syncs now, "2" turns the monitor off, "3" turns it on.
    ''' </summary>
    Private Async Sub tmrKeepAlive_Tick(sender As Object, e As EventArgs) Handles tmrKeepAlive.Tick
        tmrKeepAlive.Stop()
        Try
            Await myServer.KeepAliveAsync()
            Select Case myServer.SpecialCommand()
                Case "1"
                    myServer.LogEvent("Command: sync")
                    Await myServer.SyncFTPAsync()
                    Await myServer.CleanUpFilesAsync()
                    If IsLicensed Then Await LoadPlaylistAsync()
                Case "2"
                    myServer.LogEvent("Command: monitor off")
                    myOperatingSystem.TurnMonitorOff()
                Case "3"
                    myServer.LogEvent("Command: monitor on")
                    myOperatingSystem.TurnMonitorOn()
            End Select
        Catch ex As Exception
            myServer.LogError(ex.Message)
        Finally
            tmrKeepAlive.Start()
        End Try
    End Sub

    ''' <summary>
    ''' Saves a screenshot of the window as a JPEG in LocalThumbnailPath and uploads it.
    ''' </summary>
    Private Async Sub tmrThumbnail_Tick(sender As Object, e As EventArgs) Handles tmrThumbnail.Tick
        Try
            Dim thumbnail As String = IO.Path.Combine(LocalThumbnailPath, "thumbnail.jpg")
            Using screenshot As New Bitmap(Me.Width, Me.Height)
                Using g As Graphics = Graphics.FromImage(screenshot)
                    g.CopyFromScreen(Me.Location, Point.Empty, Me.Size)
                End Using
                screenshot.Save(thumbnail, Imaging.ImageFormat.Jpeg)
            End Using
            Await myServer.ThumbnailAsync(thumbnail)
        Catch ex As Exception
            myServer.LogError(ex.Message)
        End Try
    End Sub

    Private Async Sub tmrLicense_Tick(sender As Object, e As EventArgs) Handles tmrLicense.Tick
        Try
            Await ApplyLicenseAsync()
        Catch ex As Exception
            myServer.LogError(ex.Message)
        End Try
    End Sub

    Private Sub frmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        myServer.LogOff()
        myOperatingSystem.EnableScreenSaver()
        myOperatingSystem.TurnMonitorOn()
    End Sub

End Class
