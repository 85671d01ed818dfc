Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports System.Runtime.Serialization

''' <summary>
''' A no-audio marker item. Playing it asks for the next item to be cued and completes it at
''' once. It can be neither paused nor dumped.
''' </summary>
<DataContractAttribute()> _
Public Class QaeWaitingForGoItem : Inherits QaeBaseItem
#Region " Public Properties "
    Public Overrides Property HasChainType() As Boolean
        Get
            Return Me._HasChainType
        End Get
        Set(ByVal value As Boolean)
            Me._HasChainType = value
        End Set
    End Property
#End Region 'Public Properties
#Region "QaeWaitingForGoItem Private Declarations"
#End Region 'QaeWaitingForGoItem Private Declarations
#Region "Public Constructors"
    Public Sub New(ByVal logItem As LogItem, ByVal qae As QnxtAudioEngine)
        MyBase.New(QaeItemTypeEnum.WaitingForGoItem, logItem, qae)

        Me.HasChainType = False

        Me._IsPausable = False
        Me.IsDumpable = False
    End Sub
#End Region 'Public Constructors
#Region "Main Control"
    ''' <summary>
    ''' result is never set to False here, so this always reports FullyCued and Success. The
    ''' secondary item is cued at the same level first.
    ''' </summary>
    Protected Overrides Function DoCueWork(ByVal level As CueLevelEnum) As CueResultEnum
        ' nothing to cue, so just return success.
        Dim result As Boolean = True
        Dim qae = Me._ParentQae

        If Me.SecondaryQaeItem IsNot Nothing Then Me.SecondaryQaeItem.Cue(level)

        Me.CueLevel = If(result, CueLevelEnum.FullyCued, CueLevelEnum.NotCued)

        If Not result Then
            Return QaeBaseItem.CueResultEnum.PartCued
        Else
            Return CueResultEnum.Success
        End If
    End Function

    ''' <summary>
    ''' The item completes as soon as it plays, and always returns Success.
    ''' </summary>
    Protected Overrides Function DoPlaySelfWork() As CueResultEnum
        ' send me a request for the next item to be started from the calling function.
        Me.CueNextItemNeeded(CueNextItemNeededReasonEnum.ImmediateCueOnItemPlay)
        Me.SetItemCompleted()
        ' and we're done for the moment.
        ' just return success... and do nothing. 
        ' Just start the next track (at drop of timer event) and 
        ' this will start doing it's thing.

        Return CueResultEnum.Success
    End Function

    Protected Friend Overrides Sub DoCompletedWork()
        ' nothing to do as it's already completed.
    End Sub

    Protected Overrides Function HandleSecondaryDone() As Boolean
        ' secondary Done, so just return success.
        'we can now start playing this one
        If Me.SecondaryPlayFirst = True Then

            ' When the secondary item played first, this item plays only after it is done and
            ' returns its own play result. Otherwise it returns True.
            If Me.DoPlaySelfWork = CueResultEnum.Success Then Return True Else Return False

        Else : Return True
        End If
        ' and we're done for the moment.  
        ' Just start the next track (at drop of timer event) and 
        ' this will start doing it's thing.

    End Function

#End Region 'Main Control
#Region "Functionality Properties"
    Public Overrides ReadOnly Property IsPausable() As Boolean
        Get
            Return Me._IsPausable
        End Get
    End Property

    Public Overrides Property IsDumpable() As Boolean
        Get
            Return Me._IsDumpable
        End Get
        Set(ByVal value As Boolean)
            Me._IsDumpable = value
        End Set
    End Property
#End Region 'Functionality Properties
#Region "Close Item Work"
    Protected Overrides Sub DoCloseWork(ByVal closeLevel As MediaListPlayer.CloseItemLevelEnum)
        ' Close is called from Base Item - no need to sent it again
    End Sub

#End Region 'Close Item Work
End Class

''' <summary>
''' Plays a network split group, keyed by Information(1), or an advert break, keyed by
''' ReferenceDateTimeUtc, through the network connection. It finishes on network notifications.
''' Its caption is always "N" and it cannot be paused.
''' </summary>
<DataContractAttribute()> _
Public Class QaeSplitItem : Inherits QaeBaseItem

