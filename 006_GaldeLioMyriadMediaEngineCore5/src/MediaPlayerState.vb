Imports System.ComponentModel
Imports System.Runtime.Serialization

''' <summary>
''' What a media player holds and how far it has got: its status, the item, the play mode and
''' segment, the positions and the section of the item they fall in. A local player shares one
''' state between its own members and its single player; a remote player mirrors the host's.
''' </summary>
<DataContract()>
Partial Public Class MediaPlayerState
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#Region "Enums"
    ''' <summary>
    ''' Lookups filter players with "&lt;=", so a lower number means more available: a player at or
    ''' below Closed can take a new item, Any takes every player.
    ''' </summary>
    Public Enum StatusEnum
        Closed = 0
        Closing = 1
        Open = 16
        Cued = 32
        Paused = 48
        Pausing = 56
        Playing = 64
        ''' <summary>
        ''' Playing, and the position has reached the extro.
        ''' </summary>
        OutroStarted = 96
        Any = 65535
    End Enum

    Public Enum PlayModeEnum
        NotSet = 0
        None = NotSet
        SingleItem = 1
        PlayAll = 2
        PlaySegment = 3
        Stopped = 4
    End Enum

    Public Enum SegmentTypeEnum
        None = 0
        Intro = 1
        Hook = 2
        Extro = 3
        Other = 99
    End Enum

    ''' <summary>
    ''' The reference of a volume change on a player, so a later call can replace or remove it. A
    ''' notified FadeOut closes the player when it ends.
    ''' </summary>
    Public Enum VolumeChangeReasonEnum
        AutoFade = 1
        ForceFade = 2
        AutoHook = 3
        IntroduckStart = 4
        IntroduckEnd = 5
        FadeOut = 6
        IdiotTrap = 7
        ClockAutoPlay = 8
        PreItemDuckToNextLevelOnStart = 9
        PreItemDuckToDuckUnderSweepers = 10
    End Enum

    ''' <summary>
    ''' Where the played position lies in the item. The state sets Unknown, PreIntro, Intro
    ''' (talk-over), Music, NearExtro (within NEAR_EXTRO of the extro) and InsideExtro; the other names
    ''' are the sections and warnings views and playout items use.
    ''' </summary>
    Public Enum CurrentSectionEnum
        Unknown = 0
        PreIntro = 1
        DuringIntro = 2
        Intro = 3
        Talk = 4
        MainSection = 5
        Music = 6
        PreExtroFirstStage = 7
        PreExtroSecondStage = 8
        NearExtro = 9
        Extro = 10
        InsideExtro = 11
        PostExtro = 12
        WarningNotStarted = 20
        Warning = 21
        Warning10Secs = 22
        Warning5Secs = 23
        WarningEnded = 24
    End Enum

    ''' <summary>
    ''' How long before the extro the section reads NearExtro: the first pre-extro stage.
    ''' </summary>
    Public Shared ReadOnly NEAR_EXTRO As TimeSpan = TimeSpan.FromSeconds(MediaEngCoreShared.ITEM_PREEXTRO_FIRSTSTAGE)
#End Region

