Imports System.Net
Imports System.IO
Imports System.Net.Http
Imports System.Xml
Imports Newtonsoft.Json

Public Class Server
    ''' <summary>
    ''' Holds the FTP host, credentials and path that Authenticate and UploadThumbnail fill in from
    ''' the player record. sync and upload read them back from here, so those calls only reach a
    ''' server after one of these lookups has run.
    ''' </summary>
    Private myFTPService As New FTPService
    ''' <summary>
    ''' Posts jsonDataBytes as the request body, using the given content type and HTTP method, and
    ''' returns the response body as text. Any exception is rethrown to the caller.
    ''' </summary>
    Private Function SendRequest(uri As Uri, jsonDataBytes As Byte(), contentType As String, method As String) As String
        Dim response As String

        Try
            Dim request As HttpWebRequest = WebRequest.Create(uri)
            ' This assignment is process-wide, so TLS 1.2 applies to every later
            ' ServicePointManager-based connection and not only to this request.
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
            request.ContentType = contentType
            request.Method = method
            ' The length is set before the request stream is opened and must equal the byte count
            ' written below.
            request.ContentLength = jsonDataBytes.Length
            request.UserAgent = "Mozilla/5.0 (Windows NT 6.1; Win64; x64) AppleWebKit/537.36 (KHTML, like Gecko) Chrome/58.0.3029.110 Safari/537.36"
            Dim stream = request.GetRequestStream()
            stream.Write(jsonDataBytes, 0, jsonDataBytes.Length)
            stream.Close()

            Dim response2 As HttpWebResponse = request.GetResponse()
            ' Each cookie returned by the server is shown in a message box before the body is
            ' read.
            For Each cook As Cookie In response2.Cookies
                MsgBox(cook.ToString)
            Next

            Dim objStream As Stream = request.GetResponse().GetResponseStream()
            Dim objReader As New StreamReader(objStream)

            response = objReader.ReadToEnd()
            objReader.Close()
            objStream.Close()

            Return response
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Doubles each backslash and each single quote so the value can sit inside a single-quoted SQL
    ''' literal. For example, O'Br\en becomes O''Br\\en. A Nothing input is returned as Nothing.
    ''' </summary>
    Private Shared Function EscapeSql(value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("\", "\\").Replace("'", "''")
    End Function

    ''' <summary>
    ''' Wraps an FTP sync between start and stop calls to the database API. Each of the three steps
    ''' has its own Try, so a failed start call doesn't prevent the sync, and the stop call still
    ''' runs after a failed sync. Every failure is sent to LogError.
    ''' </summary>
    Private Sub sync(playerid As Integer, ftpserver As String, username As String, password As String, localpath As String, remotepath As String)
        Try
            Dim query As String = $"CALL `PlayerStartSync`('{EscapeSql(ConnectionID)}');"

            ' Running the async GetJSON on the thread pool and blocking on GetResult makes the
            ' call synchronous while keeping its await from resuming on the caller's
            ' synchronization context. The JSON result is discarded here.
            Task.Run(Async Function()
                         Return Await GetJSON(query)
                     End Function).GetAwaiter().GetResult()
        Catch ex As Exception
            LogError(ex.Message)
        End Try

        Try
            ' Server, user and password come from myFTPService's own properties rather than from
            ' this method's parameters. localpath and remotepath are passed through.
            myFTPService.sync(playerid, myFTPService.FTPServer, myFTPService.FTPUsername, myFTPService.FTPPassword, localpath, remotepath)
        Catch ex As Exception
            LogError(ex.Message)
        End Try

        Try
            Dim query As String = $"CALL `PlayerStopSync`('{EscapeSql(ConnectionID)}');"
            Task.Run(Async Function()
                         Return Await GetJSON(query)
                     End Function).GetAwaiter().GetResult()
        Catch ex As Exception
            LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Delegates to myFTPService and logs any failure instead of rethrowing it.
    ''' </summary>
    Private Sub CleanUpFiles()
        Try
            myFTPService.CleanUpFiles()
        Catch ex As Exception
            LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the player record and refreshes CustomerID, the FTP settings and RemotePath from it.
    ''' It then uploads file into the player's thumbnail folder and returns the CustomerID text, or
    ''' "" when no row matches ConnectionID. Exceptions from the lookup, the conversion or the
    ''' upload are not caught here.
    ''' </summary>
    Private Function UploadThumbnail([file] As String) As String
        Dim query As String = "SELECT * FROM vw_GetPlayers where ConnectionID='" & EscapeSql(ConnectionID) & "'"
        Dim result = Task.Run(Async Function()
                                  Return Await GetJSON(query)
                              End Function).GetAwaiter().GetResult()
        'convert the json string result to a dataset
        Dim dt As DataTable = ConvertJsonStringToDataSet(result)

        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            CustomerID = dt.Rows(0).Item("CustomerID").ToString
            myFTPService.FTPServer = dt.Rows(0).Item("FTPServer").ToString
            myFTPService.FTPUsername = dt.Rows(0).Item("FTPUsername").ToString
            myFTPService.FTPPassword = dt.Rows(0).Item("FTPPassword").ToString
            myFTPService.FTPPath = dt.Rows(0).Item("FTPPath").ToString
            RemotePath = dt.Rows(0).Item("PlayerPath").ToString
            ' Prefixes the path when it does not already start with /public_html/. For example,
            ' /players becomes /public_html/players, while /public_html/players is kept.
            If Not RemotePath.StartsWith("/public_html/") Then
                RemotePath = "/public_html" & RemotePath
            End If
            ' With RemotePath /public_html/players and PlayerID 7, the upload target is
            ' /public_html/players/7/thumbnail/.
            myFTPService.upload(CustomerID, myFTPService.FTPServer, myFTPService.FTPUsername, myFTPService.FTPPassword, RemotePath & "/" & PlayerID & "/thumbnail/", [file])
            Return CustomerID
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Returns the pending Instruction text for this player, or "" when no row is found. Lookup or
    ''' conversion exceptions propagate to the caller.
    ''' </summary>
    Public Function SpecialCommand() As String

        Dim query As String = "SELECT Instruction FROM tblPlayers WHERE ConnectionID='" & EscapeSql(ConnectionID) & "'"
        Dim result = Task.Run(Async Function()
                                  Return Await GetJSON(query)
                              End Function).GetAwaiter().GetResult()
        'convert the json string result to a dataset
        Dim dt As DataTable = ConvertJsonStringToDataSet(result)

        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            Dim SpecialCommands As String = dt.Rows(0).Item("Instruction")
            ' A non-empty instruction other than "0" is cleared on the server after being read, so
            ' the same command is returned only once. "0" and "" are left in place.
            If SpecialCommands <> "" Then
                If SpecialCommands <> "0" Then
                    ClearSpecialCommands()
                End If
            End If

            Return SpecialCommands
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Empties the Instruction column for this ConnectionID. A failure here propagates to the
    ''' caller, which for SpecialCommand means it also escapes from there.
    ''' </summary>
    Public Sub ClearSpecialCommands()
        Dim query As String = "UPDATE tblPlayers Set Instruction = '' WHERE ConnectionID='" & EscapeSql(ConnectionID) & "'"
        Task.Run(Async Function()
                     Return Await GetJSON(query)
                 End Function).GetAwaiter().GetResult()
    End Sub

    ''' <summary>
    ''' Failures are logged and not rethrown, as in KeepAlive and PlayerStartPlaylist below.
    ''' </summary>
    Public Sub LogOff()
        Try
            Dim query As String = $"CALL `PlayerLogOff`('{EscapeSql(ConnectionID)}');"
            Task.Run(Async Function()
                         Return Await GetJSON(query)
                     End Function).GetAwaiter().GetResult()
        Catch ex As Exception
            LogError(ex.Message)
        End Try
    End Sub
    Private Sub KeepAlive()
        Try
            Dim query As String = $"CALL `PlayerKeepAlive`('{EscapeSql(ConnectionID)}');"
            Task.Run(Async Function()
                         Return Await GetJSON(query)
                     End Function).GetAwaiter().GetResult()
        Catch ex As Exception
            LogError(ex.Message)
        End Try
    End Sub
    Private Sub PlayerStartPlaylist(playlistname As String)
        Try
            Dim query As String = $"CALL `PlayerStartPlaylist`('{EscapeSql(ConnectionID)}', '{EscapeSql(playlistname)}');"
            Task.Run(Async Function()
                         Return Await GetJSON(query)
                     End Function).GetAwaiter().GetResult()
        Catch ex As Exception
            LogError(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Logs with event type '1', while LogError uses '2' and LogAudit uses '9'. Any exception is
    ''' swallowed, so these calls can be used inside other Catch blocks without throwing again.
    ''' </summary>
    Friend Sub LogEvent([message] As String)
        Try
            Dim query As String = $"CALL `PlayerLogEvent`('{EscapeSql(ConnectionID)}', '1', '{EscapeSql([message])}');"
            Task.Run(Async Function()
                         Return Await GetJSON(query)
                     End Function).GetAwaiter().GetResult()
        Catch ex As Exception
        End Try
    End Sub
    Friend Sub LogError([message] As String)
        Try
            Dim query As String = $"CALL `PlayerLogEvent`('{EscapeSql(ConnectionID)}', '2', '{EscapeSql([message])}');"
            Task.Run(Async Function()
                         Return Await GetJSON(query)
                     End Function).GetAwaiter().GetResult()
        Catch ex As Exception
        End Try
    End Sub
    Friend Sub LogAudit([message] As String)
        Try
            ' IsDebugging is set by PlayerLogOn. Audit messages therefore reach the local file and
            ' the server only after logon has reported debug mode.
            If IsDebugging Then
                myLogging.LogMessageToFile([message])
                Dim query As String = $"CALL `PlayerLogEvent`('{EscapeSql(ConnectionID)}', '9', '{EscapeSql([message])}');"
                Task.Run(Async Function()
                             Return Await GetJSON(query)
                         End Function).GetAwaiter().GetResult()
            End If

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Calls PlayerStartMedia with an output variable and reads it back with a second SELECT in the
    ''' same query text. The returned MediaLoggingID is what PlayerStopMedia expects later. Returns
    ''' Nothing when the result has no row or any step fails.
    ''' </summary>
    Private Function PlayerStartMedia(filename As String) As String
        Try
            Dim query As String = $"CALL `PlayerStartMedia`('{EscapeSql(ConnectionID)}', '{EscapeSql(filename)}', @p2); SELECT @p2 AS `MediaLoggingID`;"
            Dim result = Task.Run(Async Function()
                                      Return Await GetJSON(query)
                                  End Function).GetAwaiter().GetResult()
            'convert the json string result to a dataset
            Dim dt As DataTable = ConvertJsonStringToDataSet(result)
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    Dim MediaLoggingID As String = dt.Rows(0).Item("MediaLoggingID")
                    Return MediaLoggingID
                End If
            End If
            Return Nothing
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Failures are ignored silently, so a failed stop log never reaches the caller.
    ''' </summary>
    Private Sub PlayerStopMedia(ByVal MediaLoggingID As String)
        Try
            Dim query As String = $"CALL `PlayerStopMedia`('{EscapeSql(MediaLoggingID)}');"
            Task.Run(Async Function()
                         Return Await GetJSON(query)
                     End Function).GetAwaiter().GetResult()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Returns "1" when the first row's Licensed value is non-empty and not "0". It returns Nothing
    ''' for "0", an empty value, no rows or an error, and an error is also logged.
    ''' </summary>
    Private Function LicenseCheck() As String
        Try
            Dim query As String = $"CALL `PlayerCheckLicense`('{EscapeSql(ConnectionID)}'); SELECT @p1 AS `Licensed`;"
            Dim result = Task.Run(Async Function()
                                      Return Await GetJSON(query)
                                  End Function).GetAwaiter().GetResult()
            'convert the json string result to a dataset
            Dim dt As DataTable = ConvertJsonStringToDataSet(result)
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    'if the value of the first column of the first row is 0 the player is not licensed
                    If String.IsNullOrEmpty(dt.Rows(0).Item("Licensed")) OrElse String.Compare(dt.Rows(0).Item("Licensed"), "0") = 0 Then
                        Return Nothing
                    End If
                    Return "1"
                End If
            End If
            Return Nothing
        Catch ex As Exception
            LogError(ex.Message)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Reports version, platform and screen size to the server. It then stores the returned
    ''' background colour, the keep-alive, thumbnail and license-check intervals, and the debug flag
    ''' in shared values. Width and height are integers, so they are embedded without escaping. If
    ''' no row comes back, those values keep what they held before.
    ''' </summary>
    Private Sub PlayerLogOn(SoftwareVersion As String, Platform As String, ScreenResolutionWidth As Integer, ScreenResolutionHeight As Integer)
        Try
            Dim query As String = $"CALL `PlayerLogOn`('{EscapeSql(ConnectionID)}', '{EscapeSql(SoftwareVersion)}', '{EscapeSql(Platform)}', '{ScreenResolutionWidth}', '{ScreenResolutionHeight}', @p5, @p6, @p7, @p8, @p9); SELECT @p5 AS `BackGround`, @p6 AS `IntKeepAlive`, @p7 AS `IntThumbnailUpload`, @p8 AS `IntLicenseCheck`, @p9 AS `IsDebug`;"
            Dim result = Task.Run(Async Function()
                                      Return Await GetJSON(query)
                                  End Function).GetAwaiter().GetResult()
            'convert the json string result to a dataset
            Dim dt As DataTable = ConvertJsonStringToDataSet(result)
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    BackGroundColor = dt.Rows(0).Item("BackGround")
                    IntervalKeepAlive = dt.Rows(0).Item("IntKeepAlive")
                    IntervalThumbnailUpload = dt.Rows(0).Item("IntThumbnailUpload")
                    IntervalLicenseCheck = dt.Rows(0).Item("IntLicenseCheck")
                    IsDebugging = dt.Rows(0).Item("IsDebug")
                End If
            End If
        Catch ex As Exception
            LogError(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Order matters here. The player row fills the IDs and FTP settings, PlayerLogOn then sets the
    ''' intervals and debug flag, and only after that can sync use myFTPService's settings and
    ''' PlayerID. Returns CustomerID, or Nothing when no row matches or any step throws.
    ''' </summary>
    Private Function Authenticate() As String
        Try
            Dim query As String = "SELECT * FROM vw_GetPlayers where ConnectionID='" & EscapeSql(ConnectionID) & "'"
            Dim result = Task.Run(Async Function()
                                      Return Await GetJSON(query)
                                  End Function).GetAwaiter().GetResult()
            'convert the json string result to a dataset
            Dim dt As DataTable = ConvertJsonStringToDataSet(result)

            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                ' Convert.ToInt32 throws on a non-numeric or DBNull value. Control then goes to
                ' the Catch and Authenticate returns Nothing before logon or sync run.
                CustomerID = Convert.ToInt32(dt.Rows(0).Item("CustomerID"))
                PlayerID = Convert.ToInt32(dt.Rows(0).Item("PlayerID"))
                myFTPService.FTPServer = dt.Rows(0).Item("FTPServer").ToString
                myFTPService.FTPUsername = dt.Rows(0).Item("FTPUsername").ToString
                myFTPService.FTPPassword = dt.Rows(0).Item("FTPPassword").ToString
                myFTPService.FTPPath = dt.Rows(0).Item("FTPPath").ToString
                RemotePath = dt.Rows(0).Item("PlayerPath").ToString
                If Not RemotePath.StartsWith("/public_html/") Then
                    RemotePath = "/public_html" & RemotePath
                End If
                'get the applicaton version
                Dim SoftwareVersion As String = System.Reflection.Assembly.GetExecutingAssembly().GetName.Version.ToString
                'Platform is Windows (1)
                Dim Platform As String = "1"
                'get the screen resolution
                Dim ScreenResolutionWidth As Integer = Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width
                ' Both values use WorkingArea, which excludes taskbars and docked bars. The size
                ' sent to PlayerLogOn can therefore be smaller than the full primary screen
                ' resolution.
                Dim ScreenResolutionHeight As Integer = Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height
                PlayerLogOn(SoftwareVersion, Platform, ScreenResolutionWidth, ScreenResolutionHeight)
                sync(PlayerID, myFTPService.FTPServer, myFTPService.FTPUsername, myFTPService.FTPPassword, LocalVideoPath, RemotePath)
                Return CustomerID
            End If
        Catch ex As Exception
            myLogging.LogMessageToFile("Authenticate error: " & ex.Message)
            LogError(ex.Message)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns True only when the lookup returns at least one row. A missing table, no rows or any
    ''' exception gives False, and exceptions are logged both to file and to the server.
    ''' </summary>
    Public Function ConnectionIDListed() As Boolean
        Try
            Dim query As String = "SELECT * FROM vw_GetPlayers where ConnectionID='" & EscapeSql(ConnectionID) & "'"
            Dim result = Task.Run(Async Function()
                                      Return Await GetJSON(query)
                                  End Function).GetAwaiter().GetResult()
            'convert the json string result to a dataset
            Dim dt As DataTable = ConvertJsonStringToDataSet(result)
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    Return True
                Else
                    Return False
                End If
            End If

        Catch ex As Exception
            myLogging.LogMessageToFile("ConnectionIDListed error: " & ex.Message)
            LogError(ex.Message)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Wraps the response in a rootNode object so Json.NET can turn it into XML, then lets DataSet
    ''' infer tables from that XML. It returns the second inferred table, or Nothing when fewer than
    ''' two exist. TrimStart and TrimEnd remove every leading and trailing brace, so {"a":1} becomes
    ''' { "rootNode": {"a":1} }. A Nothing input, as GetJSON returns after a failure, or malformed
    ''' JSON ends up as an ArgumentException carrying only the original message.
    ''' </summary>
    Public Function ConvertJsonStringToDataSet(jsonString As String) As DataTable
        Try
            Dim xd As XmlDocument
            jsonString = "{ ""rootNode"": {" + jsonString.Trim().TrimStart("{"c).TrimEnd("}"c) + "} }"
            xd = JsonConvert.DeserializeXmlNode(jsonString)
            Dim ds As DataSet = New DataSet()
            ds.ReadXml(New XmlNodeReader(xd))

            If ds IsNot Nothing Then
                'return the second table
                If ds.Tables.Count > 1 Then
                    Dim dt As DataTable = ds.Tables(1)
                    Return dt
                End If
            End If
            Return Nothing
        Catch ex As Exception
            Throw New ArgumentException(ex.Message)
        End Try

    End Function
    Public Function SyncInProgress() As Boolean
        Return myFTPService.SyncInProgress()
    End Function

    ' Summary:
    '     Async method to run the initialization
    Public Async Function InitializeAsync() As Task(Of String)
        ' Each Async wrapper runs the blocking private method on the thread pool, so the caller
        ' can await it without stalling its own thread. The private method's return value is
        ' passed through unchanged.
        Return Await Task.Run(Function() Authenticate())
    End Function

    ' Summary:
    '     Async method to check the license
    Public Async Function CheckLicenseASync() As Task(Of String)
        Return Await Task.Run(Function() LicenseCheck())
    End Function

    ' Summary:
    '     Async method to keep the connection alive
    Public Async Function KeepAliveAsync() As Task
        Await Task.Run(Sub() KeepAlive())
    End Function
    Public Async Function PlayerStartPlaylistAsync(ByVal playlistname As String) As Task
        Await Task.Run(Sub() PlayerStartPlaylist(playlistname))
    End Function

    ' Summary:
    '     Async method to get the thumbnail from the server
    Public Async Function ThumbnailAsync([file] As String) As Task(Of String)
        Return Await Task.Run(Function() UploadThumbnail([file]))
    End Function

    ' Summary:
    '     Async method to sync the local files with the ftp server
    Public Async Function SyncFTPAsync() As Task
        ' Uses the PlayerID, LocalVideoPath and RemotePath current at call time, so the target
        ' depends on Authenticate or UploadThumbnail having filled them.
        Await Task.Run(Sub() sync(PlayerID, myFTPService.FTPServer, myFTPService.FTPUsername, myFTPService.FTPPassword, LocalVideoPath, RemotePath))
    End Function

    ' Summary:
    '     Async method to cleanup the server files
    Public Async Function CleanUpFilesAsync() As Task
        Await Task.Run(Sub() CleanUpFiles())
    End Function

    ' Summary:
    '     Async method to log the start of media
    Public Async Function PlayerStartMediaAsync([file] As String) As Task(Of String)
        Return Await Task.Run(Function() PlayerStartMedia([file]))
    End Function
    Public Async Function PlayerStopMediaAsync(ByVal MediaLoggingID As String) As Task
        Await Task.Run(Sub() PlayerStopMedia(MediaLoggingID))
    End Function
    ''' <summary>
    ''' One HttpClient is shared by every GetJSON call for the life of the process instead of being
    ''' created per request.
    ''' </summary>
    Private Shared ReadOnly client As New HttpClient()
    ''' <summary>
    ''' Posts the SQL text and the DbApiPassword setting as form fields to the DbApiUrl setting, and
    ''' returns the response body as-is whatever the HTTP status. Every query is first written to
    ''' the local log file. Any exception is logged and Nothing is returned, which
    ''' ConvertJsonStringToDataSet then turns into an ArgumentException.
    ''' </summary>
    Friend Shared Async Function GetJSON(ByVal query As String) As Task(Of String)
        Try
            myLogging.LogMessageToFile("GetJSON: " & query)
            ' Both ServicePointManager settings are process-wide and are reapplied on every call.
            ServicePointManager.Expect100Continue = True
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
            Dim values As New Dictionary(Of String, String) From {
                {"password", ConfigurationManager.AppSettings("DbApiPassword")},
                {"query", query}
            }
            Dim content As New FormUrlEncodedContent(values)
            Dim response As HttpResponseMessage = Await client.PostAsync(ConfigurationManager.AppSettings("DbApiUrl"), content)
            Dim responseString As String = Await response.Content.ReadAsStringAsync()
            Return responseString
        Catch ex As Exception
            myLogging.LogMessageToFile("GetJSON error: " & ex.Message)
        End Try
        Return Nothing
    End Function

End Class