#Region "Constructors"
    Public Sub New(ByVal logItem As LogItem, ByVal qae As QnxtAudioEngine)
        MyBase.New(QaeItemTypeEnum.SplitItem, logItem, qae)

        Me._HasPlayerCaption = True
        Me._IsPausable = False

        ' This is a one-shot 50 ms timer that the handler restarts. A tick is never raised
        ' again while the previous one is still running.
        Me._Timer = New Timers.Timer(50)
        Me._Timer.AutoReset = False
        AddHandler Me._Timer.Elapsed, AddressOf Me.TimerElapsedHandler

        ' Without an engine the connection stays Nothing, so cue and play then return
        ' FatallyFailed.
        If qae IsNot Nothing Then Me._NetworkConnection = qae.MyriadNetworkConnection

    End Sub

#End Region 'Constructors
#Region "Destructors"
    ''' <summary>
    ''' Stops the timer and detaches its handler. Clearing the connection also detaches the
    ''' network event handlers, so notifications arriving afterwards no longer reach this item.
    ''' </summary>
    Protected Friend Overrides Sub DoCompletedWork()
        If Me._Timer IsNot Nothing Then
            Me._Timer.Stop()
            RemoveHandler Me._Timer.Elapsed, AddressOf Me.TimerElapsedHandler
        End If

        Me._NetworkConnection = Nothing
    End Sub

#End Region 'Destructors
#Region "Public Properties"
    Public Overrides ReadOnly Property PlayerCaption() As String
        Get
            Return "N"
        End Get
    End Property

#End Region  'Public Properties
#Region "Change of state events"
    Protected Overrides Sub DoProcessActualLengthChanged()
        ' Remaining is ActualLength - ExtroOffset - PlayedTime, not clamped here. For example,
        ' 180 s length, 5 s extro and 60 s played gives 115 s.
        Me.SetPlayedPositions(Me.PlayedTime, Me._LogItem.ActualLength - Me._LogItem.ExtroOffset - Me.PlayedTime, -1)
        Me.UpdateTimingOverrides()
    End Sub

    Protected Friend Overrides Function UpdateItem(ByVal item As LogItem) As Boolean
        If item Is Nothing Then Return False

        'if the item is different, dump the previous split group.
        If Me.LogItem IsNot Nothing AndAlso Me.LogItem.ItemType = MyriadItemTypes.NetworkSplitGroup AndAlso Me.LogItem.Information(1) <> item.Information(1) Then
            Me._NetworkConnection.DumpSplitGroup(Me.LogItem.Information(1))
        End If

        Me.LogItem = item
        ' just redo the cue of this thing.
        Me.DoCueWork(Me.CueLevel)
        ' and update Offsets
        Me.UpdateVolumeChanges()
        Return True
    End Function
#End Region 'Change of state events
#Region "Player Event Handlers"
    Public Overrides ReadOnly Property HasPlayerCaption() As Boolean
        Get
            Return Me._HasPlayerCaption
        End Get
    End Property