#Region "Item and status"
    Private _Status As StatusEnum
    <DataMember()>
    Public Property Status As StatusEnum
        Get
            Return _Status
        End Get
        Set(value As StatusEnum)
            If Not _Status.Equals(value) Then
                _Status = value
                NotifyPropertyChanged("Status")
                NotifyPropertyChanged("IsPlaying")
                NotifyPropertyChanged("IsCued")
                NotifyPropertyChanged("HasContent")
            End If
        End Set
    End Property

    Private _MediaItem As MediaItem
    <DataMember(EmitDefaultValue:=False)>
    Public Property MediaItem As MediaItem
        Get
            Return _MediaItem
        End Get
        Set(value As MediaItem)
            If _MediaItem Is Nothing OrElse Not _MediaItem.Equals(value) Then
                _MediaItem = value
                NotifyPropertyChanged("MediaItem")
                NotifyPropertyChanged("HasContent")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Playing, including in the outro.
    ''' </summary>
    Public ReadOnly Property IsPlaying As Boolean
        Get
            Return _Status = StatusEnum.Playing OrElse _Status = StatusEnum.OutroStarted
        End Get
    End Property

    Public ReadOnly Property IsCued As Boolean
        Get
            Return _Status = StatusEnum.Cued
        End Get
    End Property

    ''' <summary>
    ''' An item is open in the player (from Open up to the close).
    ''' </summary>
    Public ReadOnly Property HasContent As Boolean
        Get
            Return _MediaItem IsNot Nothing AndAlso _Status >= StatusEnum.Open
        End Get
    End Property

    ''' <summary>
    ''' Set while the player is closing its item, so late position and status reports are dropped.
    ''' </summary>
    Public Property ClosingInProgress As Boolean

    Private _PlayMode As PlayModeEnum
    <DataMember(EmitDefaultValue:=False)>
    Public Property PlayMode As PlayModeEnum
        Get
            Return _PlayMode
        End Get
        Set(value As PlayModeEnum)
            If Not _PlayMode.Equals(value) Then
                _PlayMode = value
                NotifyPropertyChanged("PlayMode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The part of the item played in PlaySegment mode.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    Public Property MediaSegmentToPlay As MediaTiming

    <DataMember()>
    Public Property PlayRate As Single = 1.0!

    <DataMember()>
    Public Property PreservePitch As Boolean = True

    ''' <summary>
    ''' The item plays at other than normal speed.
    ''' </summary>
    Public ReadOnly Property HasPlayRate As Boolean
        Get
            Return PlayRate <> 1.0!
        End Get
    End Property

    Private _ActiveLoop As MediaLoopTiming
    <DataMember(EmitDefaultValue:=False)>
    Public Property ActiveLoop As MediaLoopTiming
        Get
            Return _ActiveLoop
        End Get
        Set(value As MediaLoopTiming)
            If _ActiveLoop Is Nothing OrElse Not _ActiveLoop.Equals(value) Then
                _ActiveLoop = value
                NotifyPropertyChanged("ActiveLoop")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property ActiveLoopDoneCount As Integer = -1

    Private _ListPlaySummary As String
    ''' <summary>
    ''' Where a playing list has got to, such as "List Item 2 of 5".
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    Public Property ListPlaySummary As String
        Get
            Return _ListPlaySummary
        End Get
        Set(value As String)
            If _ListPlaySummary Is Nothing OrElse Not _ListPlaySummary.Equals(value) Then
                _ListPlaySummary = value
                NotifyPropertyChanged("ListPlaySummary")
            End If
        End Set
    End Property
#End Region

