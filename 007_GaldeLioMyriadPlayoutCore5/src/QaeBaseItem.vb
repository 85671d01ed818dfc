' Represents one playable entry in the engine's running order, built around a LogItem, and tracks
' its cue level, start state, play position and an optional secondary item that plays alongside or
' before it. The usual order is: construct it through GetNewQaeItem, raise it with Cue to
' FullyCued, start it with Play, feed it repeated position updates through SetPlayedPositions,
' then finish it with SetItemCompleted. Each position update works out the time left to the next
' item's start and the warning band. It then drives the secondary item, asks for the next item to
' be cued and pre-cued, fires any forced fade and requests the next start once the countdown
' reaches zero. All outward signalling goes through StateChangeEvent, and the owner answers by
' setting flags such as IsNextItemCued. In-progress flags stop these requests from re-entering
' while handlers run synchronously.
Option Explicit On
Option Strict On
Option Compare Binary

Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.DbCoreShared
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.Common5
Imports Prism.Commands
Imports System.ComponentModel
Imports System.Runtime.Serialization

''' <summary>
''' indirectly represents a set of media within the player that are able to be played. 
''' </summary>
<DataContract(Name:="qaeItem")>
Partial Public MustInherit Class QaeBaseItem
    Implements IMediaPlayerSection, INotifyPropertyChanged

    ''' <summary>
    ''' Function used by deserialiser to create a new, blank object
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Assigning LogItem below goes through its setter, which calls UpdateTimingOverrides and so
    ''' runs one position update with zero values before the real starting positions are set here.
    ''' </summary>
    Protected Sub New(qaeType As QaeItemTypeEnum, logItem As LogItem, qae As QnxtAudioEngine)
        Me.QaeType = qaeType
        _ParentQae = qae
        Me.LogItem = logItem
        ' An hour-start item begins with no length and no warning. Any other item starts with its
        ' full remaining length, so the countdown is ready before play.
        Select Case logItem.ItemType
            Case MyriadItemTypes.HourStartItem
                SetPlayedPositions(TimeSpan.Zero, TimeSpan.Zero, TimeSpan.Zero, MediaPlayerState.CurrentSectionEnum.WarningNotStarted, 0, -1)
            Case Else
                ' Remaining length is ActualLength less ExtroOffset and less the media start
                ' offset. For example, 210 s − 5 s − 2 s gives 203 s. The short SetPlayedPositions
                ' overload then adds the 5 s ExtroOffset back, giving 208 s to the next start.
                Dim remainOverall As TimeSpan = logItem.ActualLength - logItem.ExtroOffset
                If logItem.MediaItem IsNot Nothing Then
                    remainOverall -= logItem.MediaItem.MediaLength.Start
                End If
                SetPlayedPositions(TimeSpan.Zero, remainOverall)
        End Select
        ' Puts the force-fade fields at their "unused" values and recalculates timings.
        ClearForceFades()
        ' A negative offset means the secondary is never started from position updates, because
        ' SetPlayedPositions only plays it when SecondaryStartOffset is zero or more.
        SecondaryStartOffset = TimeSpan.FromSeconds(-1)
        ' The null-conditional chain produces Nothing if any link is missing, and VB treats
        ' Nothing as False here, so the else branch is used.
        If qae?.Log?.StationSettings?.Qae?.PreCueIsDelayed Then
            PreCueTime = qae.Log.StationSettings.Qae.PreCueDuration
        Else
            ' A very large threshold makes the "remaining ≤ PreCueTime" test in SetPlayedPositions
            ' pass at once. Cueing of the next item then depends only on the one-second and
            ' five-second timing tests.
            PreCueTime = TimeSpan.FromSeconds(9999999)
        End If
    End Sub

    ''' <summary>
    ''' Decides whether an existing item still matches a LogItem and its optional swept companion.
    ''' Reference, mapped item type and the presence and start offset of the secondary must all
    ''' agree. Any difference returns False.
    ''' </summary>
    Friend Overridable Function IsSameItem(item As LogItem, sweptItem As LogItem) As Boolean
        If LogItem Is Nothing Then
            Return False
        End If

        If Not item.Reference.Equals(_LogItem.Reference) Then
            Return False
        End If

        ' The type is re-derived from the incoming item, so a change in item type means this
        ' instance no longer matches even when the reference is the same.
        If GetQaeItemType(item) <> QaeType Then
            Return False
        End If

        ' Without a swept item, a match requires that this item also has no secondary.
        If sweptItem Is Nothing Then

            'LogItem does not, have a Swept LogItem
            If SecondaryQaeItem IsNot Nothing Then

                'LogItem does not have a session Swept LogItem, but this QaeBaseItem does!
                Return False
            End If

        Else

            'LogItem has a session Swept LogItem, but this QaeBaseItem does not!
            If SecondaryQaeItem Is Nothing Then
                ' A swept item on the log side needs a secondary on this side.
                Return False
            End If

            'Check whether both are text or both media!
            If Not SecondaryQaeItem.IsSameItem(sweptItem, Nothing) Then
                ' The secondary is compared with Nothing as its own swept item, so it matches only
                ' if it has no secondary of its own.
                Return False
            End If

            'Check that the start times are the same - logItem may not have a SweptOffset, SectionQaeItem may have one
            If SecondaryQaeItem.LogItem.StartOffset.HasValue Then
                ' Both sides must carry the same start offset. When this secondary has none, the
                ' swept item must have none either.
                If Not SecondaryQaeItem.LogItem.StartOffset.Value.Equals(sweptItem.StartOffset) Then
                    Return False
                End If
            Else

                'LogItem does not have a session Swept LogItem, but this QaeBaseItem does!
                If sweptItem.StartOffset.HasValue Then
                    Return False
                End If
            End If
        End If

        ' Every check has passed.
        Return True
    End Function

    ''' <summary>
    ''' Called when item is to be played after having already been added to the play list
    ''' </summary>
    Protected Friend Overridable Function UpdateItem(item As LogItem) As Boolean
        ' Returns False only for a null item; otherwise the item is always accepted.
        If item Is Nothing Then
            Return False
        End If

        'Careful as can get on again if UI "Update main items"
        LogItem = item

        ' Re-applies cue work at the level already reached, so the new LogItem's data is prepared
        ' without raising the level. This call goes straight to DoCueWork and skips Cue's guards.
        DoCueWork(CueLevel)

        ' Volume plans may depend on the replaced LogItem, so they are rebuilt after the re-cue.
        UpdateVolumeChanges()

        Return True

    End Function

    ''' <summary>
    ''' Returns 0 when no LogItem is attached.
    ''' </summary>
    Public ReadOnly Property MediaId As Integer
        Get
            If _LogItem IsNot Nothing Then
                Return _LogItem.MediaId
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Used as the item's label in the debug output throughout the class.
    ''' </summary>
    Public Overrides Function ToString() As String
        If _LogItem Is Nothing Then
            Return Me.GetType().Name & " - no LogItem!"
        Else
            Return Me.GetType().Name & " - " & _LogItem.ToString
        End If
    End Function

    ''' <summary>
    ''' Raised for every bound property. Setters raise it only when the value actually changes.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Callers pass the property name as a literal string, so a renamed property must also be
    ''' renamed here by hand.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' The only channel through which this item tells its owner, or a parent item when it is a
    ''' secondary, about cue, start, position and completion events.
    ''' </summary>
    Public Event StateChangeEvent(ByVal sender As QaeBaseItem, e As StateChangeEventArgs)

    ''' <summary>
    ''' Base event data. Its ChangeType tells handlers which kind of state change occurred.
    ''' </summary>
    Public Class StateChangeEventArgs
        Inherits System.EventArgs

        Public Sub New()
        End Sub

        Public Sub New(changeType As ChangeTypeEnum)
            Me.ChangeType = changeType
        End Sub

        ''' <summary>
        ''' Handlers switch on these values. A parent item reacts to StartNext, PreCueNext, CueNext,
        ''' PositionChanged, RequestToBePlayed and Completed from its secondary.
        ''' </summary>
        Public Enum ChangeTypeEnum
            StartNext
            PreCueNext
            CueNext
            PositionChanged
            SecondaryPositionChanged
            SecondaryCompleted
            SecondaryStarted
            RequestToBePlayed
            Completed
            StartedLevelChanged
            Paused
            Resumed
        End Enum

        ''' <summary>
        ''' Set by the constructor that takes a change type. It keeps its default when the
        ''' parameterless constructor is used.
        ''' </summary>
        Public Property ChangeType As ChangeTypeEnum

    End Class

    ''' <summary>
    ''' Sent when an item is has triggered a go within the item 
    ''' </summary>
    Public Class StateChangeGoEventArgs
        Inherits StateChangeEventArgs

        ''' <summary>
        ''' Carries the reason through to handlers, which cast to this type when ChangeType is
        ''' RequestToBePlayed.
        ''' </summary>
        Public Sub New(changeType As ChangeTypeEnum, reason As QnxtAudioEngine.QaeGoReasonEnum)
            MyBase.New(changeType)
            Me.Reason = reason
        End Sub

        ''' <summary>
        ''' the user actaion or reason for the QAE action 
        ''' </summary>
        Public Property Reason As QnxtAudioEngine.QaeGoReasonEnum
    End Class

    ''' <summary>
    ''' sent when thte state change has changed as a result of success or fail
    ''' </summary>
    Public Class StateChangeSuccessEventArgs
        Inherits StateChangeEventArgs

        ''' <summary>
        ''' Used for SecondaryCompleted, where False means the secondary could not be played.
        ''' </summary>
        Public Sub New(changeType As ChangeTypeEnum, success As Boolean)
            MyBase.New(changeType)
            Me.Success = success
        End Sub

        Public Property Success As Boolean

    End Class

    ''' <summary>
    ''' sent when the played position of an item has changed
    ''' </summary>
    Public Class StateChangePositionEventArgs
        Inherits StateChangeEventArgs

        ''' <summary>
        ''' A snapshot of the position values taken when the event was raised, so handlers need not
        ''' read the item's properties again.
        ''' </summary>
        Public Property PlayedTimeActual As TimeSpan
        Public Property RemainingTimeActual As TimeSpan
        Public Property ReminingTimeToNext As TimeSpan
        Public Property PercentPlayedActual As Double
        Public Property SectionPercentPlayed As Double
        Public Property CurrentSection As MediaPlayerState.CurrentSectionEnum
        Public Property WarningSeconds As Integer

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The percentPlayedActual argument is filled from OverallPercentPlayed by both callers in
        ''' this class.
        ''' </summary>
        Public Sub New(changeType As ChangeTypeEnum, playedTimeActual As TimeSpan, remainingTimeActual As TimeSpan, percentPlayedActual As Double, reminingTimeToNext As TimeSpan, newCurrentSection As MediaPlayerState.CurrentSectionEnum, newSectionPercentPlayed As Double, newWarningSeconds As Integer)
            MyBase.New(changeType)
            Me.PlayedTimeActual = playedTimeActual
            Me.RemainingTimeActual = remainingTimeActual
            Me.ReminingTimeToNext = reminingTimeToNext
            Me.CurrentSection = newCurrentSection
            Me.SectionPercentPlayed = newSectionPercentPlayed
            Me.PercentPlayedActual = percentPlayedActual
            Me.WarningSeconds = newWarningSeconds
        End Sub

    End Class

    ''' <summary>
    ''' The flag is cleared first because PreCueNextItemNeeded returns at once while
    ''' IsNextItemPreCued is True.
    ''' </summary>
    Public Sub RePreCueNextItem()
        Using DebugScope("('{0}')", Me.ToString)
            IsNextItemPreCued = False
            PreCueNextItemNeeded(CueNextItemNeededReasonEnum.ReCueNextItem)
        End Using
    End Sub

    ''' <summary>
    ''' gets or sets the next item is preloaded and already started 
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    Public Property IsNextItemPreCued As Boolean
        Get
            ' Becomes True when a handler acknowledges a PreCueNext event. A parent does this for
            ' its secondary.
            Return _IsNextItemPreCued
        End Get
        Set(ByVal value As Boolean)
            ' Notifies only on a real change, so repeated acknowledgements raise no extra events.
            If Not _IsNextItemPreCued.Equals(value) Then
                _IsNextItemPreCued = value
                NotifyPropertyChanged("IsNextItemPreCued")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Backing field for IsNextItemPreCued.
    ''' </summary>
    Private _IsNextItemPreCued As Boolean

    ''' <summary>
    ''' Clears the cued flag so the CueNext request below is not suppressed.
    ''' </summary>
    Public Sub ReCueNextItem()
        Using DebugScope("('{0}')", Me.ToString)
            IsNextItemCued = False
            CueNextItemNeeded(CueNextItemNeededReasonEnum.ReCueNextItem)
        End Using
    End Sub

    ''' <summary>
    ''' gets or sets the next item is known or loaded but not yet started 
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    Public Property IsNextItemCued As Boolean
        Get
            ' Becomes True when a handler acknowledges a CueNext event. SetPlayedPositions keeps
            ' requesting a cue until it does.
            Return _IsNextItemCued
        End Get
        Set(ByVal value As Boolean)
            If Not _IsNextItemCued.Equals(value) Then
                _IsNextItemCued = value
                NotifyPropertyChanged("IsNextItemCued")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Backing field for IsNextItemCued.
    ''' </summary>
    Private _IsNextItemCued As Boolean

    ''' <summary>
    ''' Re-entrancy guard that stops a PreCueNext handler calling back in from raising a second
    ''' event.
    ''' </summary>
    Private _PreCueNextInProgress As Boolean = False

    ''' <summary>
    ''' Raises PreCueNext at most once at a time, and not at all during shutdown or once the next
    ''' item is pre-cued. Handlers run synchronously inside the event.
    ''' </summary>
    Protected Sub PreCueNextItemNeeded(reason As CueNextItemNeededReasonEnum)
        If _RemovalInProgress OrElse IsNextItemPreCued Then
            Return
        End If
        ' A nested call made from inside a handler arrives here and is dropped.
        If _PreCueNextInProgress Then
            DebugWrite("QaeBaseItem.PreCueNextItemNeeded({0}) call skipped as CueNext already in progress", reason.ToString)
            Return
        End If
        _PreCueNextInProgress = True
        Using DebugScope()
            DebugWrite("reason: {0} ('{1}')", reason.ToString, ToString)
            DebugWrite("Raising StateChangeEvent(CueNext)")
            ' CurrentItemMayBeShort is True only when the request came from
            ' ImmediateCueOnItemPlay.
            RaiseEvent StateChangeEvent(Me, New StateChangeEventArgs(StateChangeEventArgs.ChangeTypeEnum.PreCueNext) With {.CurrentItemMayBeShort = (reason = CueNextItemNeededReasonEnum.ImmediateCueOnItemPlay)})
        End Using
        ' Cleared after the handlers return, so later position updates can request again if no
        ' handler set IsNextItemPreCued.
        _PreCueNextInProgress = False
    End Sub

    ''' <summary>
    ''' Re-entrancy guard for CueNextItemNeeded. It works the same way as the pre-cue guard.
    ''' </summary>
    Private _CueNextInProgress As Boolean = False
    ''' <summary>
    ''' Raises CueNext unless the item is shutting down, the next item is already cued, or a request
    ''' is already running.
    ''' </summary>
    Protected Sub CueNextItemNeeded(reason As CueNextItemNeededReasonEnum)
        If _RemovalInProgress OrElse IsNextItemCued Then
            Return
        End If
        If _CueNextInProgress Then
            DebugWrite("QaeBaseItem.CueNextItemNeeded({0}) call skipped as CueNext already in progress", reason.ToString)
            Return
        End If
        _CueNextInProgress = True
        Using DebugScope()
            DebugWrite("reason: {0} ('{1}')", reason.ToString, ToString)
            DebugWrite("Raising StateChangeEvent(CueNext)")
            ' Same short-item flag rule as the pre-cue request.
            RaiseEvent StateChangeEvent(Me, New StateChangeEventArgs(StateChangeEventArgs.ChangeTypeEnum.CueNext) With {.CurrentItemMayBeShort = (reason = CueNextItemNeededReasonEnum.ImmediateCueOnItemPlay)})
        End Using
        _CueNextInProgress = False
    End Sub

    ''' <summary>
    ''' has the next item started playing (leaving this item) 
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    Public Property IsNextItemStarted As Boolean
        Get
            ' Becomes True when a handler acknowledges StartNext. It stops the zero-countdown
            ' trigger in SetPlayedPositions and the start request in SetItemCompleted.
            Return _IsNextItemStarted
        End Get

        Set(ByVal Value As Boolean)
            ' Notifies only on an actual change.
            If Not _IsNextItemStarted.Equals(Value) Then
                _IsNextItemStarted = Value
                NotifyPropertyChanged("IsNextItemStarted")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Backing field for IsNextItemStarted.
    ''' </summary>
    Private _IsNextItemStarted As Boolean

    ''' <summary>
    ''' Asks the owner to start the next item, first making sure a cue request was made. It is
    ''' guarded against shutdown, repeats and re-entry.
    ''' </summary>
    Protected Sub StartNextItemNeeded(reason As StartNextItemNeededReasonEnum)
        If _RemovalInProgress OrElse _IsNextItemStarted Then
            Return
        End If
        If _StartNextItemInProgress Then
            DebugWrite("QaeBaseItem.StartNextItemNeeded({0}) call skipped as StartNextItem already in progress", reason.ToString)
            Return
        End If
        _StartNextItemInProgress = True
        Using DebugScope()
            DebugWrite("reason: {0}, ('{1}')", reason.ToString, ToString)
            ' The next item must be cued before it can be started, so a missing cue is requested
            ' within the same call.
            If Not IsNextItemCued Then
                CueNextItemNeeded(CueNextItemNeededReasonEnum.DuringStartNextItem)
            End If
            ' Records how much of this item had played at the moment the next item was asked to
            ' start.
            FinalPlayedLength = PlayedTime
            RaiseEvent StateChangeEvent(Me, New StateChangeEventArgs(StateChangeEventArgs.ChangeTypeEnum.StartNext))
        End Using
        _StartNextItemInProgress = False
    End Sub

    ''' <summary>
    ''' informs that the item has completed
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    Public Property IsCompleted As Boolean
        Get
            ' True once SetItemCompleted has run.
            Return _IsCompleted
        End Get
        Set
            ' Notifies only on a real change.
            If Not _IsCompleted.Equals(Value) Then
                _IsCompleted = Value
                NotifyPropertyChanged("IsCompleted")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Re-entrancy guard for StartNextItemNeeded. SetPlayedPositions also checks it before
    ''' triggering a start.
    ''' </summary>
    Private _StartNextItemInProgress As Boolean = False
    ''' <summary>
    ''' Backing field for IsCompleted. SetItemCompleted also uses it to ignore repeat calls.
    ''' </summary>
    Private _IsCompleted As Boolean = False

    ''' <summary>
    ''' Async Sub, so the caller does not wait. SetItemCompleted then runs on a thread-pool thread,
    ''' and its events are raised there.
    ''' </summary>
    Protected Async Sub SetItemCompletedDelay()
        'sleep added to get UI to show state as playing for a little longer
        Await System.Threading.Tasks.Task.Run(Async Function()
                                                  Await System.Threading.Tasks.Task.Delay(10)
                                                  DebugWrite("Triggering ItemCompleted (post delay) '{0}'", Me.ToString)
                                                  SetItemCompleted()
                                                  Return True
                                              End Function)
    End Sub

    ''' <summary>
    ''' Completes the item once only. Later calls return at once because _IsCompleted is already
    ''' set.
    ''' </summary>
    Public Sub SetItemCompleted()
        If _IsCompleted Then
            Return
        End If
        Using DebugScope()
            DebugWrite("('{0}')", Me.ToString)
            ' Makes sure the next item was requested before Completed is raised, so the owner sees
            ' StartNext first.
            If Not _IsNextItemStarted Then
                StartNextItemNeeded(StartNextItemNeededReasonEnum.ItemHasCompleted)
            End If
            ' Set before the Completed event, so handlers already read IsCompleted as True.
            ' IsPausable is notified as well because it depends on completion.
            _IsCompleted = True
            NotifyPropertyChanged("IsCompleted")
            NotifyPropertyChanged("IsPausable")
            DebugWrite("Raising StateChangeEvent(Completed)")
            RaiseEvent StateChangeEvent(Me, New StateChangeEventArgs(StateChangeEventArgs.ChangeTypeEnum.Completed))
            ' Subclass clean-up runs last, after all handlers have seen Completed.
            DoCompletedWork()
        End Using
    End Sub

    ''' <summary>
    ''' Bound to the UI. Executing it raises RequestToBePlayed with the DashboardPlay reason.
    ''' </summary>
    Private ReadOnly _RequestToPlayCommand As New DelegateCommand(AddressOf RequestToPlayByUser)
    Public ReadOnly Property RequestToPlayCommand As DelegateCommand
        Get
            Return _RequestToPlayCommand
        End Get
    End Property
    ''' <summary>
    ''' Target of RequestToPlayCommand.
    ''' </summary>
    Private Sub RequestToPlayByUser()
        TriggerRequestToBePlayedAsync(QnxtAudioEngine.QaeGoReasonEnum.DashboardPlay)
    End Sub

    ''' <summary>
    ''' Raises the event on a thread-pool thread so the calling command or handler returns
    ''' immediately. It always raises a StateChangeGoEventArgs, which the secondary handler relies
    ''' on when it casts.
    ''' </summary>
    Protected Async Sub TriggerRequestToBePlayedAsync(reason As QnxtAudioEngine.QaeGoReasonEnum)
        Await System.Threading.Tasks.Task.Run(Sub()
                                                  DebugWrite("Raising StateChangeEvent(RequestToBePlayed)")
                                                  RaiseEvent StateChangeEvent(Me, New StateChangeGoEventArgs(StateChangeEventArgs.ChangeTypeEnum.RequestToBePlayed, reason))
                                              End Sub)
    End Sub

    ''' <summary>
    ''' WithEvents ties _LogItem_PropertyChanged to whichever LogItem is currently assigned.
    ''' Replacing the field moves the subscription.
    ''' </summary>
    Protected WithEvents _LogItem As LogItem

    ''' <summary>
    ''' Setting a different item notifies and recalculates timing overrides. Setting an equal item
    ''' does nothing.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    Public Property LogItem As LogItem
        Get
            Return _LogItem
        End Get
        Friend Set(value As LogItem)
            ' When no item is held, the value is always taken, even if it is Nothing.
            ' UpdateTimingOverrides then does nothing.
            If _LogItem Is Nothing OrElse Not _LogItem.Equals(value) Then
                _LogItem = value
                NotifyPropertyChanged("LogItem")
                UpdateTimingOverrides()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only ActualLength changes are passed on to subclasses. Other property changes on the LogItem
    ''' are ignored here.
    ''' </summary>
    Private Sub _LogItem_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _LogItem.PropertyChanged
        If e.PropertyName.Equals("ActualLength") Then
            DoProcessActualLengthChanged()
        End If
    End Sub

    ''' <summary>
    ''' Allow the instance to process a change in ActualLength
    ''' </summary>
    Protected Overridable Sub DoProcessActualLengthChanged()
    End Sub

    ''' <summary>
    ''' Gets the type of item this is 
    ''' </summary>
    <DataMember(Name:="qaeType", EmitDefaultValue:=False)>
    Public Property QaeType As QaeItemTypeEnum
        Get
            ' Set once by the constructor from the factory's requested type, and compared in
            ' IsSameItem.
            Return _QaeType
        End Get

        Set(ByVal Value As QaeItemTypeEnum)

            ' Notifies only on a real change.
            If Not _QaeType.Equals(Value) Then
                _QaeType = Value
                NotifyPropertyChanged("QaeType")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Backing field for QaeType.
    ''' </summary>
    Private _QaeType As QaeItemTypeEnum

    ''' <summary>
    ''' WithEvents connects the secondary's StateChangeEvent to the handler below. Replacing or
    ''' clearing the field moves or drops that link.
    ''' </summary>
    Private WithEvents _SecondaryQaeItem As QaeBaseItem

    ''' <summary>
    ''' Gets or sets a secondary QAE item that is played
    ''' at the same time as this item
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    Public Property SecondaryQaeItem As QaeBaseItem
        Get
            Return _SecondaryQaeItem
        End Get

        Set(ByVal Value As QaeBaseItem)
            ' A missing current value always takes the assignment. Both the item and the
            ' HasSecondaryItem flag are then notified.
            If _SecondaryQaeItem Is Nothing OrElse Not _SecondaryQaeItem.Equals(Value) Then
                _SecondaryQaeItem = Value
                NotifyPropertyChanged("SecondaryQaeItem")
                NotifyPropertyChanged("HasSecondaryItem")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Bound flag derived from the field, notified by the SecondaryQaeItem setter.
    ''' </summary>
    Public ReadOnly Property HasSecondaryItem As Boolean
        Get
            Return _SecondaryQaeItem IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Acts as the owner of the secondary: it acknowledges the secondary's cue requests and turns
    ''' its events into this item's own events or state.
    ''' </summary>
    Private Sub _SecondaryQaeItem_StateChangeEvent(sender As QaeBaseItem, e As StateChangeEventArgs) Handles _SecondaryQaeItem.StateChangeEvent
        Select Case e.ChangeType

            Case StateChangeEventArgs.ChangeTypeEnum.StartNext
                DebugWrite("SecondaryQaeItem.StartNext Event Received")
                ' Only for a secondary that plays first: its StartNext means the primary now
                ' begins. The primary is marked fully started when the engine mode is known and
                ' HandleSecondaryDone agrees.
                If _ParentQae IsNot Nothing AndAlso _ParentQae.QaeState IsNot Nothing AndAlso _ParentQae.QaeState.Mode <> QaeModeEnum.Unknown AndAlso SecondaryPlayFirst AndAlso HandleSecondaryDone() Then
                    StartDateTimeUtc = Date.UtcNow
                    HasStarted = QaeItemHasStartedEnum.FullyStarted
                    ' Acknowledges the secondary's request, so the secondary's own guards stop it
                    ' from asking again.
                    SecondaryQaeItem.IsNextItemStarted = True
                End If

            Case StateChangeEventArgs.ChangeTypeEnum.PreCueNext
                ' This item answers for its secondary, so the secondary stops raising PreCueNext.
                sender.IsNextItemPreCued = True

            Case StateChangeEventArgs.ChangeTypeEnum.CueNext
                ' Same acknowledgement for CueNext.
                sender.IsNextItemCued = True

            Case StateChangeEventArgs.ChangeTypeEnum.PositionChanged
                ' Recomputes the secondary's percentages and raises SecondaryPositionChanged.
                UpdateSecondaryPosition()

            Case StateChangeEventArgs.ChangeTypeEnum.RequestToBePlayed
                DebugWrite("SecondaryQaeItem.RequestToBePlayed Event Received")
                ' The cast holds because TriggerRequestToBePlayedAsync always raises this type.
                Dim goArgs As StateChangeGoEventArgs = CType(e, StateChangeGoEventArgs)
                DebugWrite("_SecondaryQaeItem_StateChangeEvent.RequestToBePlayed, reason:{0}", goArgs.Reason, DebugMode.Maximum)
                ' Passed on as this item's own request, so the owner plays the primary with the
                ' secondary's reason.
                TriggerRequestToBePlayedAsync(goArgs.Reason)

            Case StateChangeEventArgs.ChangeTypeEnum.Completed
                DebugWrite("SecondaryQaeItem.Completed Event Received")
                ' A secondary that finished normally is reported as a successful
                ' SecondaryCompleted.
                SecondaryItemCompleted(True)

        End Select
    End Sub

    ''' <summary>
    ''' Raises SecondaryCompleted. Play passes False when the secondary could not be started.
    ''' </summary>
    Protected Sub SecondaryItemCompleted(successfully As Boolean)
        DebugWrite("Raising StateChangeEvent(SecondaryItemCompleted)")
        RaiseEvent StateChangeEvent(Me, New StateChangeSuccessEventArgs(StateChangeEventArgs.ChangeTypeEnum.SecondaryCompleted, successfully))
    End Sub

    ''' <summary>
    ''' Hook that decides whether a play-first secondary's StartNext should mark the primary as
    ''' started. The base accepts every time.
    ''' </summary>
    Protected Overridable Function HandleSecondaryDone() As Boolean
        'Stub
        Return True
    End Function

    ''' <summary>
    ''' Gets or sets time to start of secondary item (in primary item) 
    ''' </summary>
    <DataMember(Name:="secondaryStartOffset", EmitDefaultValue:=False)>
    Public Property SecondaryStartOffset As TimeSpan

    ''' <summary>
    ''' Gets or sets whether to play the secondary items BEFORE
    ''' the primary items
    ''' </summary>
    <DataMember(Name:="secondaryPlayFirst", EmitDefaultValue:=False)>
    Public Property SecondaryPlayFirst As Boolean

    ''' <summary>
    ''' Stops SetPlayedPositions from starting the secondary more than once. It is reset when Play
    ''' fails, so the next position update retries.
    ''' </summary>
    Private _SecondaryBeenPlayed As Boolean = False

    ''' <summary>
    ''' Marks the secondary as played, so the offset trigger in SetPlayedPositions will not start it
    ''' again, then notifies the owner.
    ''' </summary>
    Protected Sub SecondaryItemStarted()
        _SecondaryBeenPlayed = True
        DebugWrite("Raising StateChangeEvent(SecondaryItemStarted)")
        RaiseEvent StateChangeEvent(Me, New StateChangeEventArgs(StateChangeEventArgs.ChangeTypeEnum.SecondaryStarted))
    End Sub

    ' Cache for overall played position length played as a percentage (as part of a composite)
    ' as known by the secondary item
    <DataMember(Name:="secondaryOverallPercentPlayed", EmitDefaultValue:=False)>
    Public Property SecondaryOverallPercentPlayed As Double
        Get
            ' Written only by UpdateSecondaryPosition.
            Return _SecondaryOverallPercentPlayed
        End Get
        Private Set
            ' Notifies only on a real change.
            If Not _SecondaryOverallPercentPlayed.Equals(Value) Then
                _SecondaryOverallPercentPlayed = Value
                NotifyPropertyChanged("SecondaryOverallPercentPlayed")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Backing field for SecondaryOverallPercentPlayed.
    ''' </summary>
    Private _SecondaryOverallPercentPlayed As Double

    ' Cache for information length played as a percentage (as part of a composite)
    ' as known by the secondary item
    <DataMember(Name:="secondaryInformationPercentPlayed", EmitDefaultValue:=False)>
    Public Property SecondaryInformationPercentPlayed As Double
        Get
            ' Also written by UpdateSecondaryPosition. Its setter is public.
            Return _SecondaryInformationPercentPlayed
        End Get

        Set(ByVal Value As Double)
            ' Notifies only on a real change.
            If Not _SecondaryInformationPercentPlayed.Equals(Value) Then
                _SecondaryInformationPercentPlayed = Value
                NotifyPropertyChanged("SecondaryInformationPercentPlayed")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Backing field for SecondaryInformationPercentPlayed.
    ''' </summary>
    Private _SecondaryInformationPercentPlayed As Double

    ''' <summary>
    ''' Works out two progress figures for the secondary. Play-first secondaries use their own
    ''' percentages. Overlay secondaries measure against the span from the primary's start to the
    ''' end of the secondary.
    ''' </summary>
    Private Sub UpdateSecondaryPosition()
        If _SecondaryQaeItem Is Nothing Then
            Exit Sub
        End If

        ' Keeps a local reference for the rest of the calculation.
        Dim secondaryItem As QaeBaseItem = _SecondaryQaeItem

        If SecondaryPlayFirst Then

            ' A play-first secondary's own progress is the overall figure.
            SecondaryOverallPercentPlayed = secondaryItem.PercentPlayed

            If secondaryItem.IsNextItemStarted Then

                ' Once the primary has been started, the secondary's section percentage is used.
                SecondaryInformationPercentPlayed = secondaryItem.SectionPercentPlayed

            Else

                ' Before that, progress runs against the secondary's EffectiveExtro, passed
                ' through ToRange with bounds 0 and 100. For example, 3 s played of a 4 s extro
                ' gives 75.
                SecondaryInformationPercentPlayed =
                    ToRange(100 * (secondaryItem.PlayedTime.Ticks / secondaryItem.LogItem.EffectiveExtro.Ticks), 0, 100)

            End If

        Else

            'Not SecondaryPlayFirst, so ignore PlayedTime

            'The offset to the start of the intro of the secondary item
            Dim totalSecondaryLength As TimeSpan = SecondaryStartOffset + secondaryItem.LogItem.ActualLength

            ' Set by one of the two branches below.
            Dim totalPlayed As TimeSpan

            ' For example, with a 20 s offset and a 10 s secondary the total is 30 s. Once the
            ' secondary has played 4 s, totalPlayed is 24 s and the overall figure is 80.
            If secondaryItem.HasStarted <> QaeItemHasStartedEnum.NotStarted Then

                'Entire secondary played time
                totalPlayed = SecondaryStartOffset + secondaryItem.PlayedTime
                SecondaryInformationPercentPlayed = secondaryItem.PercentPlayed

            Else

                'Played time of the main item only
                totalPlayed = Me.PlayedTime
                ' Before the secondary starts, the information figure counts toward its offset.
                ' For example, 15 s into a 20 s offset gives 75, and the overall figure is 15/30,
                ' which is 50.
                SecondaryInformationPercentPlayed = ToRange(100 * (Me.PlayedTime.Ticks / SecondaryStartOffset.Ticks), 0, 100)

            End If

            ' Passed through ToRange with bounds 0 and 100.
            SecondaryOverallPercentPlayed = ToRange(100 * (totalPlayed.Ticks / totalSecondaryLength.Ticks), 0, 100)

        End If

        ' Sends the secondary's own position snapshot under this item's event, so listeners see
        ' the secondary's countdown through the primary.
        RaiseEvent StateChangeEvent(Me, New StateChangePositionEventArgs(StateChangeEventArgs.ChangeTypeEnum.SecondaryPositionChanged, secondaryItem.PlayedTime, secondaryItem.RemainingTimeOverall, secondaryItem.OverallPercentPlayed, secondaryItem.EffectiveRemainingTime, secondaryItem.CurrentSection, secondaryItem.SectionPercentPlayed, secondaryItem.WarningSeconds))

    End Sub

    ''' <summary>
    ''' Start position passed to FadeOut when the forced fade fires.
    ''' </summary>
    Protected Property ForceFadeCalculatedStart As TimeSpan
    ''' <summary>
    ''' Played position at which SetPlayedPositions fires the forced fade. Values of zero or below
    ''' disable it.
    ''' </summary>
    Public Property ForceFadeTriggerTime As TimeSpan
        Get
            Return _ForceFadeTriggerTime
        End Get

        Set(ByVal Value As TimeSpan)
            ' Notifies only on a real change.
            If Not _ForceFadeTriggerTime.Equals(Value) Then
                _ForceFadeTriggerTime = Value
                NotifyPropertyChanged("ForceFadeTriggerTime")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Starts at the negative sentinel, so no forced fade is armed.
    ''' </summary>
    Private _ForceFadeTriggerTime As TimeSpan = TimeSpan.FromSeconds(-1) ' -1 to indicate that it's not used

    ''' <summary>
    ''' Length passed to FadeOut for the forced fade.
    ''' </summary>
    Protected Property ForceFadeLength As TimeSpan

    ''' <summary>
    ''' Set once the forced fade has fired, so it cannot fire twice. ClearForceFades does not reset
    ''' it.
    ''' </summary>
    Protected Property _BeenForceFaded As Boolean

    ''' <summary>
    ''' Read-only public view of _BeenForceFaded.
    ''' </summary>
    Public ReadOnly Property BeenForceFaded As Boolean
        Get
            Return _BeenForceFaded
        End Get
    End Property

    ''' <summary>
    ''' Disarms the forced fade and re-runs the timing overrides, so positions and events are
    ''' refreshed straight away.
    ''' </summary>
    Public Sub ClearForceFades()
        ForceFadeCalculatedStart = TimeSpan.FromSeconds(-1)
        ForceFadeTriggerTime = TimeSpan.FromSeconds(-1)
        ForceFadeLength = TimeSpan.Zero
        UpdateTimingOverrides()
    End Sub

    ''' <summary>
    ''' Hook called after UpdateItem re-cues. The base does nothing.
    ''' </summary>
    Public Overridable Sub UpdateVolumeChanges()
        'Default empty
    End Sub

    ''' <summary>
    ''' Backing field for PlayAtSweeperVolume.
    ''' </summary>
    Private _PlayAtSweeperVolume As Boolean

    ''' <summary>
    ''' Sets the item to play at the "DuckUnderSweepers" level
    ''' by default. Requires that the settings are handled elsewhere
    ''' </summary>
    <DataMember(Name:="playAtSweeperVolume", EmitDefaultValue:=False)>
    Public Property PlayAtSweeperVolume As Boolean
        Get
            ' Read by whatever applies the player volumes.
            Return _PlayAtSweeperVolume
        End Get

        Set(ByVal Value As Boolean)
            ' Notifies only on a real change.
            If Not _PlayAtSweeperVolume.Equals(Value) Then
                _PlayAtSweeperVolume = Value
                NotifyPropertyChanged("PlayAtSweeperVolume")
            End If
        End Set
    End Property

    ' Count-down till start where IsNextItemNeeded is triggered (due to preparing to play an item)
    Private _PreCueTime As TimeSpan = TimeSpan.Zero
    ''' <summary>
    ''' The constructor replaces the zero default with either the station's delayed pre-cue duration
    ''' or a value so large that the threshold never holds back a cue request.
    ''' </summary>
    <DataMember(Name:="preCueTime", EmitDefaultValue:=False)> _
    Public Property PreCueTime As TimeSpan
        Get
            Return _PreCueTime
        End Get

        Set(ByVal Value As TimeSpan)
            ' Notifies only on a real change.
            If Not _PreCueTime.Equals(Value) Then
                _PreCueTime = Value
                NotifyPropertyChanged("PreCueTime")
            End If
        End Set
    End Property

    'gets the expected type for this item - debug purposes only
    Public Shared Function GetQaeItemType(item As LogItem) As QaeItemTypeEnum
        ' Maps a LogItem's type to the QAE item type. IsSameItem also uses it to detect a type
        ' change. A null item or any unlisted type maps to Empty. WaitingForGoItem is never
        ' returned.
        If item Is Nothing Then
            Return QaeItemTypeEnum.Empty
        End If

        Select Case item.ItemType

            Case MyriadItemTypes.Timeitem
                Return QaeItemTypeEnum.TimeItem

            Case MyriadItemTypes.phoneitem, MyriadItemTypes.smsitem, MyriadItemTypes.Triggeritem, MyriadItemTypes.StatusItem
                Return QaeItemTypeEnum.CommandItem

            Case MyriadItemTypes.HTTPItem
                Return QaeItemTypeEnum.CommandItem

            Case MyriadItemTypes.CartItem
                ' check for handling of legacy HTTP item.
                If item.MediaId = 0 And item.ItemReference > "" Then
                    Return QaeItemTypeEnum.CommandItem
                Else
                    Return QaeItemTypeEnum.MediaItem
                End If

            Case MyriadItemTypes.CartControlItem, MyriadItemTypes.VTItem, MyriadItemTypes.WeatherItem, MyriadItemTypes.EventItem, MyriadItemTypes.CustomItem, MyriadItemTypes.GroupItem
                Return QaeItemTypeEnum.MediaItem

            Case MyriadItemTypes.LibraryItem
                Return QaeItemTypeEnum.MediaItem

            Case MyriadItemTypes.TelephoneControlItem, MyriadItemTypes.VoicetrackItem
                Return QaeItemTypeEnum.MediaItem

            Case MyriadItemTypes.NetsyncItem
                Return QaeItemTypeEnum.SplitItem

            Case MyriadItemTypes.RefreshItem
                Return QaeItemTypeEnum.SplitItem

            ' These types have nothing to play and map to Empty.
            Case MyriadItemTypes.ColourItem, MyriadItemTypes.IndexThreadSeparatorItem
                Return QaeItemTypeEnum.Empty

            Case MyriadItemTypes.HourStartItem
                Return QaeItemTypeEnum.HourStartItem

            Case Else
                Return QaeItemTypeEnum.Empty

        End Select
    End Function

    ''' <summary>
    ''' gets a new QAE item based on the QaeType
    ''' </summary>
    Public Shared Function GetNewQaeItem(item As LogItem, qaeType As QaeItemTypeEnum, qae As QnxtAudioEngine) As QaeBaseItem
        ' Factory for the concrete subclasses. It returns Nothing for a null item and for Empty or
        ' any type without a case, so callers must check the result.
        If item Is Nothing Then
            Return Nothing
        End If

        Select Case qaeType
            Case QaeItemTypeEnum.HourStartItem
                Return New QaeHourStartItem(item, qae)
            Case QaeItemTypeEnum.MediaItem
                Return New QaeMediaItem(item, qae)
            Case QaeItemTypeEnum.SplitItem
                Return New QaeSplitItem(item, qae)
            Case QaeItemTypeEnum.TimeItem
                Return New QaeAbtimeItem(item, qae)
            Case QaeItemTypeEnum.CommandItem
                Return New QaeCommandItem(item, qae)
            ' This type is only built when asked for directly, because GetQaeItemType never
            ' produces it.
            Case QaeItemTypeEnum.WaitingForGoItem
                Return New QaeWaitingForGoItem(item, qae)
            Case Else
                Return Nothing
        End Select

    End Function

    ''' <summary>
    ''' indicates whether the QAE item defines the player name 
    ''' </summary>
    Public Overridable ReadOnly Property HasPlayerCaption As Boolean
        Get
            ' False unless a subclass sets the protected field or overrides the property.
            Return _HasPlayerCaption
        End Get
    End Property
    ''' <summary>
    ''' Backing field for HasPlayerCaption.
    ''' </summary>
    Protected _HasPlayerCaption As Boolean = False

    ''' <summary>
    ''' returns the player caption if defined 
    ''' </summary>
    Public Overridable ReadOnly Property PlayerCaption As String = ""

    ''' <summary>
    ''' gets the player coloring based on player type
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    Public Overridable Property HasChainType As Boolean
        Get
            ' Defaults to True through the backing field, and can be overridden or set.
            Return _HasChainType
        End Get
        Set(value As Boolean)
            _HasChainType = value
        End Set
    End Property
    ''' <summary>
    ''' Backing field for HasChainType.
    ''' </summary>
    Protected _HasChainType As Boolean = True

    ''' <summary>
    ''' gets the player coloring based on player type
    ''' <para>this is whether the item is timed or uses the timer information from the media player</para>
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    Public Overridable Property HasDuration As Boolean = True

    ''' <summary>
    ''' Warning band relative to the next item's start, set by SetPlayedPositions.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    Public Property CurrentSection() As MediaPlayerState.CurrentSectionEnum Implements IMediaPlayerSection.CurrentSection
        Get
            ' Starts at WarningNotStarted through the field initialiser.
            Return _CurrentSection
        End Get
        Set(ByVal Value As MediaPlayerState.CurrentSectionEnum)

            ' Notifies only on a real change.
            If Not _CurrentSection.Equals(Value) Then
                _CurrentSection = Value
                NotifyPropertyChanged("CurrentSection")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Backing field for CurrentSection.
    ''' </summary>
    Private _CurrentSection As MediaPlayerState.CurrentSectionEnum = MediaPlayerState.CurrentSectionEnum.WarningNotStarted

    ''' <summary>
    ''' Whole seconds left inside a warning band, rounded up. It is 0 outside the bands.
    ''' </summary>
    Public Property WarningSeconds As Integer Implements IMediaPlayerSection.WarningSeconds
        Get
            Return _WarningSeconds
        End Get
        Private Set(value As Integer)
            ' Notifies only on a real change.
            If Not _WarningSeconds.Equals(value) Then
                _WarningSeconds = value
                NotifyPropertyChanged("WarningSeconds")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Backing field for WarningSeconds.
    ''' </summary>
    Private _WarningSeconds As Integer

    ''' <summary>
    ''' gets the percentage complete in the current section 
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    Public Property SectionPercentPlayed As Double Implements IMediaPlayerSection.SectionPercentPlayed
        Get
            ' Percent through the current section, set by SetPlayedPositions.
            Return _SectionPercentPlayed
        End Get
        Private Set(value As Double)
            ' Notifies only on a real change.
            If Not _SectionPercentPlayed.Equals(value) Then
                _SectionPercentPlayed = value
                NotifyPropertyChanged("SectionPercentPlayed")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Backing field for SectionPercentPlayed.
    ''' </summary>
    Private _SectionPercentPlayed As Double

    ''' <summary>
    ''' Gets the start date and time for the item - i.e. when play button pressed
    ''' </summary>
    <DataMember(Name:="startDateTime", EmitDefaultValue:=False)>
    Public Property StartDateTimeUtc As Date
        Get
            ' The one-second start test in SetPlayedPositions compares against this. A play-first
            ' start moves it back by SecondaryStartOffset.
            Return _StartDateTimeUtc
        End Get
        Protected Set(value As Date)
            ' Notifies only on a real change.
            If Not _StartDateTimeUtc.Equals(value) Then
                _StartDateTimeUtc = value
                NotifyPropertyChanged("StartDateTimeUtc")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Backing field for StartDateTimeUtc.
    ''' </summary>
    Private _StartDateTimeUtc As Date

    ''' <summary>
    ''' gets or sets the played time of the item 
    ''' </summary>
    <DataMember(Name:="playedTime", EmitDefaultValue:=False)>
    Public Property PlayedTime As TimeSpan
        Get
            ' The played position from the last update. UpdateTimingOverrides feeds it back in.
            Return _PlayedTime
        End Get
        Set(value As TimeSpan)
            ' Notifies only on a real change.
            If Not _PlayedTime.Equals(value) Then
                _PlayedTime = value
                NotifyPropertyChanged("PlayedTime")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Backing field for PlayedTime.
    ''' </summary>
    Private _PlayedTime As TimeSpan = TimeSpan.Zero

    ''' count down to being the next item is started
    <DataMember(Name:="remainingTimeBase", EmitDefaultValue:=False)>
    Public Property RemainingTimeBase As TimeSpan
        Get
            ' Stores the remain-to-next value exactly as it was passed to the full
            ' SetPlayedPositions, so UpdateTimingOverrides can replay it.
            Return _RemainingTimeBase
        End Get
        Set(value As TimeSpan)
            ' Notifies only on a real change.
            If Not _RemainingTimeBase.Equals(value) Then
                _RemainingTimeBase = value
                NotifyPropertyChanged("RemainingTimeBase")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Backing field for RemainingTimeBase.
    ''' </summary>
    Private _RemainingTimeBase As TimeSpan = TimeSpan.Zero

    ''' <summary>
    ''' count down based on remaining time till start of the next item
    ''' </summary>
    <DataMember(Name:="effectiveRemainingTime", EmitDefaultValue:=False)>
    Public Property EffectiveRemainingTime As TimeSpan
        Get
            ' Mirrors the remain-to-next figure. SetPlayedPositions compares against it for cueing
            ' and starting the next item.
            Return _EffectiveRemainingTime
        End Get
        Set(ByVal Value As TimeSpan)
            ' The display text is notified too, because it is built from this value.
            If Not _EffectiveRemainingTime.Equals(Value) Then
                _EffectiveRemainingTime = Value
                NotifyPropertyChanged("EffectiveRemainingTime")
                NotifyPropertyChanged("EffectiveRemainingTimeText")
            End If
        End Set
    End Property

    ''' <summary>
    ''' count down based on remaining time till start of the next item for user display
    ''' </summary>
    Public ReadOnly Property EffectiveRemainingTimeText As String
        Get
            ' Empty when no LogItem is attached, even if a remaining time is stored.
            If _LogItem Is Nothing Then
                Return ""
            End If
            With _LogItem
                Dim rtnTxt As String
                ' Under one second the value shows one decimal place. For example, 0.46 s rounds
                ' to 0.5 and shows "0.5 sec". Longer times go through RoundUpToSecond and are
                ' trimmed to minutes and seconds.
                If _EffectiveRemainingTime < TimeSpan.FromSeconds(1) Then
                    rtnTxt = $"{ToInvariantString(Math.Round(_EffectiveRemainingTime.TotalSeconds, 1))} sec"
                Else
                    rtnTxt = TrimmedTime(RoundUpToSecond(_EffectiveRemainingTime), TrimTimeParts.MinsSecs)
                End If
                ' The media item's ending description is appended when one is attached.
                If .MediaItem IsNot Nothing Then
                    rtnTxt &= .MediaItem.EndingDescription
                End If
                Return rtnTxt
            End With
        End Get
    End Property
    ''' <summary>
    ''' Backing field for EffectiveRemainingTime and EffectiveRemainingTimeText.
    ''' </summary>
    Private _EffectiveRemainingTime As TimeSpan = TimeSpan.Zero

    ''' <summary>
    ''' gets or sets the length remaining of the entire item 
    ''' </summary>
    <DataMember(Name:="remainingTimeOverall", EmitDefaultValue:=False)>
    Public Property RemainingTimeOverall As TimeSpan
        Get
            ' Remaining length of the whole item, extro included.
            Return _RemainingTimeOverall
        End Get
        Set(ByVal Value As TimeSpan)

            ' Notifies only on a real change.
            If Not _RemainingTimeOverall.Equals(Value) Then
                _RemainingTimeOverall = Value
                NotifyPropertyChanged("RemainingTimeOverall")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Backing field for RemainingTimeOverall.
    ''' </summary>
    Private _RemainingTimeOverall As TimeSpan = TimeSpan.Zero

    ''' <summary>
    ''' gets the percentage complete of the item 
    ''' </summary>
    <DataMember(Name:="percentPlayed", EmitDefaultValue:=False)>
    Public Property PercentPlayed As Double
        Get
            ' Progress toward the next item's start, capped at 100.
            Return _PercentPlayed
        End Get
        Private Set
            ' Notifies only on a real change.
            If Not _PercentPlayed.Equals(Value) Then
                _PercentPlayed = Value
                NotifyPropertyChanged("PercentPlayed")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Backing field for PercentPlayed.
    ''' </summary>
    Private _PercentPlayed As Double

    ''' <summary>
    ''' Progress through the whole item. It is not capped.
    ''' </summary>
    <DataMember(Name:="overallPercentPlayed", EmitDefaultValue:=False)>
    Public Property OverallPercentPlayed As Double
        Get
            Return _OverallPercentPlayed
        End Get
        Private Set
            ' Notifies only on a real change.
            If Not _OverallPercentPlayed.Equals(Value) Then
                _OverallPercentPlayed = Value
                NotifyPropertyChanged("OverallPercentPlayed")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Backing field for OverallPercentPlayed.
    ''' </summary>
    Private _OverallPercentPlayed As Double

    ''' <summary>
    ''' sets the played positions, working out the time to the start of the next item and the warning section
    ''' </summary>
    Public Sub SetPlayedPositions(playedTs As TimeSpan, remainOverallTs As TimeSpan, Optional newWarningSeconds As Integer = -1)
        ' Works out the time to the next start and, unless a warning count is supplied, the
        ' warning band. It then passes everything to the full overload.
        Dim newCurrentSection As MediaPlayerState.CurrentSectionEnum
        Dim newSectionPercentPlayed As Double
        Dim remainToNextTs As TimeSpan = remainOverallTs
        Dim totalTs As TimeSpan

        With _LogItem
            ' An auto-trim point takes priority. For example, a trim at 180 s with 170 s played
            ' leaves 10 s. Otherwise a non-zero ExtroOffset is added to the overall remaining
            ' time.
            If EarlyDeathTime > TimeSpan.Zero Then
                remainToNextTs = EarlyDeathTime - playedTs
            ElseIf .ExtroOffset <> TimeSpan.Zero Then
                remainToNextTs = remainOverallTs + .ExtroOffset
            End If
        End With

        ' The band is derived only when the caller leaves the warning count negative.
        If newWarningSeconds < 0 Then
            ' Bands: zero or less is WarningEnded. Up to 5 s is Warning5Secs, so 3.2 s becomes 4.
            ' Up to 10 s is Warning10Secs, so 7.5 s becomes 8. Anything more is WarningNotStarted.
            Select Case remainToNextTs.TotalSeconds
                Case <= 0
                    newCurrentSection = MediaPlayerState.CurrentSectionEnum.WarningEnded
                    newWarningSeconds = 0
                Case <= 5
                    newCurrentSection = MediaPlayerState.CurrentSectionEnum.Warning5Secs
                    newWarningSeconds = CInt(Math.Ceiling(remainToNextTs.TotalSeconds))
                Case <= 10
                    newCurrentSection = MediaPlayerState.CurrentSectionEnum.Warning10Secs
                    newWarningSeconds = CInt(Math.Ceiling(remainToNextTs.TotalSeconds))
                Case Else
                    newCurrentSection = MediaPlayerState.CurrentSectionEnum.WarningNotStarted
                    newWarningSeconds = 0
            End Select
        End If

        ' A zero total gives 0. After the warning has ended, the section is the whole item.
        ' Otherwise it runs to the next start, so 30 s played with 10 s left to next gives 75.
        totalTs = playedTs + remainOverallTs
        If totalTs = TimeSpan.Zero Then
            newSectionPercentPlayed = 0
        ElseIf newCurrentSection = MediaPlayerState.CurrentSectionEnum.WarningEnded Then
            newSectionPercentPlayed = 100 * playedTs.TotalSeconds / totalTs.TotalSeconds
        Else
            Dim toNextTs As TimeSpan = playedTs + remainToNextTs
            ' Guards the division when played time plus remain-to-next is exactly zero.
            If toNextTs = TimeSpan.Zero Then
                newSectionPercentPlayed = 0
            Else
                newSectionPercentPlayed = 100 * playedTs.TotalSeconds / toNextTs.TotalSeconds
            End If
        End If

        ' The full overload does the storing, the events and the side effects.
        SetPlayedPositions(playedTs, remainToNextTs, remainOverallTs, newCurrentSection, newSectionPercentPlayed, newWarningSeconds)
    End Sub

    ''' <summary>
    ''' Stores the positions and raises PositionChanged. For a started item it then drives the
    ''' secondary and the requests to cue, pre-cue and start the next item. The forced fade is
    ''' checked in every case.
    ''' </summary>
    Public Sub SetPlayedPositions(playedTs As TimeSpan, remainToStartNextTs As TimeSpan, remainOverallTs As TimeSpan, newCurrentSection As MediaPlayerState.CurrentSectionEnum, newSectionPercentPlayed As Double, newWarningSeconds As Integer)
        With _LogItem

            PlayedTime = playedTs
            RemainingTimeOverall = remainOverallTs
            RemainingTimeBase = remainToStartNextTs
            ' The effective remaining time equals the remain-to-next value passed in.
            Dim timeRemainToNext As TimeSpan = remainToStartNextTs
            EffectiveRemainingTime = timeRemainToNext

            If Not _CurrentSection.Equals(newCurrentSection) Then
                CurrentSection = newCurrentSection
            End If
            If Not _WarningSeconds.Equals(newWarningSeconds) Then
                WarningSeconds = newWarningSeconds
            End If

            ' A zero total gives zero percentages rather than dividing by zero.
            If playedTs + remainOverallTs = TimeSpan.Zero Then
                OverallPercentPlayed = 0
                PercentPlayed = 0
            Else
                Dim toNextTotalTs As TimeSpan = playedTs + remainToStartNextTs
                ' For example, 45 s played with −5 s to next gives a 40 s total and 112.5 %,
                ' capped at 100. A total of zero or less gives 100 directly.
                PercentPlayed = If(toNextTotalTs > TimeSpan.Zero, Min(100 * playedTs.TotalSeconds / toNextTotalTs.TotalSeconds, 100), 100)
                ' For example, 60 s played with 20 s left overall gives 75.
                OverallPercentPlayed = 100 * (playedTs.TotalSeconds / (playedTs + remainOverallTs).TotalSeconds)
            End If

            SectionPercentPlayed = newSectionPercentPlayed

            ' Raised after every field has been updated, so handlers that read properties see the
            ' same values as the event data.
            RaiseEvent StateChangeEvent(Me, New StateChangePositionEventArgs(StateChangeEventArgs.ChangeTypeEnum.PositionChanged, _PlayedTime, _RemainingTimeOverall, _OverallPercentPlayed, _EffectiveRemainingTime, _CurrentSection, _SectionPercentPlayed, _WarningSeconds))

            ' Items not yet started never cue the next item, touch the secondary or request a
            ' start.
            If HasStarted <> QaeItemHasStartedEnum.NotStarted Then

                If _SecondaryQaeItem IsNot Nothing Then

                    ' Waits until the secondary has not been played and no cue is running on it.
                    If Not _SecondaryBeenPlayed AndAlso Not _SecondaryQaeItem.CueInProgress Then

                        ' Raises the secondary to this item's cue level, relying on the enum
                        ' order, so it is ready when its offset arrives.
                        If _SecondaryQaeItem.CueLevel < CueLevel Then
                            DebugWrite("Urgent cue of Secondary Item")
                            _SecondaryQaeItem.Cue(CueLevel)
                        End If

                        ' With a 20 s offset, an update at 19.9 s does nothing and the one at 20.1
                        ' s plays the secondary. The flag is set before Play so that re-entrant
                        ' updates cannot start it twice.
                        If SecondaryStartOffset >= TimeSpan.Zero AndAlso playedTs >= SecondaryStartOffset Then
                            _SecondaryBeenPlayed = True
                            DebugWrite("Play Secondary Item (Primary played={0}, remainOverall={1}", playedTs, remainOverallTs)
                            If SecondaryQaeItem.Play() = CueResultEnum.Success Then
                                SecondaryItemStarted()
                            Else
                                ' Cleared on failure, so the next position update tries again.
                                _SecondaryBeenPlayed = False
                            End If
                        End If

                    End If

                    ' Updates to the secondary's figures stop once it has completed.
                    If Not _SecondaryQaeItem.IsCompleted Then
                        UpdateSecondaryPosition()
                    End If

                End If

                ' The next-item cue is requested once remaining time is within PreCueTime, and
                ' either more than a second has passed since start or under 5 s remain. Without
                ' the timing test, the first update after a start would request it at once.
                If Not IsNextItemCued AndAlso timeRemainToNext <= PreCueTime AndAlso (Date.UtcNow - StartDateTimeUtc > TimeSpan.FromSeconds(1) Or timeRemainToNext < TimeSpan.FromSeconds(5)) Then
                    DebugWrite("Calling CueNextItemNeeded from SetPlayedPositions '{0}' timeRemainToNext:{1}", ToString, timeRemainToNext.ToString)
                    CueNextItemNeeded(CueNextItemNeededReasonEnum.TimeRemainToNextReachedCueTime)
                End If

                ' The pre-cue ignores PreCueTime and uses only the timing test. It repeats on each
                ' update until a handler sets IsNextItemPreCued.
                If Not IsNextItemPreCued AndAlso (Date.UtcNow - StartDateTimeUtc > TimeSpan.FromSeconds(1) Or timeRemainToNext < TimeSpan.FromSeconds(5)) Then
                    DebugWrite("Calling PreCueNextItemNeeded from SetPlayedPositions '{0}' timeRemainToNext:{1}", ToString, timeRemainToNext.ToString)
                    PreCueNextItemNeeded(CueNextItemNeededReasonEnum.ItemStartedDoCue)
                End If

            End If

            ' The forced fade fires once, when the item has no fade-out of its own, a trigger time
            ' above zero is set and reached, and the item is not a Stop-chain item in Live mode.
            If Not _BeenForceFaded AndAlso Not .HasFadeOut AndAlso ForceFadeTriggerTime > TimeSpan.Zero AndAlso playedTs >= ForceFadeTriggerTime AndAlso
                    Not (_ParentQae.QaeState.Mode = QaeModeEnum.Live And .ChainType = LogItemChainTypeEnum.Stop) Then
                ' Set before FadeOut, so updates arriving during the fade cannot fire it again.
                _BeenForceFaded = True
                DebugWrite("ForceFadeTriggered: playedTs: {0}, TriggerTime: {1}", playedTs.ToString, ForceFadeTriggerTime.ToString, DebugMode.Maximum)
                FadeOut(ForceFadeCalculatedStart, ForceFadeLength, _ParentQae.MyriadDatabase.DatabaseSettings.PlayerVolumes.FadeFirePercent, MediaPlayerState.VolumeChangeReasonEnum.ForceFade)
            End If

            ' Only for started items that have a duration and whose remain-to-next has reached
            ' zero. These guards repeat those inside StartNextItemNeeded.
            If HasStarted <> QaeItemHasStartedEnum.NotStarted AndAlso HasDuration AndAlso timeRemainToNext <= TimeSpan.Zero AndAlso
                    (Not _RemovalInProgress And Not _IsNextItemStarted And Not _StartNextItemInProgress) Then
                DebugWrite("Triggering StartNextItemNeeded(ReachedZero) played={0}, remainToNext={1}, remainOverall={2}, newCurSect={3}, newSectPercPlyd={4} ({5})",
                           playedTs.ToString, remainToStartNextTs.ToString, remainOverallTs.ToString, newCurrentSection.ToString, newSectionPercentPlayed, ToString)
                StartNextItemNeeded(StartNextItemNeededReasonEnum.TimeRemainingToNextReachedZero)
            End If

        End With
    End Sub

    ''' <summary>
    ''' Overridable entry point for setting positions from outside. The base uses the deriving
    ''' overload.
    ''' </summary>
    Public Overridable Sub ForcePlayedPositions(playedTs As TimeSpan, remainOverallTs As TimeSpan)
        SetPlayedPositions(playedTs, remainOverallTs)
    End Sub

    ''' <summary>
    ''' the played length of the item at the point the next item was started
    ''' </summary>
    <DataMember(Name:="finalPlayedLength", EmitDefaultValue:=False)>
    Public Property FinalPlayedLength As TimeSpan
        Get
            ' Set by StartNextItemNeeded from PlayedTime.
            Return _FinalPlayedLength
        End Get
        Set(value As TimeSpan)
            ' Notifies only on a real change.
            If Not _FinalPlayedLength.Equals(value) Then
                _FinalPlayedLength = value
                NotifyPropertyChanged("FinalPlayedLength")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Backing field for FinalPlayedLength.
    ''' </summary>
    Private _FinalPlayedLength As TimeSpan

    ''' <summary>
    ''' the time at which the item is trimmed, zero when not trimmed
    ''' </summary>
    <DataMember(Name:="earlyDeathTime", EmitDefaultValue:=False)>
    Public Property EarlyDeathTime As TimeSpan
        Get
            ' A value above zero overrides the extro in the remain-to-next calculation.
            Return _EarlyDeathTime
        End Get
        Private Set(value As TimeSpan)
            ' Notifies only on a real change.
            If Not _EarlyDeathTime.Equals(value) Then
                _EarlyDeathTime = value
                NotifyPropertyChanged("EarlyDeathTime")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Backing field for EarlyDeathTime.
    ''' </summary>
    Private _EarlyDeathTime As TimeSpan

    ''' <summary>
    ''' Recomputes the trim point, lets subclasses adjust, then replays the stored positions through
    ''' the full overload so events and side effects run again. A new trim point only takes effect
    ''' in remain-to-next on the next short-form update.
    ''' </summary>
    Public Sub UpdateTimingOverrides()
        If _LogItem IsNot Nothing Then
            With _LogItem
                If .HasAutoTrim Then
                    EarlyDeathTime = .AutoTrim
                Else
                    EarlyDeathTime = TimeSpan.Zero
                End If
                ' Subclass hook, run after EarlyDeathTime is set and before the positions are
                ' replayed.
                DoUpdateTimingOverridesWork()
                SetPlayedPositions(PlayedTime, RemainingTimeBase, RemainingTimeOverall, CurrentSection, SectionPercentPlayed, WarningSeconds)
            End With
        End If
    End Sub

    Protected Overridable Sub DoUpdateTimingOverridesWork()
    End Sub

    ''' <summary>
    ''' Ordered levels. Cue compares them with &lt; and &gt;=, so higher values mean more fully
    ''' cued.
    ''' </summary>
    <DataMember(Name:="cueLevel", EmitDefaultValue:=False)>
    Public Property CueLevel As CueLevelEnum
        Get
            Return _CueLevel
        End Get
        Set(value As CueLevelEnum)
            ' Notifies only on a real change.
            If Not _CueLevel.Equals(value) Then
                _CueLevel = value
                NotifyPropertyChanged("CueLevel")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Backing field for CueLevel.
    ''' </summary>
    Private _CueLevel As CueLevelEnum

    ''' <summary>
    ''' Bound to the UI and runs CueFully.
    ''' </summary>
    Private _CueFullyCommand As New DelegateCommand(
        Sub()
            CueFully()
        End Sub)

    ''' <summary>
    ''' used when the item is attempted to be cued fully
    ''' </summary>
    Public ReadOnly Property CueFullyCommand As DelegateCommand
        Get
            Return _CueFullyCommand
        End Get
    End Property

    ''' <summary>
    ''' cues the item to a fully cued state
    ''' </summary>
    Public Function CueFully() As CueResultEnum
        ' Already fully cued or already started counts as success, so no further cue is attempted.
        If CueLevel = CueLevelEnum.FullyCued OrElse HasStarted <> QaeItemHasStartedEnum.NotStarted Then
            Return CueResultEnum.Success
        Else
            Return Cue(CueLevelEnum.FullyCued)
        End If
    End Function

    ''' <summary>
    ''' Passes the command parameter through to CueFullySpecific.
    ''' </summary>
    Private _CueFullySpecificCommand As New DelegateCommand(Of Object)(
        Sub(destination As Object)
            CueFullySpecific(destination)
        End Sub)

    Public ReadOnly Property CueFullySpecificCommand As DelegateCommand(Of Object)
        Get
            Return _CueFullySpecificCommand
        End Get
    End Property

    ''' <summary>
    ''' allows the QAE to proceed further with undefined cueing condition 
    ''' this is caused by mouse+keyboard cueing an item. 
    ''' </summary>
    ''' <param name="destination">an object passed to the item to progress to a more detailed state for playing </param>
    Public Overridable Function CueFullySpecific(destination As Object) As CueResultEnum
        ' The base treats every destination as success without doing anything.
        Return CueResultEnum.Success
    End Function

    ''' <summary>
    ''' Cue the item to a certain level based on progresssive step
    ''' </summary>
    Public Function Cue(level As CueLevelEnum) As CueResultEnum

        ' Raises the item to the requested level. Before cueing, it may adjust the volume plan of
        ' the media item just ahead of it in the engine's active list.
        Dim debugLevel As DebugMode = DebugMode.Normal

        Using DebugScope(debugLevel, $"level {level.ToString}, ({ToString})")

            ' A level below NotCued cannot be reached, so the request fails outright.
            If level < CueLevelEnum.NotCued Then
                DebugWrite("Failed - requested cue level was NotCued")
                Return CueResultEnum.FatallyFailed
            End If

            ' Cueing never lowers the level. An equal or higher current level counts as success.
            If CueLevel >= level Then
                DebugWrite("success - already at that level")
                Return CueResultEnum.Success
            End If

            If _ParentQae Is Nothing Then
                DebugWrite("Failed - no QAE")
                Return CueResultEnum.FatallyFailed
            End If
            If _LogItem Is Nothing Then
                DebugWrite("Failed - no LogItem")
                Return CueResultEnum.FatallyFailed
            End If

            ' A second cue while one is running gets a retryable result rather than running twice.
            If CueInProgress Then
                'FUI - shouldn't get here!
                DebugWrite("Return early, cue already in progress")
                Return CueResultEnum.RetryableFailure
            End If

            ' Set before the Try, so the Finally clears it on every return path and on exceptions.
            CueInProgress = True
            Try

            ' The preceding item's volume plan is adjusted only when this item carries a
            ' secondary.
            If _SecondaryQaeItem IsNot Nothing Then

                'Deduce whether it follows an item of a specific type that already handles the autotrim
                Dim itemIdx As Integer = _ParentQae.ActiveItems.List.IndexOf(Me)
                If itemIdx = -1 Then
                    itemIdx = _ParentQae.ActiveItems.ItemsCount
                End If
                ' The first item has no predecessor to adjust.
                If itemIdx > 0 Then

                    Dim pcItem As QaeBaseItem = _ParentQae.ActiveItems.List(itemIdx - 1)
                    ' Only a media predecessor has a player whose volume changes can be edited.
                    If pcItem IsNot Nothing AndAlso pcItem.QaeType = QaeItemTypeEnum.MediaItem Then

                        Dim mItem As QaeMediaItem = CType(pcItem, QaeMediaItem)

                        If Me.SecondaryPlayFirst Then

                            'Item that follows PrecueItem - add continue TO DUCK, not DUCK UNDER SWEEPERS
                            If mItem.MediaPlayer IsNot Nothing Then
                                Dim mPlayer = mItem.MediaPlayer
                                Dim volumeChanges As List(Of Integer) = mPlayer.GetVolumeChangeReferences()
                                ' Nothing is done if the predecessor already holds the
                                ' DuckToDuckUnderSweepers change.
                                If volumeChanges IsNot Nothing AndAlso Not volumeChanges.Contains(MediaPlayerState.VolumeChangeReasonEnum.PreItemDuckToDuckUnderSweepers) Then

                                    ' If the pre-item isn't on the "autotrim list", then remove any early flatten
                                    Dim trimOverride As Boolean = False
                                    ' The station's AutoTrim rule decides whether the predecessor
                                    ' is exempt. NoItems leaves every predecessor not exempt.
                                    Select Case _ParentQae.Log.StationSettings.AutoTrim.AutoTrimRules
                                        Case StationSettings.AutoTrimRulesEnum.AllItems
                                            trimOverride = True
                                        Case StationSettings.AutoTrimRulesEnum.PreHourItems
                                            If mItem.LogItem.MediaItem.Ending = MediaItem.MediaEndingEnum.AtHour Or
                                                        mItem.LogItem.MediaItem.Ending = MediaItem.MediaEndingEnum.AtMinute Then
                                                trimOverride = True
                                            End If
                                        Case StationSettings.AutoTrimRulesEnum.IdentInHourItems
                                            If mItem.LogItem.ParentSectionHourMode = QaeModeEnum.Hour Then
                                                trimOverride = True
                                            End If
                                        Case StationSettings.AutoTrimRulesEnum.IdentPreHourItems
                                            If mItem.LogItem.ParentSectionHourMode = QaeModeEnum.Hour And
                                                    (mItem.LogItem.MediaItem.Ending = MediaItem.MediaEndingEnum.AtHour Or mItem.LogItem.MediaItem.Ending = MediaItem.MediaEndingEnum.AtMinute) Then
                                                trimOverride = True
                                            End If
                                        Case StationSettings.AutoTrimRulesEnum.NoItems
                                            ' Pre-items get flattened for everything!
                                    End Select
                                    ' A predecessor that is not exempt loses its duck-on-start
                                    ' change and forced fades. It then gets a 0.5 s ramp from
                                    ' GeneralVolume to DuckedVolume that ends at its
                                    ' EffectiveExtro. For example, an extro at 3:00 ramps from
                                    ' 2:59.5.
                                    If Not trimOverride Then
                                        mPlayer.RemoveVolumeChange(MediaPlayerState.VolumeChangeReasonEnum.PreItemDuckToNextLevelOnStart)
                                        mItem.ClearForceFades()
                                        ' The ramp is added only while the player still holds this
                                        ' predecessor's media.
                                        If mPlayer.IsSameMediaId(mItem.MediaId, mItem.LogItem.Reference) Then
                                            'Flatten back down to "dudkUnderSweepers" but before ItemCompleted
                                            Dim vc As New SmoothStream5.VolumeChange(MediaPlayerState.VolumeChangeReasonEnum.PreItemDuckToDuckUnderSweepers)
                                            vc.StartTime = mItem.LogItem.EffectiveExtro - TimeSpan.FromSeconds(0.5)
                                            vc.StartVolume = _ParentQae.MyriadDatabase.DatabaseSettings.PlayerVolumes.GeneralVolume
                                            vc.Duration = TimeSpan.FromSeconds(0.5)
                                            vc.EndVolume = _ParentQae.MyriadDatabase.DatabaseSettings.PlayerVolumes.DuckedVolume
                                            mPlayer.AddOrUpdateVolumeChange(vc)
                                        End If
                                    End If
                                End If
                            End If

                        ElseIf _SecondaryQaeItem.LogItem.ItemType = MyriadItemTypes.VTItem And Not _ParentQae.Log.StationSettings.AutoTrim.AllowFadeItemsPreVoiceLinks Then

                            ' For a voice-link secondary, when the station does not allow fade
                            ' items before voice links, the predecessor loses its duck-on-start
                            ' change and its forced fades.
                            If mItem.MediaPlayer IsNot Nothing Then
                                'Remove the PreItemDuckToNextLevelOnStart reference (added when the VoiceLink is cued) to avoid next item going fully down to duck under
                                Dim mPlayer = mItem.MediaPlayer
                                Dim volumeChanges As List(Of Integer) = mPlayer.GetVolumeChangeReferences()
                                If volumeChanges IsNot Nothing AndAlso volumeChanges.Contains(MediaPlayerState.VolumeChangeReasonEnum.PreItemDuckToNextLevelOnStart) Then
                                    mPlayer.RemoveVolumeChange(MediaPlayerState.VolumeChangeReasonEnum.PreItemDuckToNextLevelOnStart)
                                End If
                                mItem.ClearForceFades()
                            End If

                        End If

                    End If

                End If

            End If

            'Do actual cue work 
            Return DoCueWork(level)

            Finally
                ' Always clears the guard, including after an early return or an exception in
                ' DoCueWork.
                CueInProgress = False
            End Try

        End Using

    End Function

    ''' <summary>
    ''' A move to any started value raises StartedLevelChanged, so WaitingForSecondary and
    ''' FullyStarted both raise it. A return to NotStarted raises only the property notifications.
    ''' </summary>
    <DataMember(Name:="hasStarted")>
    Public Property HasStarted As QaeItemHasStartedEnum
        Get
            Return _HasStarted
        End Get
        Set

            If Not _HasStarted.Equals(Value) Then

                ' Stored before the event, so handlers see the new value.
                _HasStarted = Value
                If _HasStarted <> QaeItemHasStartedEnum.NotStarted Then
                    DebugWrite("Raising StateChangeEvent(Started)")
                    RaiseEvent StateChangeEvent(Me, New StateChangeEventArgs(StateChangeEventArgs.ChangeTypeEnum.StartedLevelChanged))
                End If

                ' IsPausable is notified as well because it depends on the start state.
                NotifyPropertyChanged("IsPausable")
                NotifyPropertyChanged("HasStarted")
            End If

        End Set
    End Property
    ''' <summary>
    ''' Backing field for HasStarted.
    ''' </summary>
    Private _HasStarted As QaeItemHasStartedEnum

    ''' <summary>
    ''' Starts the item. It cues fully first if needed, then either plays a play-first secondary and
    ''' waits for it, or plays itself. The result comes from HasStarted, so an item that is already
    ''' started returns Success without doing anything.
    ''' </summary>
    Public Function Play() As CueResultEnum

        Using DebugScope("('{0}')", Me.ToString)

            Try

                ' Set for the whole start sequence and cleared in the Finally.
                _IsStarting = True

                If HasStarted = QaeItemHasStartedEnum.NotStarted Then

                    If CueLevel < CueLevelEnum.FullyCued Then
                        ' A failed cue result is returned unchanged, and nothing is played.
                        Dim rslt As CueResultEnum = Cue(CueLevelEnum.FullyCued)
                        If rslt <> CueResultEnum.Success Then
                            DebugWrite("Failed - failed to Cue " & rslt.ToString)
                            _IsStarting = False
                            Return rslt
                        End If
                    End If

                    'start any secondaries that play first
                    If _SecondaryQaeItem IsNot Nothing And SecondaryPlayFirst Then
                        ' For a play-first secondary, the primary waits, and the secondary handler
                        ' marks it started on the secondary's StartNext.
                        DebugWrite("Play Secondary Item FIRST")
                        If _SecondaryQaeItem.Play = CueResultEnum.Success Then
                            ' The start time is moved back by SecondaryStartOffset, so the
                            ' counters include the secondary's lead-in. For example, an offset of
                            ' 3 s dates the start 3 s earlier than now.
                            SecondaryItemStarted()
                            'Need play start to be offset by the SecondarySart (ensure that played/remaining counters work)
                            StartDateTimeUtc = Date.UtcNow - _SecondaryStartOffset
                            HasStarted = QaeItemHasStartedEnum.WaitingForSecondary
                        Else
                            'Unable to play secondary item - mis-config so just raise Item Completed
                            DebugWrite("Failed to play secondary item")
                            ' On failure the secondary is reported and dropped, so the check below
                            ' plays the primary on its own.
                            SecondaryItemCompleted(False)
                            SecondaryPlayFirst = False
                            SecondaryQaeItem = Nothing
                        End If
                    End If

                    ' Plays this item directly when there is no secondary or it does not play
                    ' first. This includes the case just handled where the secondary failed.
                    If (_SecondaryQaeItem Is Nothing) Or Not SecondaryPlayFirst Then
                        If DoPlaySelfWork() = CueResultEnum.Success Then
                            StartDateTimeUtc = Date.UtcNow
                            HasStarted = QaeItemHasStartedEnum.FullyStarted
                        Else
                            DebugWrite("failed to start playing")
                        End If
                    End If

                End If

            Catch ex As Exception
                ' Exceptions are only logged. The result below still reflects whether HasStarted
                ' changed.
                DebugWrite("Failed - exception while starting: {0}", ex.ToString)
            Finally

                _IsStarting = False

            End Try

        End Using

        ' Any start state other than NotStarted, including WaitingForSecondary, counts as success.
        Return If(HasStarted = QaeItemHasStartedEnum.NotStarted, CueResultEnum.FatallyFailed, CueResultEnum.Success)

    End Function

    ''' <summary>
    ''' Changes raise Paused or Resumed as well as the property notification.
    ''' </summary>
    <DataMember(Name:="isPaused", EmitDefaultValue:=False)>
    Public Property IsPaused As Boolean
        Get
            Return _IsPaused
        End Get

        Set

            ' Only a real change notifies and raises an event.
            If Not _IsPaused.Equals(Value) Then
                _IsPaused = Value
                NotifyPropertyChanged("IsPaused")
                If _IsPaused Then
                    RaiseEvent StateChangeEvent(Me, New StateChangeEventArgs(StateChangeEventArgs.ChangeTypeEnum.Paused))
                Else
                    RaiseEvent StateChangeEvent(Me, New StateChangeEventArgs(StateChangeEventArgs.ChangeTypeEnum.Resumed))
                End If
            End If

        End Set
    End Property
    ''' <summary>
    ''' Backing field for IsPaused.
    ''' </summary>
    Private _IsPaused As Boolean

    ''' <summary>
    ''' Bound to the UI and runs TogglePlayPause, which the base leaves empty.
    ''' </summary>
    Private _TogglePlayPauseCommand As New DelegateCommand(AddressOf TogglePlayPause)

    Public ReadOnly Property TogglePlayPauseCommand As DelegateCommand
        Get
            Return _TogglePlayPauseCommand
        End Get
    End Property

    Public Overridable Sub TogglePlayPause()
        'StubOnly
    End Sub

    ''' <summary>
    ''' Once set, the requests to cue, pre-cue and start the next item all return early, and
    ''' SetPlayedPositions no longer triggers a start.
    ''' </summary>
    Protected _RemovalInProgress As Boolean = False
    ''' <summary>
    ''' Marks this item and then its secondary as shutting down, running the subclass hook in
    ''' between.
    ''' </summary>
    Public Sub PrepareForQaeShutdown()
        _RemovalInProgress = True
        DoPrepareQaeShutdownWork()
        If _SecondaryQaeItem IsNot Nothing Then
            _SecondaryQaeItem.PrepareForQaeShutdown()
        End If
    End Sub

    Protected Overridable Sub DoPrepareQaeShutdownWork()
        'Stub only
    End Sub

    ''' <summary>
    ''' called to perform a a user activated fade out of the item 
    ''' </summary>
    ''' <param name="StartTime"></param>
    ''' <param name="duration"></param>
    ''' <param name="notifyVolume">the timer event will be fired for this level</param>
    ''' <param name="changeReference">the change reference which is returned in the timer event 
    ''' Note: only 2 timer events are triggered: when the notifyVolume level is reached
    ''' and a final event "StartVolume = .EndVolume = -48" is reached at the end.
    ''' This is used as a trigger to remove the parent fade</param>
    Public Function FadeOut(startTime As TimeSpan, duration As TimeSpan, notifyVolume As Single, changeReference As MediaPlayerState.VolumeChangeReasonEnum) As CueResultEnum

        Using DebugScope($"{ToString} - StartTime: {startTime.ToString},Duration: {duration.ToString}, notifyVolume: {notifyVolume.ToString},changeReference: {changeReference.ToString}")

            Dim result As CueResultEnum = CueResultEnum.Success

            DoFade(startTime, duration, notifyVolume, changeReference, result)

            DebugWrite($"Result :{result.ToString}")

            Return result

        End Using

    End Function

    ''' <summary>
    ''' Receives the result ByRef. FadeOut starts it at Success, so an implementation only needs to
    ''' set it on failure.
    ''' </summary>
    Protected Overridable Sub DoFade(startTime As TimeSpan, duration As TimeSpan, notifyVolume As Single, changeReference As MediaPlayerState.VolumeChangeReasonEnum, ByRef returnValue As CueResultEnum)
        'stub only
    End Sub

    ''' <summary>
    ''' Backing field for IsDumpable. It defaults to True.
    ''' </summary>
    Protected _IsDumpable As Boolean = True

    Public Overridable Property IsDumpable As Boolean
        Get
            Return _IsDumpable
        End Get
        Set(ByVal value As Boolean)
            ' Notifies only on a real change.
            If Not _IsDumpable.Equals(value) Then
                _IsDumpable = value
                NotifyPropertyChanged("IsDumpable")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The base ignores the duration and stops playback at once through Close.
    ''' </summary>
    Public Overridable Sub SoftClose(duration As TimeSpan)
        Close(MediaListPlayer.CloseItemLevelEnum.StopPlayback)
    End Sub

    ''' <summary>
    ''' Closes the secondary first at the same level, then runs this item's own close work.
    ''' </summary>
    Public Sub Close(closeLevel As MediaListPlayer.CloseItemLevelEnum)
        Using DebugScope($"{ToString} - StopPlayback: {closeLevel.ToString}")

            If _SecondaryQaeItem IsNot Nothing Then
                DebugWrite("Closing Secondary Item")
                SecondaryQaeItem.Close(closeLevel)
            End If

            DoCloseWork(closeLevel)

        End Using
    End Sub

End Class
