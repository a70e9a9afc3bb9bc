Imports Microsoft.Win32

Public Class PlayerTests

    <Fact>
    Public Sub PlaylistCallsWorkOnTheControl()
        Dim control As New AxWMPLib.AxWindowsMediaPlayer
        ' The playlist calls below are expected to act on the control assigned here.
        Dim player As New Player With {.VideoPlayerControl = control}
        player.PlaylistAppendItem("/media/ad.mp4")
        player.PlaylistAppendItem("/media/news.mp4")
        Assert.Equal(2, player.PlaylistCount)
        ' Items match on the file name without extension.
        Assert.True(player.PlaylistContains("/elsewhere/ad.avi"))
        Assert.False(player.PlaylistContains("/media/weather.mp4"))
        ' Playback is started on the control itself, and the player must then report the first
        ' appended item by its file name with extension.
        control.Ctlcontrols.play()
        Assert.Equal("ad.mp4", player.PlaylistCurrentMedia)
        player.PlaylistClear()
        Assert.Equal(0, player.PlaylistCount)
    End Sub

    <Fact>
    Public Sub TheScreenSaverIsTurnedOffAndBackOn()
        Const Desktop As String = "HKEY_CURRENT_USER\Control Panel\Desktop"
        ' The value is forced to "1" first, so the final check proves EnableScreenSaver restored
        ' it. The test changes the current user's real setting.
        Registry.SetValue(Desktop, "ScreenSaveActive", "1")
        Dim os As New OperatingSystem
        os.DisableScreenSaver()
        Assert.Equal("0", Registry.GetValue(Desktop, "ScreenSaveActive", Nothing))
        os.EnableScreenSaver()
        Assert.Equal("1", Registry.GetValue(Desktop, "ScreenSaveActive", Nothing))
    End Sub

End Class
