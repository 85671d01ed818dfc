' Holds the audio engine's auto-trim stretch calculations, the fields and flags that track log
' timing updates and other pending work, and the settings, media engine, hardware and connection
' properties that raise change notifications. The stretch helpers chain together: the stretchable
' items are picked from the log timings, their extro durations are summed, and that total is
' scaled by the station's stretch or shrink percentage. Log hour-change handlers filter events
' against the current main item's sequence base. On a match they request a timing update, store
' the duration to the next stop, or request an active-items refresh. Social messages fan out to
' every external, OCP SE and split manager connection.
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Transactions
Imports GaldeLio.Common5
Imports GaldeLio.HardwareServiceCore5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5.Connections
Imports GaldeLio.MyriadPlayoutCore5.Connections.MyriadNetwork
Imports GaldeLio.MyriadPlayoutCore5.Extensions
Imports GaldeLio.MyriadPlayoutCore5.Hardware
Imports GaldeLio.MyriadPlayoutCore5.Qae
Imports GaldeLio.MyriadPlayoutCore5.ViewModels
Imports Microsoft.AspNet.SignalR.Client
Imports Prism.Commands


Partial Public Class QnxtAudioEngine
    Inherits QaeBase
    Implements GaldeLio.MyriadDatabaseCore5.IQae

    Friend SplitLengthsRequest As SplitLengthsRequestStructure

#Region "Auto-Trimming Events"

    Public Event AutoTrimStarting As EventHandler(Of AutoTrimProcessEventArgs)
    Public Event AutoTrimAbandoned As EventHandler(Of AutoTrimProcessEventArgs)
    Public Event AutoTrimFinished As EventHandler(Of AutoTrimProcessEventArgs)

#End Region