#Region "Positions"
    ''' <summary>
    ''' Time from the start of the file to the extro; it is shortened by the extro offset (a
    ''' negative offset ends the item that much before its extro).
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    Public Property ExtroOffset As TimeSpan

    Public Sub SetExtroOffset(newOffset As TimeSpan)
        If ExtroOffset = newOffset Then Return
        ExtroOffset = newOffset
        NotifyPropertyChanged("RemainingTimeToExtro")
    End Sub

    ''' <summary>
    ''' As the player reports them; remaining can be negative and the percent outside 0 to 100.
    ''' </summary>
    <DataMember()> Public Property PlayedTimeActual As TimeSpan
    <DataMember()> Public Property RemainingTimeActual As TimeSpan
    <DataMember()> Public Property OverallPercentPlayedActual As Double

    ''' <summary>
    ''' The same positions held inside the item: never below zero, the percent within 0 to 100.
    ''' </summary>
    Public ReadOnly Property PlayedTimeReported As TimeSpan
        Get
            Return If(PlayedTimeActual < TimeSpan.Zero, TimeSpan.Zero, PlayedTimeActual)
        End Get
    End Property

    Public ReadOnly Property OverallPercentPlayedReported As Double
        Get
            Return ModGeneral.ToRange(OverallPercentPlayedActual, 0, 100)
        End Get
    End Property

    ''' <summary>
    ''' Time left until the extro (less the extro offset) is reached; the remaining time when the
    ''' item has no media item.
    ''' </summary>
    Public ReadOnly Property RemainingTimeToExtro As TimeSpan
        Get
            If _MediaItem Is Nothing OrElse _MediaItem.Extro Is Nothing Then Return RemainingTimeActual
            Return _MediaItem.Extro.Start + ExtroOffset - PlayedTimeActual
        End Get
    End Property

    Private _CurrentSection As CurrentSectionEnum
    <DataMember(EmitDefaultValue:=False)>
    Public Property CurrentSection As CurrentSectionEnum
        Get
            Return _CurrentSection
        End Get
        Private Set(value As CurrentSectionEnum)
            If Not _CurrentSection.Equals(value) Then
                _CurrentSection = value
                NotifyPropertyChanged("CurrentSection")
            End If
        End Set
    End Property

    ''' <summary>
    ''' How far through the current section the position is, 0 to 100.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    Public Property SectionPercentPlayed As Double

    ''' <summary>
    ''' Records the positions the player reports, works out the section they lie in, and moves a
    ''' playing player to OutroStarted once the extro is reached.
    ''' </summary>
    Public Sub SetPlayedPositions(playedTime As TimeSpan, remainingTime As TimeSpan, percentPlayed As Double)
        PlayedTimeActual = playedTime
        RemainingTimeActual = remainingTime
        OverallPercentPlayedActual = percentPlayed

        Dim sectionStart As TimeSpan = TimeSpan.Zero
        Dim sectionEnd As TimeSpan = TimeSpan.Zero
        If _MediaItem Is Nothing OrElse _MediaItem.MediaLength Is Nothing Then
            CurrentSection = CurrentSectionEnum.Unknown
        Else
            With _MediaItem
                Dim extroStart As TimeSpan = .Extro.Start + ExtroOffset
                If playedTime < .Intro.Start Then
                    CurrentSection = CurrentSectionEnum.PreIntro
                    sectionStart = .MediaLength.Start : sectionEnd = .Intro.Start
                ElseIf .Intro.HasLength AndAlso playedTime < .Intro.End Then
                    CurrentSection = If(.Intro.Start > .MediaLength.Start, CurrentSectionEnum.Talk, CurrentSectionEnum.Intro)
                    sectionStart = .Intro.Start : sectionEnd = .Intro.End
                ElseIf playedTime >= extroStart Then
                    CurrentSection = CurrentSectionEnum.InsideExtro
                    sectionStart = extroStart : sectionEnd = .MediaLength.End
                ElseIf playedTime >= extroStart - NEAR_EXTRO Then
                    CurrentSection = CurrentSectionEnum.NearExtro
                    sectionStart = extroStart - NEAR_EXTRO : sectionEnd = extroStart
                Else
                    CurrentSection = CurrentSectionEnum.Music
                    sectionStart = If(.Intro.HasLength, .Intro.End, .MediaLength.Start) : sectionEnd = extroStart - NEAR_EXTRO
                End If
            End With
        End If
        SectionPercentPlayed = If(sectionEnd > sectionStart, ModGeneral.ToRange(100 * (playedTime - sectionStart).TotalSeconds / (sectionEnd - sectionStart).TotalSeconds, 0, 100), 0)

        If _Status = StatusEnum.Playing AndAlso _CurrentSection = CurrentSectionEnum.InsideExtro Then Status = StatusEnum.OutroStarted

        NotifyPropertyChanged("PlayedTimeActual")
        NotifyPropertyChanged("RemainingTimeActual")
        NotifyPropertyChanged("RemainingTimeToExtro")
    End Sub

    ''' <summary>
    ''' Back to an empty, closed player; the play rate and pitch go back to normal.
    ''' </summary>
    Public Sub Clear()
        MediaItem = Nothing
        MediaSegmentToPlay = Nothing
        PlayMode = PlayModeEnum.NotSet
        PlayRate = 1.0!
        PreservePitch = True
        ActiveLoop = Nothing
        ActiveLoopDoneCount = -1
        ListPlaySummary = Nothing
        ExtroOffset = TimeSpan.Zero
        SetPlayedPositions(TimeSpan.Zero, TimeSpan.Zero, 0)
        Status = StatusEnum.Closed
    End Sub
#End Region

End Class
