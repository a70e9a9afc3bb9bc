' Stand-in for WinSCP's .NET assembly (WinSCPnet), which drives a Windows program that is not to
' be had here. It holds only the members FTPService calls and does real FTP through FluentFTP.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports FluentFTP

Namespace WinSCP

    Public Enum Protocol
        Ftp
    End Enum

    Public Enum TransferMode
        Binary
    End Enum

    Public Enum SynchronizationMode
        Local
    End Enum

    Public Enum SynchronizationCriteria
        Either
    End Enum

    Public Class SessionOptions
        Public Property Protocol As Protocol
        Public Property HostName As String
        Public Property UserName As String
        Public Property Password As String
    End Class

    Public Class TransferOptions
        Public Property TransferMode As TransferMode
    End Class

    Public Class TransferEventArgs
        Inherits EventArgs
    End Class

    ''' <summary>
    ''' The outcome of an operation: the failures it met, which Check throws.
    ''' </summary>
    Public Class OperationResultBase
        Friend ReadOnly Failures As New List(Of Exception)

        Public Sub Check()
            If Failures.Count > 0 Then Throw New IOException(Failures(0).Message, Failures(0))
        End Sub
    End Class

    Public Class TransferOperationResult
        Inherits OperationResultBase
    End Class

    Public Class SynchronizationResult
        Inherits OperationResultBase
    End Class

    Public Class Session
        Implements IDisposable

        Private _client As FtpClient

        Public Event FileTransferred(sender As Object, e As TransferEventArgs)

        Public Sub Open(sessionOptions As SessionOptions)
            _client = New FtpClient(sessionOptions.HostName, sessionOptions.UserName, sessionOptions.Password)
            _client.Config.DownloadDataType = FtpDataType.Binary
            _client.Config.UploadDataType = FtpDataType.Binary
            _client.Connect()
        End Sub

        ''' <summary>
        ''' Uploads one local file. A remote path ending in "/" is a folder that the file goes into.
        ''' </summary>
        Public Function PutFiles(localPath As String, remotePath As String, remove As Boolean, options As TransferOptions) As TransferOperationResult
            Dim result As New TransferOperationResult
            If remotePath.EndsWith("/") Then remotePath &= Path.GetFileName(localPath)
            Try
                If _client.UploadFile(localPath, remotePath, FtpRemoteExists.Overwrite, True) = FtpStatus.Failed Then
                    Throw New IOException("Upload of " & localPath & " failed.")
                End If
                If remove Then File.Delete(localPath)
                RaiseEvent FileTransferred(Me, New TransferEventArgs)
            Catch ex As Exception
                result.Failures.Add(ex)
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Local mode: downloads each remote file that is missing locally or differs in time or
        ''' size, and with removeFiles deletes the local files the remote folder lacks.
        ''' </summary>
        Public Function SynchronizeDirectories(mode As SynchronizationMode, localPath As String, remotePath As String, removeFiles As Boolean, mirror As Boolean, criteria As SynchronizationCriteria, options As TransferOptions) As SynchronizationResult
            Dim result As New SynchronizationResult
            Dim remoteNames As New HashSet(Of String)
            Directory.CreateDirectory(localPath)
            For Each item As FtpListItem In _client.GetListing(remotePath)
                If item.Type <> FtpObjectType.File Then Continue For
                remoteNames.Add(item.Name)
                Dim localFile As String = Path.Combine(localPath, item.Name)
                Dim remoteTime As DateTime = item.Modified.ToUniversalTime()
                If File.Exists(localFile) AndAlso New FileInfo(localFile).Length = item.Size AndAlso File.GetLastWriteTimeUtc(localFile) = remoteTime Then Continue For
                Try
                    If _client.DownloadFile(localFile, item.FullName, FtpLocalExists.Overwrite) = FtpStatus.Failed Then
                        Throw New IOException("Download of " & item.FullName & " failed.")
                    End If
                    File.SetLastWriteTimeUtc(localFile, remoteTime)
                    RaiseEvent FileTransferred(Me, New TransferEventArgs)
                Catch ex As Exception
                    result.Failures.Add(ex)
                End Try
            Next
            If removeFiles Then
                For Each localFile As String In Directory.GetFiles(localPath)
                    If Not remoteNames.Contains(Path.GetFileName(localFile)) Then File.Delete(localFile)
                Next
            End If
            Return result
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _client IsNot Nothing Then _client.Dispose()
        End Sub
    End Class

End Namespace