#Region "LogItemTiming status"

    ''' <summary>
    ''' Read through GetUpdatingLogItemTimingStatus. No code here assigns it, so it keeps the enum's
    ''' default until another member sets it.
    ''' </summary>
    Private _UpdatingLogItemTimingStatus As UpdatingLogItemTimingStatusEnum

    Public Function GetUpdatingLogItemTimingStatus() As UpdatingLogItemTimingStatusEnum
        Return _UpdatingLogItemTimingStatus
    End Function

    Private _UpdatingLogItemTimingCts As CancellationTokenSource
    ''' <summary>
    ''' A count of 1 lets only one holder in at a time, which serialises whatever guards the timing
    ''' update.
    ''' </summary>
    Private ReadOnly _UpdatingLogItemTimingSemaphore As New SemaphoreSlim(1)
    ''' <summary>
    ''' Created in the signalled state, so anything waiting on it passes straight through until the
    ''' event is reset.
    ''' </summary>
    Public ReadOnly UpdateLogTimingInactiveResetEvent As New ManualResetEventSlim(True)

    ''' <summary>
    ''' Returns an empty list when song stretch is disabled. Otherwise it keeps waiting songs that
    ''' have media timing, no loops and a TimeStretchOption of 0. A song whose engine item is the
    ''' first active item is dropped, as is one whose engine item exists but is not among the active
    ''' items.
    ''' </summary>
    Private Function GetStretchableItems(localQaeState As QaeState, logItemTimings As List(Of LogItemTiming), isSongStretchEnabled As Boolean) As List(Of LogItemTiming)
        Dim stretchableItems As New List(Of LogItemTiming)
        If Not isSongStretchEnabled Then Return stretchableItems

        For Each itemTiming As LogItemTiming In logItemTimings
            With itemTiming
                ' Stops at the first timing after the next timed item, so only items up to and
                ' including that point are considered; this relies on logItemTimings being in
                ' sequence order.
                If .ItemSequence.IsAfter(localQaeState.NextTimeItemSequence) Then Exit For

                Dim qaeItem As QaeBaseItem
                If .ItemType = MyriadItemTypes.Song AndAlso .MediaItemTiming IsNot Nothing AndAlso Not .MediaItemTiming.HasLoops AndAlso .MediaItemTiming.TimeStretchOption = 0 AndAlso .ItemStatus = LogItemStatusEnum.Waiting Then
                    qaeItem = GetQaeItem(.ItemSequence.Reference)
                    ' IndexOf returns -1 when the item is absent and 0 for the first active item;
                    ' both fail the "> 0" test, so only items with no engine item yet, or later in
                    ' the active list, count as stretchable.
                    If qaeItem Is Nothing OrElse _ActiveItems.Items.IndexOf(qaeItem) > 0 Then
                        stretchableItems.Add(itemTiming)
                    End If
                End If
            End With
        Next

        Return stretchableItems
    End Function

    ''' <summary>
    ''' Adds up each item's effective relative extro in seconds; an empty list gives 0.
    ''' </summary>
    Private Function GetTotalStretchableDuration(qaeStretchableItems As List(Of LogItemTiming)) As Double
        Return qaeStretchableItems.Select(Function(q) q.GetEffectiveRelativeExtro(False).TotalSeconds).Sum()
    End Function

    ''' <summary>
    ''' Scales the total stretchable duration by the percentage setting. For example, 600 s of songs
    ''' with MaxTimeStretchPercentage 5 gives 600 × 0.05 = 30 s of possible stretch.
    ''' </summary>
    Private Function GetMaximumStretchableAmount(qaeStretchableItems As List(Of LogItemTiming), trimSettings As StationSettings.AutoTrimSettings) As TimeSpan
        Dim totalDuration As Double = GetTotalStretchableDuration(qaeStretchableItems)
        Dim stretchFactor As Double = trimSettings.MaxTimeStretchPercentage / 100
        ' A zero percentage returns TimeSpan.Zero directly, although the sum above has already
        ' been computed.
        If stretchFactor = 0 Then Return TimeSpan.Zero
        Return TimeSpan.FromSeconds(totalDuration * stretchFactor)
    End Function

    ''' <summary>
    ''' Works like the stretch limit but uses MaxTimeShrinkPercentage; 600 s at 10% allows 60 s of
    ''' shrinking.
    ''' </summary>
    Private Function GetMaximumShrinkableAmount(qaeStretchableItems As List(Of LogItemTiming), trimSettings As StationSettings.AutoTrimSettings) As TimeSpan
        Dim totalDuration As Double = GetTotalStretchableDuration(qaeStretchableItems)
        Dim shrinkFactor As Double = trimSettings.MaxTimeShrinkPercentage / 100
        If shrinkFactor = 0 Then Return TimeSpan.Zero
        Return TimeSpan.FromSeconds(totalDuration * shrinkFactor)
    End Function

    Public Event QaeStateTimingUpdated As EventHandler(Of EventArgs)

    ''' <summary>
    ''' Removes every entry for the log reference from all three candidate lists and skips any list
    ''' that is Nothing. Only the droppable runs are locked, on the container object; the trimmable
    ''' and stretchable lists are changed without a lock.
    ''' </summary>
    Private Sub QAE_AF_RemoveFromDropFadeLists(logReference As Integer, qaeDroppableItems As Qae_AllDroppableRuns, qaeTrimmableItems As List(Of LogItemTiming), qaeStretchableItems As List(Of LogItemTiming))
        ___BRDebug.Append("QAE_AF_RemoveFromDropFadeLists Started - LogReference:" & logReference, DebugMode.Normal, DebugIndent.Indent)

        If qaeDroppableItems IsNot Nothing Then
            ' Locks on the Qae_AllDroppableRuns instance itself, so other code must lock the same
            ' object to be serialised with this removal.
            SyncLock qaeDroppableItems
                For Each droppableRun As QAE_DroppableRun In qaeDroppableItems.Runs
                    droppableRun.Items.RemoveAll(Function(runItem) runItem.LogReference = logReference)
                Next
            End SyncLock
        End If

        If qaeTrimmableItems IsNot Nothing Then
            qaeTrimmableItems.RemoveAll(Function(t) t.ItemSequence.Reference = logReference)
        End If

        If qaeStretchableItems IsNot Nothing Then
            qaeStretchableItems.RemoveAll(Function(t) t.ItemSequence.Reference = logReference)
        End If

        ___BRDebug.Append("Success", DebugMode.Normal, DebugIndent.Outdent)
    End Sub

    ''' <summary>
    ''' Counters reported by SendMetrics; clearing them there uses Interlocked.Exchange so the read
    ''' and the reset happen as one step.
    ''' </summary>
    Private _ItemsStartedCount As Integer
    Private _ItemsDumpedCount As Integer

    ''' <summary>
    ''' Sends nothing while SegEditMode is on, and the counters are then left as they are. The same
    ''' sharedProps dictionary is attached to both metrics.
    ''' </summary>
    Public Sub SendMetrics(clearCounters As Boolean, sharedProps As Dictionary(Of String, String))
        If Not SegEditMode Then
            ' When clearing, each counter is read and reset on its own in one step, and that value
            ' is sent.
            MetricsWatcher.TrackMetric("ItemsStartedCount", If(clearCounters, Interlocked.Exchange(_ItemsStartedCount, 0), _ItemsStartedCount), sharedProps)
            MetricsWatcher.TrackMetric("ItemsDumpedCount", If(clearCounters, Interlocked.Exchange(_ItemsDumpedCount, 0), _ItemsDumpedCount), sharedProps)
        End If
    End Sub