#End Region 'Player Event Handlers
    ''' <summary>
    ''' Assigning this WithEvents field hooks the Handles-clause handlers below. Setting it to
    ''' Nothing unhooks them.
    ''' </summary>
    Private WithEvents _NetworkConnection As MyriadNetworkBase
    ''' <summary>
    ''' If I've lost my Net Control, then start the next track.
    ''' </summary>
    ''' <param name="sender">The sender.</param>
    ''' <remarks></remarks>
    Private Sub _NetworkControl_IsControllerChanged(ByVal sender As MyriadNetConnectionBase) Handles _NetworkConnection.IsConnectedChangedEvent
        ' Once started, losing the connection starts the next item at once, so playout does
        ' not wait for notifications over that connection.
        If Me.HasStarted = True And Me._NetworkConnection.IsConnected = False Then
            Me.StartNextItemNeeded(StartNextItemNeededReasonEnum.SplitItemNetControlLost)
        End If
    End Sub

    ''' <summary>
    ''' Handles the AdvertBreakNotification event of the _NetworkConnection control.
    ''' If we need to do something, i.e. start the next 
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="MyriadNetworkBase.AdvertBreakNotificationEventArgs"/> instance containing the event data.</param>
    Private Sub _NetworkConnection_AdvertBreakNotification(ByVal sender As MyriadNetworkBase, ByVal e As MyriadNetworkBase.AdvertBreakNotificationEventArgs) Handles _NetworkConnection.AdvertBreakNotification
        ' Only notifications for this item's own break are acted on, matched by comparing
        ' break times in UTC.
        If Me._LogItem.ItemType <> MyriadMediaEngineCore5.MyriadItemTypes.NetworkAdvertBreak Then Exit Sub
        If Me._LogItem.ReferenceDateTimeUtc.ToUniversalTime <> e.BreakDateUtc.ToUniversalTime Then Exit Sub

        ' All three cases are ignored until the item has started. Completed only marks it
        ' done. PlayEnding asks for the next item to be cued. Played, Dumped and Failed start
        ' the next item and then mark this one done.
        Select Case e.NotificationType
            Case MyriadNetworkBase.NotificationTypeEnum.Completed
                ' my advert break just completed, so just call it done.
                If Me.HasStarted = True Then Me.SetItemCompleted()

            Case MyriadNetworkBase.NotificationTypeEnum.PlayEnding
                ' Signals the end of the Network item.
                ' and cue the next item if we're not already cued.
                If Me.HasStarted = True Then Me.CueNextItemNeeded(CueNextItemNeededReasonEnum.SplitLogItemEnding)

            Case MyriadNetworkBase.NotificationTypeEnum.Played, MyriadNetworkBase.NotificationTypeEnum.Dumped, MyriadNetworkBase.NotificationTypeEnum.Failed
                ' Network item was dumped, so specifically start the next item 
                If Me.HasStarted = True Then
                    Me.StartNextItemNeeded(StartNextItemNeededReasonEnum.SplitItemEnded)
                    ' just in case, make sure to call it done
                    Me.SetItemCompleted()
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Handles the SplitGroupNotification event of the _NetworkConnection control.
    ''' If we need to do something, i.e. start the next 
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="MyriadNetworkBase.SplitGroupNotificationEventArgs"/> instance containing the event data.</param>
    Private Sub _NetworkConnection_SplitGroupNotification(ByVal sender As MyriadNetworkBase, ByVal e As MyriadNetworkBase.SplitGroupNotificationEventArgs) Handles _NetworkConnection.SplitGroupNotification
        ' Only notifications for this item's own group are acted on, matched by the group id
        ' held in Information(1).
        If Me._LogItem.ItemType <> MyriadMediaEngineCore5.MyriadItemTypes.NetworkSplitGroup Then Exit Sub
        If Me._LogItem.Information(1) <> e.GroupId Then Exit Sub

        Select Case e.NotificationType
            Case MyriadNetworkBase.NotificationTypeEnum.Completed
                ' my advert break just completed, so just call it done.
                If Me.HasStarted = True Then Me.SetItemCompleted()

            Case MyriadNetworkBase.NotificationTypeEnum.PlayEnding
                ' Signals the end of the Network item.
                ' and cue the next item if we're not already cued.                      
                If Me.HasStarted = True Then Me.CueNextItemNeeded(CueNextItemNeededReasonEnum.SplitLogItemEnding)

            Case MyriadNetworkBase.NotificationTypeEnum.Played, MyriadNetworkBase.NotificationTypeEnum.Dumped, MyriadNetworkBase.NotificationTypeEnum.Failed
                ' Network item was dumped, so specifically start the next item 
                If Me.HasStarted = True Then
                    Me.StartNextItemNeeded(StartNextItemNeededReasonEnum.SplitItemEnded)
                    ' just in case, make sure to call it done
                    Me.SetItemCompleted()
                End If

        End Select

    End Sub

    Private _Timer As Timers.Timer
    ''' <summary>
    ''' Handles the Elapsed event of the _Timer control.
    ''' If Actual length or Time to Next is reached then cue the next item.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="ElapsedEventArgs"/> instance containing the event data.</param>
    Private Sub TimerElapsedHandler(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs)

        ' only do if if we are playing or monitoring or PreviewPlaying.
        If Me._ParentQae Is Nothing OrElse Me._ParentQae.QaeState.Mode = DbCoreShared.QaeModeEnum.Off Then
            Exit Sub
        End If

        Dim item = Me._LogItem

        ' Cue the next track if we have not done so already and
        ' the time offset (ActualLength + Extro Offset) is less than the
        ' calculated amount of time remaining.
        If Me.IsNextItemCued = False AndAlso (DateTime.UtcNow >= Me.StartDateTimeUtc + item.ActualLength - item.ExtroOffset - Me.PreCueTime) Then
            Me.CueNextItemNeeded(CueNextItemNeededReasonEnum.TimeRemainToNextReachedCueTime)
        End If

        ' Preload the next track if we have not done so already
        If Me.IsNextItemPreCued = False Then
            Me.PreCueNextItemNeeded(CueNextItemNeededReasonEnum.ItemStartedDoCue)
        End If

        Dim playedTime = DateTime.UtcNow - Me.StartDateTimeUtc
        If playedTime.Ticks < 0 Then playedTime = TimeSpan.Zero
        Dim remainTime = item.ActualLength - item.ExtroOffset - playedTime
        If remainTime.Ticks < 0 Then remainTime = TimeSpan.Zero

        ' Played time is clamped at zero, and remaining time is ActualLength - ExtroOffset -
        ' played, clamped at zero and then raised to at least 10 ms. For example, a 30 s
        ' length with a 2 s extro after 40 s of play gives -12 s, which is reported as 10 ms.
        remainTime = Max(remainTime, TimeSpan.FromMilliseconds(10))

        Me.SetPlayedPositions(playedTime, remainTime, -1)

        ' The timer has AutoReset off, so the handler re-arms it itself. Ticks continue only
        ' while the next item has not started and the engine is not Off. Once the next item
        ' starts, position reporting stops.
        If Me.IsNextItemStarted = False AndAlso
            Me._ParentQae IsNot Nothing AndAlso
            Me._ParentQae.QaeState.Mode <> DbCoreShared.QaeModeEnum.Off _
            Then
            CType(sender, System.Timers.Timer).Start()
            Exit Sub
        End If

    End Sub

