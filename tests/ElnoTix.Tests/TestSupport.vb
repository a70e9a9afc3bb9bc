' The stand-ins that stubs/run.sh starts are shared by all tests, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module TestSupport

    Friend Const FtpAccount As String = "elnotix"
    Friend ReadOnly PlayerFolder As String = Environment.GetEnvironmentVariable("ELNOTIX_FTP_ROOT") & "/public_html/players/1"

    ''' <summary>
    ''' Sets Globals' objects as the program does before any Server or FTPService call, and
    ''' empties the tables that record the player's work.
    ''' </summary>
    Friend Sub StartAsProgram()
        myLogging = New Logging("ValneRio", "ElnoTix", "test")
        myServer = New Server
        ConnectionID = "1"
        PlayerID = "1"
        IsDebugging = True
        LocalVideoPath = NewFolder()
        Dim ftp As New FTPService With {.FTPServer = "127.0.0.1", .FTPUsername = FtpAccount, .FTPPassword = FtpAccount}
        Query("TRUNCATE tblPlayerActivity; TRUNCATE tblPlayerEvents; TRUNCATE tblMediaLog; UPDATE tblPlayers SET Instruction = '', Status = 0, Playlist = NULL")
    End Sub

    ''' <summary>
    ''' Reads rows through the database web API, as the program does.
    ''' </summary>
    Friend Function Query(sql As String) As DataTable
        Return myServer.ConvertJsonStringToDataSet(Task.Run(Function() Server.GetJSON(sql)).GetAwaiter().GetResult())
    End Function

    Friend Function Activities() As String()
        Dim rows = Query("SELECT Activity FROM tblPlayerActivity WHERE Activity <> 'KeepAlive' ORDER BY ActivityID")
        If rows Is Nothing Then Return {}
        Return rows.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Activity"))).ToArray()
    End Function

    Friend Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Pumps the window messages until done holds, for twenty seconds at most.
    ''' </summary>
    Friend Function WaitFor(done As Func(Of Boolean)) As Boolean
        Dim deadline As Date = Now.AddSeconds(20)
        While Not done() AndAlso Now < deadline
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Return done()
    End Function

End Module
