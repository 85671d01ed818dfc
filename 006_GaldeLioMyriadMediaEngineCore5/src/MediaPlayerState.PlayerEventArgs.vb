Imports System.Runtime.Serialization

Partial Public Class MediaPlayerState

    ''' <summary>
    ''' What a player did (or is about to do, for a preview action) to which item, and who asked.
    ''' NewValue and NewValue2 carry the action's numbers: the loop reference and its done count,
    ''' the list index and count, the play rate and pitch flag, or the preview flag.
    ''' </summary>
    <DataContract()>
    Public Class PlayerEventArgs
        Inherits EventArgs

        Public Enum ActionEnum
            Closed = 0
            Closing = 1
            Open = 2
            Cue = 3
            Cued = 4
            Play = 5
            Playing = 6
            Pausing = 7
            Paused = 8
            LoopActivated = 10
            LoopRestarted = 11
            LoopCompleted = 12
            LoopDiscarded = 13
            PlayingListItemChange = 20
            PlayingListItemFinished = 21
            PreviewModeChange = 30
            Locked = 40
        End Enum

        ''' <summary>
        ''' System is 0, the default of every optional actionSource argument.
        ''' </summary>
        Public Enum ActionSourceEnum
            System = 0
            User = 1
            Ui = 2
            Automation = 3
            Unknown = 99
        End Enum

        Public Sub New()
        End Sub

        Public Sub New(action As ActionEnum, mediaItem As MediaItem, playMode As PlayModeEnum, actionSource As ActionSourceEnum)
            Me.Action = action
            Me.MediaItem = mediaItem
            Me.PlayMode = playMode
            Me.ActionSource = actionSource
        End Sub

        Public Sub New(action As ActionEnum, newValue As Double, mediaItem As MediaItem, playMode As PlayModeEnum, actionSource As ActionSourceEnum)
            Me.New(action, mediaItem, playMode, actionSource)
            Me.NewValue = newValue
        End Sub

        <DataMember()> Public Property Action As ActionEnum
        <DataMember()> Public Property ActionSource As ActionSourceEnum
        <DataMember(EmitDefaultValue:=False)> Public Property MediaItem As MediaItem
        <DataMember(EmitDefaultValue:=False)> Public Property PlayMode As PlayModeEnum
        <DataMember(EmitDefaultValue:=False)> Public Property NewValue As Double
        <DataMember(EmitDefaultValue:=False)> Public Property NewValue2 As Double
        <DataMember(EmitDefaultValue:=False)> Public Property LogReference As Integer
        <DataMember(EmitDefaultValue:=False)> Public Property ExtSchedulerReference As String
        <DataMember(EmitDefaultValue:=False)> Public Property PlayMediaSource As MediaEngCoreShared.PlayMediaSourceEnum

        ''' <summary>
        ''' Set by a preview handler that has dealt with the action, so the player does not carry
        ''' it out.
        ''' </summary>
        <DataMember(EmitDefaultValue:=False)> Public Property Handled As Boolean

        Public Overrides Function ToString() As String
            Return $"{Action} ({ActionSource}) '{If(MediaItem?.ToString, "")}' {NewValue}/{NewValue2} log:{LogReference}"
        End Function
    End Class

    ''' <summary>
    ''' PlayingListItemChange of a list player: the list entry now playing (NewValue its index,
    ''' NewValue2 the number of entries).
    ''' </summary>
    <DataContract()>
    Public Class PlayerListItemChangedEventArgs
        Inherits PlayerEventArgs

        Public Sub New()
        End Sub

        Public Sub New(listItem As MediaListItem, index As Integer, count As Integer, actionSource As ActionSourceEnum)
            MyBase.New(ActionEnum.PlayingListItemChange, index, listItem?.MediaItem, PlayModeEnum.PlayAll, actionSource)
            Me.ListItem = listItem
            NewValue2 = count
        End Sub

        <DataMember(EmitDefaultValue:=False)> Public Property ListItem As MediaListItem
    End Class

End Class