#Region "Cue Work"
    ''' <summary>
    ''' The cue is refused as FatallyFailed when there is no connection, it is not connected, or
    ''' it is not a MyriadNetwork. Only FullyCued cues on the network; lower levels just record
    ''' the level. Success is returned only when the level ends up FullyCued.
    ''' </summary>
    Protected Overrides Function DoCueWork(ByVal level As QaeBaseItem.CueLevelEnum) As QaeBaseItem.CueResultEnum
        ___BRDebug.EnterMethod()
        If Me._NetworkConnection Is Nothing Then
            ___BRDebug.ExitMethod("Failed - no Network Controller")
            Return CueResultEnum.FatallyFailed
        End If
        If Me._NetworkConnection.IsConnected = False Then
            ___BRDebug.ExitMethod("Failed - is not Network Controller")
            Return CueResultEnum.FatallyFailed
        End If
        ' NetworkType is a flag set. A zero result here means the MyriadNetwork flag is
        ' absent.
        If (Me._NetworkConnection.NetworkType And MyriadNetConnectionBase.NetworkTypeEnum.MyriadNetwork) = False Then
            ___BRDebug.ExitMethod("Failed - network controller is not a Split")
            Return CueResultEnum.FatallyFailed
        End If

        With Me._LogItem
            Select Case level
                Case CueLevelEnum.FullyCued
                    Select Case .ItemType
                        Case MyriadItemTypes.NetworkSplitGroup
                            If Me._NetworkConnection.CueSplitGroup(.Information(1)) Then
                                Me.CueLevel = level
                            Else
                                Me.CueLevel = CueLevelEnum.NotCued
                            End If
                        Case MyriadItemTypes.NetworkAdvertBreak
                            If Me._NetworkConnection.CueAdvertBreak(.ReferenceDateTimeUtc) Then
                                Me.CueLevel = level
                            Else
                                Me.CueLevel = CueLevelEnum.NotCued
                            End If
                        Case Else
                            ___BRDebug.ExitMethod("Unsupported split item type")
                            Return CueResultEnum.FatallyFailed
                    End Select

                Case Else
                    ' cue everything, so just set it's cue level values
                    Me.CueLevel = level
            End Select

        End With

        'note if you're doing this one, you want to cue everything that will be coming *after* this item.  The following items have already been cued.
        If Me.SecondaryQaeItem IsNot Nothing Then Me.SecondaryQaeItem.Cue(level)

        ___BRDebug.ExitMethod("Result: " & CInt(Me.CueLevel))
        Return If(Me.CueLevel = CueLevelEnum.FullyCued, CueResultEnum.Success, CueResultEnum.PartCued)

    End Function
#End Region 'Cue Work
#Region "Play Self Work"
    Protected Overrides Function DoPlaySelfWork() As CueResultEnum
        ___BRDebug.EnterMethod()

        If Me._LogItem Is Nothing Then
            ___BRDebug.ExitMethod("Failed - no LogItem")
            Return CueResultEnum.FatallyFailed
        End If

        If Me._NetworkConnection Is Nothing Then
            ___BRDebug.ExitMethod("Failed - no Network Controller")
            Return CueResultEnum.FatallyFailed
        End If
        If Me._NetworkConnection.IsConnected = False Then
            ___BRDebug.ExitMethod("Failed - is not Network Controller")
            Return CueResultEnum.FatallyFailed
        End If

        If (Me._NetworkConnection.NetworkType And MyriadNetConnectionBase.NetworkTypeEnum.MyriadNetwork) = False Then
            ___BRDebug.ExitMethod("Failed - network controller is not a Split")
            Return CueResultEnum.FatallyFailed
        End If

        Dim playResult = Me.DoPlay

        If playResult = CueResultEnum.Success Then
            'start the handler
            Me._Timer.Start()

            ___BRDebug.ExitMethod("Success")
            Return CueResultEnum.Success
        Else
            ' A failed play asks for the next item to start so the log keeps moving, and still
            ' reports FatallyFailed.
            Me.StartNextItemNeeded(StartNextItemNeededReasonEnum.SplitItemFailedToStart)
            ___BRDebug.ExitMethod("Failed to play, so moving on")
            Return CueResultEnum.FatallyFailed
        End If

    End Function

    ''' <summary>
    ''' This always returns True. The result of playing this item is not passed back.
    ''' </summary>
    Protected Overrides Function HandleSecondaryDone() As Boolean
        'now we can play ourself
        If Me.SecondaryPlayFirst = True Then

            Me.DoPlaySelfWork()

            Return True

        Else
            Return True
        End If

    End Function

