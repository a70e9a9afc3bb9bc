' Stand-in for the Windows Media Player ActiveX control (AxInterop.WMPLib), which needs COM and is
' a renderer. It renders nothing: it keeps a real playlist and a current item, "plays" each item
' for a short time and raises the play-state events (Stopped 1, Playing 3, MediaEnded 8).
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Windows.Forms

Namespace AxWMPLib

    Public Class WMPMedia
        Public ReadOnly Property name As String
        Public ReadOnly Property sourceURL As String

        Friend Sub New(url As String)
            sourceURL = url
            name = Path.GetFileNameWithoutExtension(url)
        End Sub
    End Class

    Public Class WMPPlaylist
        Private ReadOnly _items As New List(Of WMPMedia)

        Public ReadOnly Property count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Function item(index As Integer) As WMPMedia
            Return _items(index)
        End Function

        Public Sub appendItem(media As WMPMedia)
            _items.Add(media)
        End Sub

        Public Sub clear()
            _items.Clear()
        End Sub
    End Class

    Public Class WMPControls
        Private ReadOnly _player As AxWindowsMediaPlayer

        Friend Sub New(player As AxWindowsMediaPlayer)
            _player = player
        End Sub

        Public Sub play()
            _player.StartPlaying()
        End Sub

        Public Sub [stop]()
            _player.StopPlaying()
        End Sub
    End Class

    Public Class WMPSettings
        Friend IsLooping As Boolean

        Public Sub setMode(mode As String, value As Boolean)
            If mode = "loop" Then IsLooping = value
        End Sub
    End Class

    Public Class _WMPOCXEvents_PlayStateChangeEvent
        Public ReadOnly newState As Integer

        Friend Sub New(state As Integer)
            newState = state
        End Sub
    End Class

    Public Class AxWindowsMediaPlayer
        Inherits Control

        Private Const Stopped As Integer = 1, Playing As Integer = 3, MediaEnded As Integer = 8
        Private _url As String
        Private _index As Integer
        ''' <summary>
        ''' Each item "plays" for a fixed 2000 ms here, whatever its length, whereas the real
        ''' control plays each item to its end.
        ''' </summary>
        Private WithEvents ItemClock As New Timer With {.Interval = 2000}

        Public Event PlayStateChange(sender As Object, e As _WMPOCXEvents_PlayStateChangeEvent)

        Public ReadOnly Property currentPlaylist As New WMPPlaylist
        Public ReadOnly Property settings As New WMPSettings
        Public ReadOnly Property Ctlcontrols As WMPControls

        Public Sub New()
            Ctlcontrols = New WMPControls(Me)
        End Sub

        ''' <summary>
        ''' Setting the URL makes a playlist of that one media.
        ''' </summary>
        Public Property URL As String
            Get
                Return _url
            End Get
            Set(value As String)
                ' Here setting URL only loads the one item and leaves it stopped. The real
                ' control, whose settings.autoStart is true by default, starts playback as soon as
                ' URL is set.
                StopPlaying()
                _url = value
                currentPlaylist.clear()
                currentPlaylist.appendItem(newMedia(value))
                _index = 0
            End Set
        End Property

        Public ReadOnly Property currentMedia As WMPMedia
            Get
                If _index < currentPlaylist.count Then Return currentPlaylist.item(_index)
                Return Nothing
            End Get
        End Property

        Public Function newMedia(url As String) As WMPMedia
            Return New WMPMedia(url)
        End Function

        Friend Sub StartPlaying()
            If ItemClock.Enabled OrElse currentPlaylist.count = 0 Then Return
            If _index >= currentPlaylist.count Then _index = 0
            ItemClock.Start()
            RaiseEvent PlayStateChange(Me, New _WMPOCXEvents_PlayStateChangeEvent(Playing))
        End Sub

        Friend Sub StopPlaying()
            If Not ItemClock.Enabled Then Return
            ItemClock.Stop()
            _index = 0
            RaiseEvent PlayStateChange(Me, New _WMPOCXEvents_PlayStateChangeEvent(Stopped))
        End Sub

        ''' <summary>
        ''' The current item's time is up: it ends, and the next one starts; after the last item
        ''' the first starts again when looping, else playback stops.
        ''' </summary>
        Private Sub ItemClock_Tick(sender As Object, e As EventArgs) Handles ItemClock.Tick
            RaiseEvent PlayStateChange(Me, New _WMPOCXEvents_PlayStateChangeEvent(MediaEnded))
            _index += 1
            If _index >= currentPlaylist.count Then
                If Not settings.IsLooping Then
                    StopPlaying()
                    Return
                End If
                _index = 0
            End If
            RaiseEvent PlayStateChange(Me, New _WMPOCXEvents_PlayStateChangeEvent(Playing))
        End Sub
    End Class

End Namespace
