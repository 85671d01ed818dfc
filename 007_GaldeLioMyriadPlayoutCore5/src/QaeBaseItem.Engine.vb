Option Explicit On
Option Strict On
Option Compare Binary

Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.Common5
Imports System.Runtime.Serialization
Imports System.Threading.Tasks

''' <summary>
''' The part of QaeBaseItem that ties an item to its engine: the kinds of item, the cue levels
''' and results, the work each kind of item must do, the engine's asynchronous calls and the
''' debug trace.
''' </summary>
Partial Public MustInherit Class QaeBaseItem

    ''' <summary>
    ''' True while the item's media is being cued; a cue asked for meanwhile (an urgent cue from the
    ''' played positions, or the primary item's cue of its secondary) waits for it instead.
    ''' </summary>
    Friend Property CueInProgress As Boolean

#Region "Enums"

    ''' <summary>
    ''' The kind of QAE item made for a log item (see GetQaeItemType / GetNewQaeItem)
    ''' </summary>
    Public Enum QaeItemTypeEnum
        Empty = 0
        MediaItem = 1
        CommandItem = 2
        HourStartItem = 3
        SplitItem = 4
        TimeItem = 5
        WaitingForGoItem = 6
    End Enum

    ''' <summary>
    ''' How far an item is prepared for playing. Cue never lowers the level.
    ''' </summary>
    Public Enum CueLevelEnum
        NotCued = 0
        PartCued = 1
        FullyCued = 2
    End Enum

    ''' <summary>
    ''' Results at or above CuedSuccessfully mean the item may be played.
    ''' </summary>
    Public Enum CueResultEnum
        FatallyFailed = -3
        Failed = -2
        RetryableFailure = -1
        CuedSuccessfully = 0
        PartCued = 1
        Success = 2
    End Enum

    Public Enum CueNextItemNeededReasonEnum
        ImmediateCueOnItemPlay
        ItemStartedDoCue
        TimeRemainToNextReachedCueTime
        DuringStartNextItem
        FadingOut
        SplitLogItemEnding
        ReCueNextItem
    End Enum

    Public Enum StartNextItemNeededReasonEnum
        ItemHasCompleted
        TimeRemainingToNextReachedZero
        AbTimeTimeReached
        AutoFadeReachedNotify
        FadeOutReachedNotify
        SplitItemEnded
        SplitItemFailedToStart
        SplitItemNetControlLost
        SplitItemNotWaitingForCompletion
    End Enum

#End Region