#End Region 'Play Self Work
#Region "Play Work"

    Private Function DoPlay() As CueResultEnum

        If Me._NetworkConnection Is Nothing Then Return CueResultEnum.FatallyFailed
        If Me._NetworkConnection.IsConnected = False Then Return CueResultEnum.FatallyFailed

        With Me._LogItem
            Select Case .ItemType
                Case MyriadItemTypes.NetworkSplitGroup
                    If Me._NetworkConnection.PlaySplitGroup(.Information(1)) Then
                        ' When the station is set not to wait until the split completes, the
                        ' next item starts as soon as the network accepts the play, while the
                        ' network item keeps running.
                        If Me._ParentQae.Log.StationSettings.Split.WaitUntilComplete = False Then Me.StartNextItemNeeded(StartNextItemNeededReasonEnum.SplitItemNotWaitingForCompletion)
                        Return CueResultEnum.Success
                    Else
                        Return CueResultEnum.FatallyFailed
                    End If
                Case MyriadItemTypes.NetworkAdvertBreak
                    If Me._NetworkConnection.PlayAdvertBreak(.ReferenceDateTimeUtc) Then
                        If Me._ParentQae.Log.StationSettings.Split.WaitUntilComplete = False Then Me.StartNextItemNeeded(StartNextItemNeededReasonEnum.SplitItemNotWaitingForCompletion)
                        Return CueResultEnum.Success
                    Else
                        Return CueResultEnum.FatallyFailed
                    End If

                Case Else
                    Return CueResultEnum.FatallyFailed
            End Select

        End With

    End Function

#End Region 'Play Work
#Region "Pause Functionality"
    Public Overrides ReadOnly Property IsPausable() As Boolean
        Get
            Return Me._IsPausable
        End Get
    End Property

    Public Overrides Sub TogglePlayPause()
        ' nothing to do at the moment.
    End Sub
