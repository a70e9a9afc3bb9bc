' Moves media files between this machine and an FTP server through the WinSCP library, and prunes
' the local video folder. sync pulls a player's remote folder into a local directory. It marks the
' player's tblPlayers row with Status 1 before the transfer and Status 2 afterwards. CleanUpFiles
' deletes local files that playlist.xml no longer lists. The two coordinate through the shared
' _SyncInProgress flag: cleanup deletes nothing while a sync runs. sync connects with the shared
' fields behind the four properties, so those must be set first, while upload takes its
' credentials as arguments.
Imports WinSCP
Imports System.IO

Public Class FTPService


    ''' <summary>
    ''' Shared, so every FTPService instance reads and writes the same connection values through
    ''' these properties.
    ''' </summary>
    Private Shared _FTPServer As String
    Private Shared _FTPUsername As String
    Private Shared _FTPPassword As String
    Private Shared _FTPPath As String
    ''' <summary>
    ''' Set at the start of sync, kept by FileTransferred after each transferred file, and cleared
    ''' when sync ends. CleanUpFiles deletes nothing while it is True.
    ''' </summary>
    Private Shared _SyncInProgress As Boolean


    Property FTPServer() As String
        Get
            Return _FTPServer
        End Get
        Set(ByVal value As String)
            _FTPServer = value
        End Set
    End Property

    Property FTPUsername() As String
        Get
            Return _FTPUsername
        End Get
        Set(ByVal value As String)
            _FTPUsername = value
        End Set
    End Property

    Property FTPPassword() As String
        Get
            Return _FTPPassword
        End Get
        Set(ByVal value As String)
            _FTPPassword = value
        End Set
    End Property

    Property FTPPath() As String
        Get
            Return _FTPPath
        End Get
        Set(ByVal value As String)
            _FTPPath = value
        End Set
    End Property

    ''' <summary>
    ''' Uploads one local file with the given credentials. Any failure, including a failed connect
    ''' or transfer, is thrown to the caller.
    ''' </summary>
    Public Sub upload(ByVal customerid As String, ByVal ftpserver As String, ByVal username As String, ByVal password As String, ByVal path As String, ByVal file As String)

        Try

            Dim sessionOptions As New SessionOptions
            With sessionOptions
                .Protocol = Protocol.Ftp
                .HostName = ftpserver
                .UserName = username
                .Password = password
            End With

            ' Setup session options
            Using session As New Session
                ' Connect
                session.Open(sessionOptions)

                ' Upload files
                Dim transferOptions As New TransferOptions
                transferOptions.TransferMode = TransferMode.Binary

                ' A missing or locked file is skipped silently: the method returns without error
                ' and nothing is uploaded.
                If IO.File.Exists(file) Then
                    If IsFileLocked(New IO.FileInfo(file)) = False Then
                        Dim transferResult As TransferOperationResult
                        ' The True argument tells WinSCP to delete the local file once it has been
                        ' uploaded, and Check throws if the transfer in the result failed.
                        transferResult =
                        session.PutFiles(file, path, True, transferOptions)
                        transferResult.Check()
                    End If
                End If
            End Using
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' A file counts as locked when it cannot be opened for reading with other readers allowed. An
    ''' IOException, including FileNotFoundException for a missing file, yields True. Any other
    ''' exception, such as a permission error, is swallowed and yields False. Finally closes the
    ''' stream, so the probe never leaves the file held open.
    ''' </summary>
    Private Function IsFileLocked(ByVal file As FileInfo) As Boolean

        Dim stream As System.IO.FileStream = Nothing
        Try

            stream = file.Open(System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)

        Catch ex As IOException

            Return True

        Catch ex As Exception

        Finally
            If stream IsNot Nothing Then stream.Close()

        End Try
        Return False
    End Function

    Public Sub sync(ByVal playerid As Integer, ByVal ftpserver As String, ByVal username As String, ByVal password As String, ByVal localpath As String, ByVal remotepath As String)

        Try

            ' Raised before anything else so that a CleanUpFiles call made in the meantime deletes
            ' nothing; the Finally block lowers it on every exit path.
            _SyncInProgress = True

            Dim sessionOptions As New SessionOptions
            With sessionOptions
                .Protocol = Protocol.Ftp
                .HostName = _FTPServer
                .UserName = _FTPUsername
                .Password = _FTPPassword
            End With

            ' With no server set, the method logs nothing and opens no connection, yet the Finally
            ' block still writes Status 2.
            If (Not _FTPServer Is Nothing) Then

                myServer.LogAudit("Start FTP Sync")

                ' Setup session options

                Using session As New Session
                    ' Connect

                    Dim qStatus = "UPDATE tblPlayers Set Status = 1 WHERE ConnectionID='" & Replace(ConnectionID, "'", "''") & "'"
                    ' Blocks the calling thread until the status update returns.
                    Task.Run(Function() Server.GetJSON(qStatus)).GetAwaiter().GetResult()

                    session.Open(sessionOptions)
                    ' The handler is attached after Open. Every transferred file keeps
                    ' _SyncInProgress set until the sync ends.
                    AddHandler session.FileTransferred, AddressOf FileTransferred

                    ' Upload files
                    Dim transferOptions As New TransferOptions
                    transferOptions.TransferMode = TransferMode.Binary

                    ' Synchronize
                    myServer.LogAudit("FTP Sync: Local path " & localpath)
                    ' Example: remotepath "/players" and playerid 7 give the remote folder
                    ' "/players/7/files/".
                    myServer.LogAudit("FTP Sync: Remote path " & remotepath & "/" & playerid & "/files/")

                    Dim synchronizationResult As SynchronizationResult
                    ' Local mode makes the local directory follow the remote one. Files that
                    ' differ by timestamp or size (the Either criterion) are downloaded. The True
                    ' removeFiles argument deletes local files that no longer exist on the server.
                    synchronizationResult = session.SynchronizeDirectories(
                        SynchronizationMode.Local, localpath, remotepath & "/" & playerid & "/files/", True, False, SynchronizationCriteria.Either, transferOptions)

                    synchronizationResult.Check()
                    ' Throw on any error
                End Using

                _SyncInProgress = False
                myServer.LogAudit("Stop FTP Sync")

            End If

        Catch ex As Exception

            myServer.LogAudit("FTP Sync: " & ex.Message)
            myServer.LogError("FTP Sync: " & ex.Message)
            _SyncInProgress = False
            Throw ex
        Finally
            _SyncInProgress = False
            Try

                ' Runs on every exit, success or failure, and any error from this update is
                ' swallowed so it cannot replace the exception being rethrown.
                Dim qStatus = "UPDATE tblPlayers Set Status = 2 WHERE ConnectionID='" & Replace(ConnectionID, "'", "''") & "'"
                Task.Run(Function() Server.GetJSON(qStatus)).GetAwaiter().GetResult()

            Catch ex As Exception

            End Try


        End Try

    End Sub

    ''' <summary>
    ''' Builds the set of media file names listed in playlist.xml, then deletes every other unlocked
    ''' file in LocalVideoPath. If the playlist is missing, or its first Medias element has no
    ''' children, the set stays Nothing and nothing is deleted, so an absent or empty playlist never
    ''' empties the folder.
    ''' </summary>
    Public Sub CleanUpFiles()

        Try
            Dim playlistmedias As System.Collections.Generic.List(Of String) = Nothing

            Dim xmldocPlaylist As New System.Xml.XmlDataDocument()

            Dim playlistfile As String = LocalVideoPath + "\playlist.xml"
            If (File.Exists(playlistfile)) Then
                Using xmlStreamPlaylist = New FileStream(playlistfile, FileMode.Open, FileAccess.Read)
                    xmldocPlaylist.Load(xmlStreamPlaylist)
                    Dim medianodes As System.Xml.XmlNodeList
                    medianodes = xmldocPlaylist.GetElementsByTagName("Medias")
                    If (medianodes.Count > 0) Then
                        ' Only the first Medias element is read, and each of its children is taken
                        ' as one media entry.
                        For i = 0 To medianodes(0).ChildNodes.Count - 1
                            If (playlistmedias Is Nothing) Then
                                playlistmedias = New System.Collections.Generic.List(Of String)
                            End If
                            ' The sixth child of each entry holds the source path, and only its
                            ' file name is kept, so C:\media\clip.mp4 becomes clip.mp4; a name
                            ' listed twice is added once.
                            Dim mediasource As String = medianodes(0).ChildNodes.Item(i).ChildNodes(5).InnerText
                            mediasource = Path.GetFileName(mediasource)
                            If (playlistmedias.Contains(mediasource) = False) Then playlistmedias.Add(mediasource)
                        Next
                    End If
                End Using

            End If

            If (Not playlistmedias Is Nothing) Then

                Dim filePaths As String()
                filePaths = Directory.GetFiles(LocalVideoPath)

                ' These two loops only log the folder contents and the playlist names before any
                ' deletion happens.
                myLogging.LogMessageToFile("CleanUpFiles s1 ")

                For Each filename As String In filePaths
                    Dim dlfilename = Path.GetFileName(filename)
                    myLogging.LogMessageToFile("CleanUpFiles s1: " & filename & " " & dlfilename)
                Next

                myLogging.LogMessageToFile("CleanUpFiles s2 ")

                For Each item As String In playlistmedias
                    myLogging.LogMessageToFile("CleanUpFiles s2: " & item)
                Next

                For Each filename As String In filePaths

                    ' An error on one file is swallowed so the loop goes on with the next.
                    Try
                        ' SyncInProgress here resolves to this class's own method, so it reads the
                        ' shared flag that sync sets. It is checked again for each file, so a sync
                        ' that starts mid-loop stops the remaining deletions.
                        If (IsFileLocked(New IO.FileInfo(filename)) = False And SyncInProgress() = False) Then

                            If (Not Path.GetFileName(filename) = "playlist.xml") Then

                                Dim dlfilename = Path.GetFileName(filename)

                                ' The match is exact and case-sensitive: clip.MP4 on disk does not
                                ' match clip.mp4 in the playlist, and that file is deleted.
                                If (playlistmedias.Contains(dlfilename) = False) Then

                                    Try
                                        myServer.LogAudit("CleanUpFiles: deleting file " & filename & " " & dlfilename)
                                        myLogging.LogMessageToFile("CleanUpFiles: deleting file " & filename & " " & dlfilename)
                                        File.Delete(filename)
                                    Catch ex As Exception

                                    End Try

                                End If

                            End If

                        End If
                    Catch ex As Exception

                    End Try

                Next

            End If

        Catch ex As Exception
            myServer.LogAudit("FTP CleanUpFiles: " & ex.Message)
            myServer.LogError("FTP CleanUpFiles: " & ex.Message)
            Throw ex
        End Try

    End Sub

    Private Sub FileTransferred(sender As Object, e As TransferEventArgs)
        _SyncInProgress = True
    End Sub

    ''' <summary>
    ''' Returns the shared flag that sync raises at its start and lowers when it ends.
    ''' </summary>
    Public Function SyncInProgress() As Boolean
        Return _SyncInProgress
    End Function


End Class
