Imports System.ComponentModel
Imports GaldeLio.Common5
Imports GaldeLio.SmoothStream5

''' <summary>
''' The device side of a local media player, one per kind of content (MediaPlayerAudio for audio
''' files). It carries out open, cue, play, pause, seek and close on its device through the Do…Work
''' members, keeps the shared MediaPlayerState up to date and reports what happened to its owning
''' MediaPlayerLocal through its events.
''' </summary>
Public MustInherit Class MediaSinglePlayerBase
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' The state shared with the owning player.
    ''' </summary>
    Protected ReadOnly _State As MediaPlayerState
    Protected _Initialised As Boolean

    Public Sub New(state As MediaPlayerState)
        _State = state
    End Sub

#Region "Properties"
    Public Property Reference As Integer
    Public Property Settings As PlayerSettings
    Public Property DefaultVolume As Single

    ''' <summary>
    ''' When False, an audio player that reaches the end of its item cues it again instead of
    ''' closing.
    ''' </summary>
    Public Property AutoCloseAtEnd As Boolean = True

    Public MustOverride ReadOnly Property PlayerType As MediaItem.ContentTypesEnum
    Public MustOverride Property CurrentVolume As Single

    Private _CurrentLevels As Multimedia5.LevelsStructure
    Public Property CurrentLevels As Multimedia5.LevelsStructure
        Get
            Return _CurrentLevels
        End Get
        Protected Set(value As Multimedia5.LevelsStructure)
            _CurrentLevels = value
            RaiseEvent LevelsChangedEvent(Me, value)
        End Set
    End Property
#End Region

#Region "Events to the owning player"
    Public Event ActionEvent(sender As MediaSinglePlayerBase, e As MediaPlayerState.PlayerEventArgs)
    Public Event LevelsChangedEvent(sender As MediaSinglePlayerBase, levels As Multimedia5.LevelsStructure)
    Public Event CurrentVolumeChangedEvent(sender As MediaSinglePlayerBase, newVolume As Single)
    Public Event PositionNotifyEvent(sender As MediaSinglePlayerBase, e As AudioPlayer.PositionNotifyEventArgs)
    Public Event VolumeChangedNotificationEvent(sender As MediaSinglePlayerBase, e As AudioPlayer.VolumeNotifyEventArgs)
    Public Event PlayerErrorEvent(sender As MediaSinglePlayerBase, e As AudioPlayer.PlayerErrorEventArgs)
    ''' <summary>
    ''' The item played to its end; the owner decides what comes next (the next list item, or a
    ''' close).
    ''' </summary>
    Public Event EndReachedEvent(sender As MediaSinglePlayerBase, e As EventArgs)

    Protected Sub TriggerActionEvent(e As MediaPlayerState.PlayerEventArgs)
        RaiseEvent ActionEvent(Me, e)
    End Sub

    Protected Sub CurrentVolumeHasChangedNotification(newVolume As Single)
        RaiseEvent CurrentVolumeChangedEvent(Me, newVolume)
        NotifyPropertyChanged("CurrentVolume")
    End Sub

    Protected Sub TriggerPositionNotification(e As AudioPlayer.PositionNotifyEventArgs)
        RaiseEvent PositionNotifyEvent(Me, e)
    End Sub

    Protected Sub TriggerVolumeChangedNotification(e As AudioPlayer.VolumeNotifyEventArgs)
        RaiseEvent VolumeChangedNotificationEvent(Me, e)
    End Sub

    Protected Sub TriggerPlayerError(e As AudioPlayer.PlayerErrorEventArgs)
        RaiseEvent PlayerErrorEvent(Me, e)
    End Sub
#End Region

#Region "Device members"
    Public MustOverride Sub InitialisePlayer(reference As Integer, settings As PlayerSettings, newDefaultVolume As Single, myriadSmoothStreamSettings As MyriadSmoothStreamSettings)
    Public MustOverride Sub TerminatePlayer()
    Friend MustOverride Sub SetReportErrors(value As Boolean)

    Public MustOverride Function AddVolumeChange(change As VolumeChange) As Boolean
    Public MustOverride Function RemoveVolumeChange(changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Boolean
    Public MustOverride Function GetVolumeChangeReferences() As List(Of Integer)
    Public MustOverride Function GetVolumeChanges() As List(Of VolumeChange)
    Public MustOverride Function AddPositionNotification(position As AudioPlayer.PositionNotification) As Boolean
    Public MustOverride Function RemovePositionNotification(notifyReference As Long, userData As Long) As Boolean
    Public MustOverride Function GetActiveLoopReference() As Integer
    Public MustOverride Function GetActiveLoopDoneCount() As Integer
    Public MustOverride Function CompleteActiveLoopAsync(jumpToLoopEnd As Boolean) As Task(Of Boolean)

    Protected MustOverride Function DoCloseWorkAsync(actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task
    Protected MustOverride Function DoReCueWorkAsync(actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of Boolean)
    Protected MustOverride Function DoCueNewItemWorkAsync(newMediaItem As MediaItem, cueNewItemParams As CueNewItemParams, actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of Boolean)
    Protected MustOverride Function DoPauseWorkAsync(actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of Boolean)
    Protected MustOverride Function DoPlayWorkAsync(actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of Boolean)
    Protected MustOverride Function DoSeekWorkAsync(seekPosition As TimeSpan, actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of Boolean)
#End Region

#Region "Commands from the owning player"
    ''' <summary>
    ''' Opens and cues a new item; the device raises Open, then Cued follows here.
    ''' </summary>
    Public Async Function CueNewItemAsync(newMediaItem As MediaItem, cueNewItemParams As CueNewItemParams, actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of Boolean)
        If Not _Initialised OrElse newMediaItem Is Nothing Then Return False
        If Not Await DoCueNewItemWorkAsync(newMediaItem, cueNewItemParams, actionSource) Then Return False
        TriggerActionEvent(New MediaPlayerState.PlayerEventArgs(MediaPlayerState.PlayerEventArgs.ActionEnum.Cued, newMediaItem, _State.PlayMode, actionSource))
        Return True
    End Function

    Public Async Function ReCueAsync(actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of Boolean)
        If Not _State.HasContent Then Return False
        If Not Await DoReCueWorkAsync(actionSource) Then Return False
        TriggerActionEvent(New MediaPlayerState.PlayerEventArgs(MediaPlayerState.PlayerEventArgs.ActionEnum.Cued, _State.MediaItem, _State.PlayMode, actionSource))
        Return True
    End Function

    Public Async Function PlayAsync(actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of Boolean)
        If Not _State.HasContent Then Return False
        If Not Await DoPlayWorkAsync(actionSource) Then Return False
        TriggerActionEvent(New MediaPlayerState.PlayerEventArgs(MediaPlayerState.PlayerEventArgs.ActionEnum.Playing, _State.MediaItem, _State.PlayMode, actionSource))
        Return True
    End Function

    Public Async Function PauseAsync(actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of Boolean)
        If Not _State.HasContent Then Return False
        If Not Await DoPauseWorkAsync(actionSource) Then Return False
        TriggerActionEvent(New MediaPlayerState.PlayerEventArgs(MediaPlayerState.PlayerEventArgs.ActionEnum.Paused, _State.MediaItem, _State.PlayMode, actionSource))
        Return True
    End Function

    Public Async Function SeekAsync(seekPosition As TimeSpan, actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of Boolean)
        If Not _State.HasContent Then Return False
        Return Await DoSeekWorkAsync(seekPosition, actionSource)
    End Function

    ''' <summary>
    ''' Closes the item: Closing, the device's close work, then the state is cleared and Closed
    ''' raised. The events are raised only when notify is True and there was an item.
    ''' </summary>
    Public Async Function CloseAsync(notify As Boolean, actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of Boolean)
        If _State.ClosingInProgress Then Return False
        Dim closedItem As MediaItem = _State.MediaItem
        Dim playMode As MediaPlayerState.PlayModeEnum = _State.PlayMode
        _State.ClosingInProgress = True
        Try
            If notify AndAlso closedItem IsNot Nothing Then TriggerActionEvent(New MediaPlayerState.PlayerEventArgs(MediaPlayerState.PlayerEventArgs.ActionEnum.Closing, closedItem, playMode, actionSource))
            _State.Status = MediaPlayerState.StatusEnum.Closing
            Await DoCloseWorkAsync(actionSource)
            _State.Clear()
        Finally
            _State.ClosingInProgress = False
        End Try
        If notify AndAlso closedItem IsNot Nothing Then TriggerActionEvent(New MediaPlayerState.PlayerEventArgs(MediaPlayerState.PlayerEventArgs.ActionEnum.Closed, closedItem, playMode, actionSource))
        Return True
    End Function

    ''' <summary>
    ''' The device reached the end of the item.
    ''' </summary>
    Protected Function OnEndReachedAsync() As Task
        RaiseEvent EndReachedEvent(Me, EventArgs.Empty)
        Return Task.CompletedTask
    End Function

    ''' <summary>
    ''' The device closed the item by itself (at its end): the state follows with the same
    ''' Closing and Closed events as a requested close.
    ''' </summary>
    Protected Function MediaHasSelfClosedAsync() As Task(Of Boolean)
        Return CloseAsync(True, MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System)
    End Function
#End Region

End Class