#End Region 'Pause Functionality
#Region "Close Item Work"
    ''' <summary>
    ''' The timer is stopped before the guards, so it halts even when a guard returns early.
    ''' Unspecified dumps nothing on the network. A split group is dumped at any other level,
    ''' but an advert break only at DumpAndClose.
    ''' </summary>
    Protected Overrides Sub DoCloseWork(ByVal closeLevel As MediaListPlayer.CloseItemLevelEnum)
        ___BRDebug.EnterMethod(String.Format("CloseLevel: {0}", closeLevel.ToString))
        ' just dump off Itself.
        ' assuming that's the new model.

        If Me._Timer IsNot Nothing Then Me._Timer.Stop()

        If Me._ParentQae Is Nothing Then
            ___BRDebug.ExitMethod("Failed - no QAE")
            Return
        End If
        If Me._LogItem Is Nothing Then
            ___BRDebug.ExitMethod("Failed - no LogItem")
            Return
        End If
        If Me._NetworkConnection Is Nothing Then
            ___BRDebug.ExitMethod("Failed - no Network Controller")
            Return
        End If
        If Me._NetworkConnection.IsConnected = False Then
            ___BRDebug.ExitMethod("Failed - is not Network Controller")
            Return
        End If
        If (Me._NetworkConnection.NetworkType And MyriadNetConnectionBase.NetworkTypeEnum.MyriadNetwork) = False Then
            ___BRDebug.ExitMethod("Failed - network controller is not a Split")
            Return
        End If

        If closeLevel <> MediaListPlayer.CloseItemLevelEnum.Unspecified Then
            With Me._LogItem
                Select Case .ItemType
                    Case MyriadItemTypes.NetworkSplitGroup
                        Me._NetworkConnection.DumpSplitGroup(.Information(1))

                    Case MyriadItemTypes.NetworkAdvertBreak
                        If closeLevel = MediaListPlayer.CloseItemLevelEnum.DumpAndClose Then
                            Me._NetworkConnection.DumpAdvertBreak(.ReferenceDateTimeUtc)
                        End If

                End Select

            End With
        End If

        ___BRDebug.ExitMethod()

    End Sub

#End Region 'Close Item Work
End Class

''' <summary>
''' A fixed-time item with no audio. It starts the next log item when UTC reaches
''' LogItem.ReferenceDateTimeUtc, and reports played and remaining time on a 50 ms timer.
''' </summary>
<DataContractAttribute()> _
Public Class QaeAbtimeItem : Inherits QaeBaseItem

    ''' <summary>The 50 ms tick that reports the played and remaining time.</summary>
    Private _Timer As Timers.Timer

#Region "Constructors"

    Public Sub New(ByVal logItem As LogItem, ByVal qae As QnxtAudioEngine)
        MyBase.New(QaeItemTypeEnum.TimeItem, logItem, qae)

        Me._IsPausable = False

        ' This is a one-shot timer re-armed by the handler, so ticks never overlap.
        Me._Timer = New Timers.Timer(50)
        Me._Timer.AutoReset = False
        AddHandler Me._Timer.Elapsed, AddressOf Me.TimerElapsedHandler

    End Sub

#End Region 'Constructors
#Region "Destructors"

    Protected Friend Overrides Sub DoCompletedWork()
        If Me._Timer IsNot Nothing Then
            Me._Timer.Stop()
            RemoveHandler Me._Timer.Elapsed, AddressOf Me.TimerElapsedHandler
        End If
    End Sub