#End Region

#Region "Db"

    Public Event LogPlaybackTransferred As LogPlaybackTransferredEventHandler

    Private _SharedSettings As SharedSettings
    Private _PlayoutSettings As PlayoutSettingsCore

    Private _AppCallback As IAppCallback

    Public Property SharedSettings As SharedSettings
        Get
            Return _SharedSettings
        End Get
        Set(value As SharedSettings)
            _SharedSettings = value
        End Set
    End Property

    Public Property PlayoutSettings As PlayoutSettingsCore
        Get
            Return _PlayoutSettings
        End Get
        Set(value As PlayoutSettingsCore)
            _PlayoutSettings = value
        End Set
    End Property

    Public Property AppCallback As IAppCallback
        Get
            Return _AppCallback
        End Get
        Set(value As IAppCallback)
            _AppCallback = value
        End Set
    End Property

    ''' <summary>
    ''' Acts only on hour-start updates not raised by the engine itself, while the mode is not Off
    ''' and this instance is the on-air controller. The edited block must also start at the main
    ''' item's sequence base. In that case the event is marked handled and a full timing update is
    ''' requested with LogIsEdited set and the split-timing flag passed on.
    ''' </summary>
    Protected Overrides Sub PreviewHourStartTimesUpdatedHandler(sender As MyriadLog, e As MyriadLog.HourStartTimesUpdatedEventArgs)
        If sender IsNot Nothing AndAlso e IsNot Nothing AndAlso e.Params.StartSequenceBase > 0 Then
            With e.Params
                If Not .CalledByQae AndAlso _QaeState IsNot Nothing AndAlso _QaeState.Mode <> DbCoreShared.QaeModeEnum.Off AndAlso _OnAirControl IsNot Nothing AndAlso _OnAirControl.IsController Then
                    If _QaeState.MainItemSequence.SequenceBase = .StartSequenceBase Then
                        e.Handled = True
                        RequestUpdateLogItemTiming(New UpdateLogItemTimingParamsStruct(True, True, True) With {.LogIsEdited = True, .SplitTimingUpdateNeeded = e.Params.SplitTimingUpdateNeeded}, False)
                    End If
                End If
            End With
        End If
    End Sub

    Protected Overrides Sub HourStartTimesUpdatedHandler(sender As MyriadLog, e As MyriadLog.HourStartTimesUpdatedEventArgs)
        ' A StartSequenceBase of 0 or less is ignored, as is any event while the engine state is
        ' missing or Off.
        If sender IsNot Nothing AndAlso e IsNot Nothing AndAlso e.Params.StartSequenceBase > 0 AndAlso _QaeState IsNot Nothing AndAlso _QaeState.Mode <> DbCoreShared.QaeModeEnum.Off Then
            With _QaeState
                If e.Params.StartSequenceBase = _QaeState.MainItemSequence.SequenceBase Then
                    ' Stores the log's total item duration up to the next stop only when the
                    ' update concerns the hour the main item belongs to.
                    .BaseTimeToNextStop = e.Params.RetTotalItemDurationUntilNextStop
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Writes the change to the debug log, then requests an active-items update for the added,
    ''' removed, replaced, edited and moved change types; any other change type is only logged.
    ''' </summary>
    Protected Overrides Sub LogHoursChangedHandler(sender As ILog, starthourutc As Date, endhourutc As Date, changetype As ILog.HoursChangeTypeEnum)
        ___BRDebug.Append(String.Format("QAE:HoursChanged start:{0} to: {1}, changeType:{2}", starthourutc.ToString(), endhourutc.ToString(), changetype.ToString()), DebugMode.Normal, DebugIndent.None)
        Select Case changetype
            Case ILog.HoursChangeTypeEnum.HoursAdded, ILog.HoursChangeTypeEnum.HoursRemoved, ILog.HoursChangeTypeEnum.HoursReplaced, ILog.HoursChangeTypeEnum.HoursEdited, ILog.HoursChangeTypeEnum.HoursMoved
                RequestUpdateActiveItems(True)
        End Select
    End Sub

