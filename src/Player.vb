' Wraps a Windows Media Player ActiveX control so callers can play an intro clip, manage the
' control's current playlist, and read a volume serial number for the first logical drive. The
' control must be assigned through VideoPlayerControl before the intro or playlist members do
' anything. Each of those members swallows its own exceptions, so on failure subs do nothing and
' functions return their type's default: 0, False or Nothing.
Imports System.IO

Public Class Player
    Private _intro As String
    Private _videoplayercontrol As AxWMPLib.AxWindowsMediaPlayer

    Property VideoPlayerControl As AxWMPLib.AxWindowsMediaPlayer
        Get
            Return _videoplayercontrol
        End Get
        Set(value As AxWMPLib.AxWindowsMediaPlayer)
            _videoplayercontrol = value
        End Set
    End Property

    ReadOnly Property SerialNumber As String
        Get
            Dim ourrootdrive, ourvolumename As String
            ' Starts at -1 so that if anything throws before the API writes a serial, the Catch
            ' returns Abs(-1), which is "1".
            Dim ourserialnum As Integer = -1
            Dim ourmaxcomp As Integer
            Dim ourfilesysflags As Integer
            Dim ourfilesysname As String

            Try
                ourrootdrive = FirstDrive()
                ' The API writes into these preallocated 1024-character buffers, and Len passes
                ' their capacity.
                ourvolumename = Space(1024)
                ourfilesysname = Space(1024)

                GetVolumeInformation(ourrootdrive, ourvolumename, Len(ourvolumename), ourserialnum, ourmaxcomp, ourfilesysflags, ourfilesysname, Len(ourfilesysname))

                ' The volume serial is an unsigned 32-bit value read into a signed Integer, so
                ' serials of 2^31 and above arrive negative; Abs folds them to positive, as a Long
                ' so that 2^31 itself fits, then the number becomes the returned String.
                Return Math.Abs(CLng(ourserialnum))
            Catch ex As Exception
                Return Math.Abs(CLng(ourserialnum))
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Binds the ANSI entry point; the serial comes back ByRef into a signed Integer.
    ''' </summary>
    Private Declare Function GetVolumeInformation Lib "kernel32.dll" Alias "GetVolumeInformationA" _
    (lpRootPathName As String, lpVolumeNameBuffer As String, ByVal nVolumeNameSize As Short,
     ByRef lpVolumeSerialNumber As Integer, ByRef lpMaximumComponentLength As Integer,
    ByRef lpFileSystemFlags As Integer, _
    lpFileSystemNameBuffer As String, ByVal nFileSystemNameSize As Integer) As Integer


    Private Function FirstDrive() As String
        Try
            ' Takes the first entry of the logical drive list, for example "C:\"; if listing
            ' throws or the list is empty, the fallback is "C:\".
            FirstDrive = Directory.GetLogicalDrives()(0)
        Catch ex As Exception
            FirstDrive = "C:\"
        End Try
    End Function

    Property Intro As Object
        Get
            Return _intro
        End Get
        Set(ByVal Value As Object)
            ' The Object value is stored in a String field, so PlayIntro later uses it as a URL
            ' string.
            _intro = Value
        End Set
    End Property

    Public Sub PlayIntro()
        Try
            ' Any failure, including an unassigned control, is swallowed, so playback silently
            ' does not start.
            With _videoplayercontrol
                .URL = _intro
                .Ctlcontrols.play()
            End With
        Catch ex As Exception
        End Try
    End Sub

    Public Sub PlaylistClear()
        Try
            _videoplayercontrol.currentPlaylist.clear()
        Catch ex As Exception
        End Try
    End Sub

    Public Function PlaylistCount() As Integer
        Try
            ' If an exception is caught, execution falls off the end and the function returns 0.
            Return _videoplayercontrol.currentPlaylist.count
        Catch ex As Exception
        End Try
    End Function

    Public Sub PlaylistAppendItem(media As String)
        Try
            _videoplayercontrol.currentPlaylist.appendItem(_videoplayercontrol.newMedia(media))
        Catch ex As Exception
        End Try
    End Sub

    Public Function PlaylistContains(media As String) As Boolean
        Try
            ' Only the bare name is compared, so "D:\clips\intro.wmv" is checked against each item
            ' name as "intro".
            media = IO.Path.GetFileNameWithoutExtension(media)
            With _videoplayercontrol.currentPlaylist
                For i As Integer = 0 To .count - 1
                    If .item(i).name = media Then
                        Return True
                    End If
                Next
            End With
            Return False
        Catch ex As Exception
        End Try
    End Function

    Public Function PlaylistCurrentMedia() As String
        Try
            ' Returns only the file part of the source URL, for example "intro.wmv", or Nothing on
            ' any error.
            Return IO.Path.GetFileName(_videoplayercontrol.currentMedia.sourceURL)
        Catch ex As Exception
        End Try
    End Function
End Class