#End Region 'Destructors
#Region "Main Control"
    ''' <summary>
    ''' Handles the Elapsed event of the _Timer control.
    ''' If Actual length or Time to Next is reached then cue the next item.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="ElapsedEventArgs"/> instance containing the event data.</param>
    Private Sub TimerElapsedHandler(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs)
        ' only do if we are playing or monitoring.
        If Me._ParentQae Is Nothing OrElse Me._ParentQae.QaeState.Mode = DbCoreShared.QaeModeEnum.Off Then Exit Sub

        Dim item = Me._LogItem
        Dim refTimeOfDay = DateTime.UtcNow

        ' Cue the next track if we have not done so already and
        ' the time offset (ActualLength + Extro Offset) is less than the
        ' calculated amount of time remaining.
        If Me.IsNextItemCued = False AndAlso (refTimeOfDay >= item.ReferenceDateTimeUtc - Me.PreCueTime) Then
            Me.CueNextItemNeeded(CueNextItemNeededReasonEnum.TimeRemainToNextReachedCueTime)
        End If

        ' Preload the next track if we have not done so already
        If Me.IsNextItemPreCued = False Then
            Me.PreCueNextItemNeeded(CueNextItemNeededReasonEnum.ItemStartedDoCue)
        End If

        ' Start the next track if we are on our planned time.
        If Me.IsNextItemStarted = False AndAlso (refTimeOfDay >= Me.LogItem.ReferenceDateTimeUtc) Then
            Me.StartNextItemNeeded(StartNextItemNeededReasonEnum.AbTimeTimeReached)
        End If

        ' Once the next item has started, whether by this tick or elsewhere, this item
        ' completes and the timer is not re-armed.
        If Me.IsNextItemStarted Then
            ' nothing needed when we reach the MyriadLogItem.ReferenceTimeOfDay
            Me.SetItemCompleted()
        Else

            ' Calculate the amount of time remaining.

            Dim playedTime = refTimeOfDay - Me.StartDateTimeUtc
            If playedTime.Ticks < 0 Then playedTime = TimeSpan.Zero
            Dim remainTime = item.ReferenceDateTimeUtc - refTimeOfDay
            If remainTime.Ticks < 0 Then remainTime = TimeSpan.Zero

            Me.SetPlayedPositions(playedTime, remainTime, -1)

            If Me._ParentQae IsNot Nothing AndAlso Me._ParentQae.QaeState.Mode <> DbCoreShared.QaeModeEnum.Off Then
                CType(sender, System.Timers.Timer).Start()
                Exit Sub
            End If
        End If
    End Sub

    ''' <summary>
    ''' With no audio, the requested level is recorded as is. Anything below FullyCued is
    ''' reported as PartCued.
    ''' </summary>
    Protected Overrides Function DoCueWork(ByVal level As QaeBaseItem.CueLevelEnum) As QaeBaseItem.CueResultEnum
        'note if you're doing this one, you want to cue everything that will be coming *after* this item.  The following items have already been cued.
        Dim qae = Me._ParentQae

        If Me.SecondaryQaeItem IsNot Nothing Then Me.SecondaryQaeItem.Cue(level)

        ' Since this item doesn't have any audio, fully cue the item.
        Me.CueLevel = level

        If Me.CueLevel <> CueLevelEnum.FullyCued Then
            Return CueResultEnum.PartCued
        Else
            Return CueResultEnum.Success
        End If

    End Function

    ''' <summary>
    ''' When the reference time has already passed, remaining shows zero and the next item is
    ''' started on the first tick, about 50 ms later.
    ''' </summary>
    Protected Overrides Function DoPlaySelfWork() As CueResultEnum
        If Me.LogItem Is Nothing Then Return CueResultEnum.FatallyFailed

        Dim refTimeOfDay = DateTime.UtcNow
        Dim item = Me.LogItem

        Dim playedTime = TimeSpan.Zero
        If playedTime.Ticks < 0 Then playedTime = TimeSpan.Zero
        Dim remainTime = item.ReferenceDateTimeUtc - refTimeOfDay
        If remainTime.Ticks < 0 Then remainTime = TimeSpan.Zero

        Me.SetPlayedPositions(playedTime, remainTime, -1)
        Me._Timer.Start()
        Return CueResultEnum.Success 'we succeeded in playing this item.

    End Function

    ''' <summary>
    ''' When the secondary item played first, this item plays now and reports its own play
    ''' result.
    ''' </summary>
    Protected Overrides Function HandleSecondaryDone() As Boolean
        'now we can play ourself
        If Me.SecondaryPlayFirst = True Then

            If Me.DoPlaySelfWork = CueResultEnum.Success Then Return True Else Return False

        Else
            Return True
        End If


    End Function

#End Region 'Main Control
#Region "Functionality Properties"
    Public Overrides ReadOnly Property IsPausable() As Boolean
        Get
            Return Me._IsPausable
        End Get
    End Property
#End Region 'Functionality Properties
#Region "Close Item Work"
    ''' <summary>
    ''' Stopping the timer ends the ticks, so this item will no longer start the next item at
    ''' its reference time. The handler stays attached until DoCompletedWork.
    ''' </summary>
    Protected Overrides Sub DoCloseWork(ByVal closeLevel As MediaListPlayer.CloseItemLevelEnum)
        ' just dump timer.
        If Me._Timer IsNot Nothing Then Me._Timer.Stop()


    End Sub

#End Region 'Close Item Work
End Class