#Region "Engine"

    ''' <summary>
    ''' The engine playing this item
    ''' </summary>
    Protected _ParentQae As QnxtAudioEngine

    ''' <summary>
    ''' True while Play is starting the item
    ''' </summary>
    Protected _IsStarting As Boolean

    Protected _IsPausable As Boolean

    ''' <summary>
    ''' Why a waiting item waits (for example a smart transfer at the end of the hour)
    ''' </summary>
    Public Property Reason As IQae.ChangeModeReasonEnum

    ''' <summary>
    ''' The item has been queued to be written back to the log as played
    ''' </summary>
    Public Property IsMarkedAsDone As Boolean

    ''' <summary>
    ''' The item has played at all (fully, or through its secondary)
    ''' </summary>
    Public ReadOnly Property HasEverBeenOnAir As Boolean
        Get
            Return HasStarted <> QaeItemHasStartedEnum.NotStarted OrElse StartDateTimeUtc > Date.MinValue
        End Get
    End Property

    ''' <summary>
    ''' The item plays audio through a media player
    ''' </summary>
    Public ReadOnly Property IsAudioItem As Boolean
        Get
            Return QaeType = QaeItemTypeEnum.MediaItem
        End Get
    End Property

    ''' <summary>
    ''' The time left to the end of the item; negative once it has been trimmed past its end
    ''' (AutoFade)
    ''' </summary>
    Public ReadOnly Property RemainingDuration As TimeSpan
        Get
            Return RemainingTimeOverall
        End Get
    End Property

    ''' <summary>
    ''' The log item is a part this item plays (same log reference, or this item's secondary)
    ''' </summary>
    Public Function IsParentOf(logItem As LogItem) As Boolean
        If logItem Is Nothing OrElse _LogItem Is Nothing Then Return False
        If _SecondaryQaeItem?.LogItem IsNot Nothing AndAlso _SecondaryQaeItem.LogItem.Reference = logItem.Reference Then Return True
        Return _LogItem.Reference <> 0 AndAlso _LogItem.Reference = logItem.Reference AndAlso Not ReferenceEquals(_LogItem, logItem)
    End Function

    ''' <summary>
    ''' Prepares the item's own media to the level asked for
    ''' </summary>
    Protected MustOverride Function DoCueWork(level As CueLevelEnum) As CueResultEnum
    ''' <summary>
    ''' Starts the item's own media
    ''' </summary>
    Protected MustOverride Function DoPlaySelfWork() As CueResultEnum
    ''' <summary>
    ''' Releases what the item holds once it has completed
    ''' </summary>
    Protected Friend MustOverride Sub DoCompletedWork()
    Protected MustOverride Sub DoCloseWork(closeLevel As MediaListPlayer.CloseItemLevelEnum)
    Public MustOverride ReadOnly Property IsPausable As Boolean

#End Region

#Region "State change"

    Partial Public Class StateChangeEventArgs
        ''' <summary>
        ''' The item cues the next one as it starts (it has little or no length of its own), so the
        ''' engine need hold only one item ahead of it
        ''' </summary>
        Public Property CurrentItemMayBeShort As Boolean
    End Class

#End Region

#Region "Asynchronous calls used by the engine"

    Public Function CueAsync(cueLevel As CueLevelEnum) As Task(Of CueResultEnum)
        Return Task.Run(Function() Cue(cueLevel))
    End Function

    Public Function PlayAsync() As Task(Of CueResultEnum)
        Return Task.Run(Function() Play())
    End Function

    Public Function FadeOutAsync(startTime As TimeSpan, duration As TimeSpan, notifyVolume As Single, changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Task(Of CueResultEnum)
        Return Task.Run(Function() FadeOut(startTime, duration, notifyVolume, changeReference))
    End Function

    Public Function UpdateVolumeChangesAsync() As Task
        Return Task.Run(Sub() UpdateVolumeChanges())
    End Function

    ''' <summary>
    ''' Takes the log item's changes; False when the item must be replaced instead. A changed
    ''' hooked (secondary) item is taken by the secondary.
    ''' </summary>
    Public Function UpdateItemAsync(logItem As LogItem, potentialSecondaryLogItem As LogItem) As Task(Of Boolean)
        Return Task.Run(Function()
                            If Not UpdateItem(logItem) Then Return False
                            If potentialSecondaryLogItem IsNot Nothing AndAlso _SecondaryQaeItem IsNot Nothing Then
                                Return _SecondaryQaeItem.UpdateItem(potentialSecondaryLogItem)
                            End If
                            Return True
                        End Function)
    End Function

#End Region

#Region "Debug trace"

    Private Const ItemDebugMode As DebugMode = DebugMode.Maximum

    Protected Sub DebugWrite(format As String, ParamArray args() As Object)
        If Not ___BRDebug.DebugEnabled Then Return
        Dim text As String = If(args Is Nothing OrElse args.Length = 0, format, String.Format(format, args))
        ___BRDebug.Append($"{Me.GetType.Name}: {text}", ItemDebugMode, DebugIndent.None)
    End Sub

    Protected Function DebugScope(<System.Runtime.CompilerServices.CallerMemberName> Optional method As String = "") As IDisposable
        Return New ItemDebugScope(Me, method, "", ItemDebugMode)
    End Function

    Protected Function DebugScope(format As String, ParamArray args() As Object) As IDisposable
        Return DebugScope(ItemDebugMode, If(args Is Nothing OrElse args.Length = 0, format, String.Format(format, args)))
    End Function

    Protected Function DebugScope(mode As DebugMode, text As String) As IDisposable
        Return New ItemDebugScope(Me, New StackFrame(1).GetMethod().Name, text, mode)
    End Function

    ''' <summary>
    ''' Indents the trace from its creation to its disposal
    ''' </summary>
    Private NotInheritable Class ItemDebugScope
        Implements IDisposable

        Private ReadOnly _Text As String
        Private ReadOnly _Mode As DebugMode
        Private _Disposed As Boolean

        Public Sub New(item As QaeBaseItem, method As String, text As String, mode As DebugMode)
            _Text = $"{item.GetType.Name}.{method}"
            _Mode = mode
            ___BRDebug.Append($"{_Text} {text}", mode, DebugIndent.Indent)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _Disposed Then Return
            _Disposed = True
            ___BRDebug.Append($"{_Text} done", _Mode, DebugIndent.Outdent)
        End Sub
    End Class

#End Region

End Class