#End Region


    Private _SilentMode As Boolean

    ''' <summary>
    ''' Raises a change notification only when the value actually changes.
    ''' </summary>
    Public Property SilentMode As Boolean
        Get
            Return _SilentMode
        End Get
        Set(value As Boolean)
            If Not _SilentMode.Equals(value) Then
                _SilentMode = value
                NotifyPropertyChanged("SilentMode")
            End If
        End Set
    End Property

#Region "MediaEngine"

    Private _MediaEngine As MediaEngine

    Public Property MediaEngine As MediaEngine
        Get
            Return _MediaEngine
        End Get
        Set(value As MediaEngine)
            ' Assigns and notifies when no engine is held yet or the new value is not equal to the
            ' current one.
            If _MediaEngine Is Nothing OrElse Not _MediaEngine.Equals(value) Then
                _MediaEngine = value
                NotifyPropertyChanged("MediaEngine")
            End If
        End Set
    End Property

#End Region


    Public ReadOnly ExternalConnections As New List(Of IMyriadConnection)
    Private _OcpSeConnection As MyriadSEConnectionBase

    ''' <summary>
    ''' False for an empty list; otherwise true when at least one connection has settings with
    ''' EffectiveEnabled set.
    ''' </summary>
    Private Function HasActiveExternalConnections() As Boolean
        If ExternalConnections Is Nothing OrElse ExternalConnections.Count = 0 Then Return False
        Return ExternalConnections.Where(Function(c) c.Settings IsNot Nothing AndAlso c.Settings.EffectiveEnabled).Any()
    End Function

    Public Property OcpSeConnection As MyriadSEConnectionBase
        Get
            Return _OcpSeConnection
        End Get
        Set(value As MyriadSEConnectionBase)
            If _OcpSeConnection Is Nothing OrElse Not _OcpSeConnection.Equals(value) Then
                _OcpSeConnection = value
                NotifyPropertyChanged("OcpSeConnection")
            End If
        End Set
    End Property

    Private _CommandProcessor As Commands.ProcessorBase

    ''' <summary>
    ''' The setter is private, so only this class can replace the processor, and it notifies only on
    ''' change.
    ''' </summary>
    Public Property CommandProcessor As Commands.ProcessorBase
        Get
            Return _CommandProcessor
        End Get
        Private Set(value As Commands.ProcessorBase)
            If _CommandProcessor Is Nothing OrElse Not _CommandProcessor.Equals(value) Then
                _CommandProcessor = value
                NotifyPropertyChanged("CommandProcessor")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Declared WithEvents, so any Handles clauses for the hardware manager follow whichever
    ''' instance the property assigns.
    ''' </summary>
    Private WithEvents _HardwareManager As HardwareManagerBase

    Public Property HardwareManager As HardwareManagerBase
        Get
            Return _HardwareManager
        End Get
        Set(value As HardwareManagerBase)
            If _HardwareManager Is Nothing OrElse Not _HardwareManager.Equals(value) Then
                _HardwareManager = value
                NotifyPropertyChanged("HardwareManager")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts an asynchronous send on every external connection and, when present, the OCP SE and
    ''' split manager connections. None of the returned tasks are awaited, and True is returned
    ''' whatever the outcome.
    ''' </summary>
    Public Function SendSocialMessage(reference As String, message As String) As Boolean
        For Each connection As IMyriadConnection In ExternalConnections
            connection.SendSocialMessageAsync(reference, message, SendSocialMessageSourceEnum.QAE)
        Next
        If OcpSeConnection IsNot Nothing Then
            OcpSeConnection.SendSocialMessageAsync(reference, message, SendSocialMessageSourceEnum.QAE)
        End If
        If SplitManagerConnection IsNot Nothing Then
            SplitManagerConnection.SendSocialMessageAsync(reference, message, SendSocialMessageSourceEnum.QAE)
        End If
        Return True
    End Function

    Private WithEvents _SplitManagerConnection As ISplitManager

