''' <summary>
''' Checks that Logging writes its header and each message to the day's file, prunes older dated
''' files, and writes no file at all when a registry switch is set.
''' </summary>
Public Class LoggingTests

    Private ReadOnly log As New Logging("ValneRio", "ElnoTix.Tests", "9.8.7")

    Private Function DatedLogFile(daysBack As Integer) As String
        ' The names are built by plain concatenation, so LogFolder has to end with a separator.
        Return log.LogFolder & "Logfile " & Today.AddDays(-daysBack).ToString("yyyyMMdd") & ".log"
    End Function

    <Fact>
    Public Sub TheDailyFileGetsItsHeaderAndOlderFilesArePruned()
        Directory.CreateDirectory(log.LogFolder)
        ' With a threshold of 2, the file dated three days back is deleted and the one dated two
        ' days back is kept.
        log.LogDeleteThreshold = 2
        File.WriteAllText(DatedLogFile(3), "")
        File.WriteAllText(DatedLogFile(2), "")
        log.LogMessageToFile("first message")
        Dim text As String = File.ReadAllText(log.LogFile)
        Assert.Contains("Product name:              ElnoTix.Tests", text)
        Assert.Contains("Version:                   9.8.7", text)
        Assert.Contains(vbTab & "first message", text)
        Assert.False(File.Exists(DatedLogFile(3)))
        Assert.True(File.Exists(DatedLogFile(2)))
    End Sub

    <Fact>
    Public Sub TheNoLogFilesSwitchStopsTheLogFile()
        ' A separate product name keys the switch, so the shared log instance still writes.
        Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Software\ValneRio\ElnoTix.Silent", "NoLogFiles", "1")
        Dim silent As New Logging("ValneRio", "ElnoTix.Silent", "9.8.7")
        silent.LogMessageToFile("not written")
        Assert.False(File.Exists(silent.LogFile))
    End Sub

    <Fact>
    Public Sub ANegativeDeleteThresholdThrows()
        Assert.ThrowsAny(Of Exception)(Sub() log.LogDeleteThreshold = -1)
    End Sub

End Class
