Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' Plays the items of a media list one after another on the media engine's players (a pad's
''' list): each item is cued on a free player and played when the one before has been started.
''' </summary>
Public Class MediaListPlayer
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' How far closing an item goes
    ''' </summary>
    Public Enum CloseItemLevelEnum
        Unspecified = 0
        [Nothing] = 1
        ''' <summary>Stop playing, keep the item cued</summary>
        StopPlayback = 2
        ''' <summary>Release the cue only</summary>
        CueOnly = 3
        ''' <summary>Release what the item cued</summary>
        CueLevel = 4
        ''' <summary>Release the item's player</summary>
        LogItemPlayer = 5
        ''' <summary>Dump the item and close its player</summary>
        DumpAndClose = 6
        All = 7
        Everything = 8
    End Enum

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub NotifyPropertyChanged(<CallerMemberName> Optional propName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private _MediaList As MediaList
    Public Property MediaList As MediaList
        Get
            Return _MediaList
        End Get
        Set(value As MediaList)
            If _MediaList IsNot value Then
                _MediaList = value
                CurrentIndex = -1
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    ''' <summary>The players the list plays on</summary>
    Public Property MediaPlayers As MediaPlayers

    Private _IsListRunning As Boolean
    Public Property IsListRunning As Boolean
        Get
            Return _IsListRunning
        End Get
        Private Set(value As Boolean)
            If _IsListRunning <> value Then
                _IsListRunning = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Private _CurrentIndex As Integer = -1
    ''' <summary>The index of the item playing, -1 before the first</summary>
    Public Property CurrentIndex As Integer
        Get
            Return _CurrentIndex
        End Get
        Private Set(value As Integer)
            If _CurrentIndex <> value Then
                _CurrentIndex = value
                NotifyPropertyChanged()
                NotifyPropertyChanged(NameOf(CurrentListItem))
            End If
        End Set
    End Property

    Public ReadOnly Property CurrentListItem As MediaListItem
        Get
            If _MediaList Is Nothing OrElse _CurrentIndex < 0 OrElse _CurrentIndex >= _MediaList.Items.Count Then Return Nothing
            Return _MediaList.Items(_CurrentIndex)
        End Get
    End Property

    Public Sub New(mediaList As MediaList, mediaPlayers As MediaPlayers)
        Me.MediaList = mediaList
        Me.MediaPlayers = mediaPlayers
    End Sub

    ''' <summary>
    ''' Plays the list's next item; at the end of the list the list stops. False when no player
    ''' could take the item.
    ''' </summary>
    Public Async Function PlayNextAsync() As Task(Of Boolean)
        If _MediaList Is Nothing OrElse MediaPlayers Is Nothing Then Return False
        Dim nextIndex As Integer = _CurrentIndex + 1
        If nextIndex >= _MediaList.Items.Count Then
            StopList()
            Return False
        End If
        CurrentIndex = nextIndex
        IsListRunning = True
        Dim item As MediaItem = CurrentListItem?.MediaItem
        Dim player As MediaPlayerBase = MediaPlayers.Players.Values.FirstOrDefault(Function(p) p.State.Status <= MediaPlayerState.StatusEnum.Closed)
        If item Is Nothing OrElse player Is Nothing Then Return False
        If Not Await player.CueItemAsync(item, New MediaPlayerBase.ItemParams(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User, MediaEngCoreShared.PlayMediaSourceEnum.OnScreen)) Then Return False
        Await player.PlayAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User)
        Return True
    End Function

    ''' <summary>Stops playing on through the list; the next play starts at the first item</summary>
    Public Sub StopList()
        IsListRunning = False
        CurrentIndex = -1
    End Sub
End Class