#Region "Mode Changes"

    Public Event ModeChangedEvent As ModeChangedEventEventHandler

#End Region

#Region "Item Completed processing code"

    Public Event ItemCompletedEvent As ItemCompletedEventEventHandler
    Public Event PreviewActiveItemPromotedEvent As PreviewActiveItemPromotedEventEventHandler
    Public Event ActiveItemPromotedEvent As ActiveItemPromotedEventEventHandler

#End Region

    Private _SignalNextItemStarted As Boolean

#Region "Private Threads"

    Private _SendingFallbackListToEngine As Boolean
    ''' <summary>
    ''' Created unsignalled, so a wait on it blocks until work is signalled.
    ''' </summary>
    Private ReadOnly _EngineWorkRequested As New ManualResetEventSlim(False)

#Region "Start next item in progress"

    ''' <summary>
    ''' Pending start-next-item request flag and the UTC time that request was made.
    ''' </summary>
    Private _StartNextItemRequested As Boolean
    Private _StartNextItemRequestedDateTimeUtc As Date

    ''' <summary>
    ''' Set when we are activeley starting the next item, and cleared when we have finsihed.. Intended to make sure this code is not entered more than once.
    ''' </summary>
    ''' <remarks></remarks>
    Private ReadOnly _StartNextItemInProgress As New SemaphoreSlim(1)

#End Region

    ''' <summary>
    ''' Flags recording pending requests for completed-item removal, active-item updates and cue
    ''' checks, plus the options each request carries.
    ''' </summary>
    Private _RemoveCompletedItemsRequested As Boolean
    Private _UpdateActiveItemsRequested As Boolean
    Private _UpdateActiveItemsRequestLogHasChanged As Boolean
    Private _CheckEnoughMediaItemsFullyCuedRequested As Boolean
    Private _CheckEnoughMediaItemsFullyCuedForceCue As Boolean

    ''' <summary>
    ''' A pending log timing update, the parameters it will run with, and whether it has been
    ''' deferred.
    ''' </summary>
    Private _UpdateLogItemTimingRequested As Boolean
    Private _UpdateLogItemTimingParams As UpdateLogItemTimingParamsStruct
    Private _UpdateLogItemTimingRunDelayed As Boolean

    Private _EngineLoopTask As Task

    Private _IsChangingMode As Boolean
    ''' <summary>
    ''' Count of 1, so only one refresh of the active items from the database can hold it at a time.
    ''' </summary>
    Private ReadOnly IsUpdatingActiveItemsFromDbSemaphore As New SemaphoreSlim(1)

#End Region

    ''' <summary>
    ''' Runs the fully-cued check with force cue set to True.
    ''' </summary>
    Private _PreCueCommand As New DelegateCommand(Sub() RequestCheckEnoughMediaItemsFullyCued(True))

#Region "Control Item/Search chain"

    Private RefreshActiveItemsCts As System.Threading.CancellationTokenSource

#End Region


    Public Event GoPressedEvent As GoPressedEventEventHandler

#Region "Add / process items in the 'Mark Done' Queue"

    ''' <summary>
    ''' 1500 ms, so marked-done items gather for one and a half seconds before the timer fires.
    ''' </summary>
    Private Const MARK_DONE_TIMER_DELAY_MSEC As Double = 1500

    ''' <summary>
    ''' We can handle a few marked done items at a time, so that if no more are added, we get on and processs the ones that have
    ''' </summary>
    ''' <remarks></remarks>
    Private _MarkDoneTimer As Timers.Timer

#End Region

    Private _RecalculateTimingCommand As DelegateCommand
    Private _ToggleCurrentItemChainTypeCommand As DelegateCommand


#Region "Log Playback Transfered"

    Private _TransferStatus As TransferStatusEnum

#End Region

#Region "Music Log Playback Transfers"

    ''' <summary>
    ''' Smart transfers of playback out of this engine; the single WithEvents field is Friend so
    ''' other types in the assembly can reach it.
    ''' </summary>
    Private _ActiveQaeTransfersOut As ObservableCollection(Of SmartTransfer)
    Friend WithEvents _ActiveQaeTransferOut As SmartTransfer

#End Region


End Class
