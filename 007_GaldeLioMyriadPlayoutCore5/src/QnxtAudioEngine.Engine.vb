Imports System.Collections.ObjectModel
Imports System.Threading
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5.Connections
Imports GaldeLio.MyriadPlayoutCore5.Connections.MyriadNetwork
Imports GaldeLio.MyriadPlayoutCore5.Hardware
Imports Prism.Commands

''' <summary>
''' The QAE's running part: setting it up, changing mode, the engine loop that serves the requests
''' the items and log raise (start the next item, refresh and cue the active items, update the
''' log timing), writing played items back, Go, and keeping the station's now-playing information
''' and the media engine's fallback list up to date.
''' </summary>
Partial Public Class QnxtAudioEngine

#Region "Set up"

    ''' <summary>
    ''' Hands the engine what it plays with. The program hosting the engine calls this once,
    ''' before the first mode change.
    ''' </summary>
    ''' <param name="commandProcessor">Runs the command items (Nothing: command items fail to cue)</param>
    ''' <param name="splitManagerConnection">The station's split manager (Nothing without splits)</param>
    Public Sub Initialise(database As MyriadDatabaseBase, stationId As Integer, log As ILog, onAirControl As OnAirControl,
                          splitManagerConnection As ISplitManager, commandProcessor As Commands.ProcessorBase)
        ___BRDebug.EnterMethod2(DebugMode.Normal, $"StationId:{stationId}")
        MyriadDatabase = database
        Me.StationId = stationId
        Me.Log = log
        Me.OnAirControl = onAirControl
        Me.SplitManagerConnection = splitManagerConnection
        Me.CommandProcessor = commandProcessor
        MyriadConnectionBase.LinkStationNowPlayingInformation(stationId)

        Dim fullDatabase = TryCast(database, MyriadDatabase)
        If fullDatabase IsNot Nothing AndAlso Not SegEditMode AndAlso _DatabaseNotification Is Nothing Then
            _DatabaseNotification = New SqlNotification($"QAE {stationId}", fullDatabase.GetDatabaseConnectionString(), 65, True)
            AddHandler _DatabaseNotification.NotificationTriggered, AddressOf _DatabaseNotification_NotificationTriggered
        End If
        SetStateMode(DbCoreShared.QaeModeEnum.Standby)
        ___BRDebug.ExitMethod2(DebugMode.Normal)
    End Sub

    ''' <summary>
    ''' The studio system (OCP) connection of the station, when the program has one
    ''' </summary>
    Public Property OcpConnection As MyriadNetConnectionBase

    ''' <summary>
    ''' The Myriad network connection that plays split items, when the program has one
    ''' </summary>
    Public Property MyriadNetworkConnection As MyriadNetworkBase

    Private _HasDatabaseConnectionIssue As Boolean
    ''' <summary>
    ''' The last read of the log failed
    ''' </summary>
    Public Property HasDatabaseConnectionIssue As Boolean
        Get
            Return _HasDatabaseConnectionIssue
        End Get
        Private Set(value As Boolean)
            If _HasDatabaseConnectionIssue <> value Then
                _HasDatabaseConnectionIssue = value
                NotifyPropertyChanged(NameOf(HasDatabaseConnectionIssue))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The log item last highlit in a log view, where new items are inserted
    ''' </summary>
    Public Property LastHighlightedLogItemSequence As LogItemSequence

    Public ReadOnly Property ActiveQaeTransfersOut As ObservableCollection(Of SmartTransfer)
        Get
            If _ActiveQaeTransfersOut Is Nothing Then _ActiveQaeTransfersOut = New ObservableCollection(Of SmartTransfer)
            Return _ActiveQaeTransfersOut
        End Get
    End Property

#End Region

#Region "Mode"

    Private ReadOnly _ChangeModeSemaphore As New SemaphoreSlim(1)

    ''' <summary>
    ''' Changes the mode, one change at a time; Standby (or off) stops playout and clears the items
    ''' </summary>
    Public Async Function ChangeModeAsync(params As IQae.ChangeModeParams) As Task(Of Boolean) Implements IQae.ChangeModeAsync
        If params Is Nothing Then Return False
        Await _ChangeModeSemaphore.WaitAsync()
        Try
            If params.NewMode = DbCoreShared.QaeModeEnum.Standby OrElse params.NewMode = DbCoreShared.QaeModeEnum.Off Then
                ChangeToStandbyMode(params.Reason, True)
                Return True
            End If
            Return Await ChangeModeInternalAsync(params)
        Finally
            _ChangeModeSemaphore.Release()
        End Try
    End Function

    ''' <summary>
    ''' The mode value that asks ChangeQaeMode to move on to the next mode
    ''' </summary>
    Private Const CycleModeValue As Integer = 255

    ''' <summary>
    ''' Changes to newMode from startSequence (a user's change). The value 255 moves on from the
    ''' current mode: Standby goes to Automatic, Automatic to Live, and Live to Standby.
    ''' </summary>
    Public Function ChangeQaeMode(newMode As DbCoreShared.QaeModeEnum, startSequence As LogItemSequence) As Task(Of Boolean)
        If CInt(newMode) = CycleModeValue Then
            Select Case _QaeState.Mode
                Case DbCoreShared.QaeModeEnum.Automatic
                    newMode = DbCoreShared.QaeModeEnum.Live
                Case DbCoreShared.QaeModeEnum.Live
                    newMode = DbCoreShared.QaeModeEnum.Standby
                Case Else
                    newMode = DbCoreShared.QaeModeEnum.Automatic
            End Select
        End If
        Return ChangeModeAsync(New IQae.ChangeModeParams With {.StartSequence = startSequence, .NewMode = newMode, .Reason = IQae.ChangeModeReasonEnum.Buttons})
    End Function

    ''' <summary>
    ''' True to go on. When the item to start from is not in the current hour, the user is asked
    ''' whether playout should really start there.
    ''' </summary>
    Public Function PromptIfUserHasSelectedDistantHour(startSequence As LogItemSequence) As Boolean
        If startSequence.SequenceBase = 0 Then Return True
        Dim selectedHourUtc As Date = startSequence.SequenceBaseDateTimeUtc
        Dim currentHourUtc As Date = Date.UtcNow.Date.AddHours(Date.UtcNow.Hour)
        If selectedHourUtc = currentHourUtc Then Return True
        Return MessageBox.Show($"The item selected is in the hour starting {selectedHourUtc.ToLocalTime:g}, not in the current hour." & vbCrLf & vbCrLf &
                               "Do you want to start playing the log from there?", GetApplicationTitle(),
                               MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes
    End Function

    ''' <summary>
    ''' Stores the mode in the state and the station's now-playing information
    ''' </summary>
    Private Sub SetStateMode(newMode As DbCoreShared.QaeModeEnum)
        If _QaeState Is Nothing Then Return
        _QaeState.Mode = newMode
        Dim info = MyriadConnectionBase.GetStationCurrentInfo(_StationId)
        If info IsNot Nothing Then info.CurrentHourMode = newMode
        NotifyPropertyChanged(NameOf(QaeState))
    End Sub

#End Region

#Region "Main item"

    Private Sub SetQaeStateMainItem(item As QaeBaseItem)
        If item?.LogItem Is Nothing Then Return
        _QaeState.MainItemSequence = item.LogItem.ItemSequence
        UpdateQaeStateMainItemTiming(item)
    End Sub

    ''' <summary>
    ''' Makes a log item the main item before anything plays it
    ''' </summary>
    Private Sub SetQaeStateMainItem(itemSequence As LogItemSequence)
        _QaeState.MainItemSequence = itemSequence
        _QaeState.MainItemTimePlayed = TimeSpan.Zero
        _QaeState.MainItemTimeRemaining = TimeSpan.Zero
        _QaeState.MainItemEndDateTimeUtc = Date.UtcNow
    End Sub

    Private Sub ClearQaeStateMainItem()
        SetQaeStateMainItem(New LogItemSequence)
    End Sub

    ''' <summary>
    ''' The main item's played and remaining time, and so when it will end
    ''' </summary>
    Private Sub UpdateQaeStateMainItemTiming(item As QaeBaseItem)
        If item Is Nothing OrElse _QaeState Is Nothing Then Return
        Dim remaining As TimeSpan = If(item.EffectiveRemainingTime < TimeSpan.Zero, TimeSpan.Zero, item.EffectiveRemainingTime)
        _QaeState.MainItemTimePlayed = item.PlayedTime
        _QaeState.MainItemTimeRemaining = remaining
        _QaeState.MainItemEndDateTimeUtc = Date.UtcNow.Add(remaining)
    End Sub

#End Region

#Region "Engine loop"

    Private _EngineLoopCts As CancellationTokenSource

    ''' <summary>
    ''' Starts the loop that serves the requests (RequestStartNextItem, RequestUpdateActiveItems …)
    ''' </summary>
    Private Sub StartEngineLoop()
        _EngineLoopCts = New CancellationTokenSource
        Dim token As CancellationToken = _EngineLoopCts.Token
        _EngineLoopTask = Task.Run(Function() EngineLoopAsync(token))
    End Sub

    Private Async Function FinishEngineLoopAsync() As Task
        Dim loopTask As Task = _EngineLoopTask
        If loopTask Is Nothing Then Return
        _EngineLoopCts.Cancel()
        _EngineWorkRequested.Set()
        Try
            Await loopTask
        Catch ex As Exception
        End Try
        _EngineLoopTask = Nothing
    End Function

    ''' <summary>
    ''' Waits for work (at most a second, so completed items are removed without a signal) and
    ''' serves the requests in order: start the next item, remove completed items, refresh the
    ''' active items, cue them, and start a timing update (which runs beside the loop).
    ''' </summary>
    Private Async Function EngineLoopAsync(token As CancellationToken) As Task
        Do Until token.IsCancellationRequested
            Try
                _EngineWorkRequested.Wait(1000, token)
            Catch ex As OperationCanceledException
                Exit Do
            End Try
            _EngineWorkRequested.Reset()

            Try
                If _StartNextItemRequested Then
                    _StartNextItemRequested = False
                    If Await _StartNextItemInProgress.WaitAsync(0) Then
                        Try
                            Await StartNextItemAsync()
                        Finally
                            _StartNextItemInProgress.Release()
                        End Try
                    End If
                End If

                If _RemoveCompletedItemsRequested Then
                    _RemoveCompletedItemsRequested = False
                    RemoveCompletedItems()
                End If

                If _UpdateActiveItemsRequested Then
                    Await UpdateActiveItemsListFromDatabaseAsync(_UpdateActiveItemsRequestLogHasChanged)
                End If

                If _CheckEnoughMediaItemsFullyCuedRequested Then
                    _CheckEnoughMediaItemsFullyCuedRequested = False
                    Await CheckEnoughMediaItemsFullyCuedAsync(_CheckEnoughMediaItemsFullyCuedForceCue)
                End If

                If _UpdateLogItemTimingRequested Then
                    _UpdateLogItemTimingRequested = False
                    Dim timingUpdate As Task(Of Boolean) = UpdateLogItemTimingAsync(_UpdateLogItemTimingParams, _UpdateLogItemTimingRunDelayed)
                End If
            Catch ex As Exception
                ___BRDebug.ReportError($"running the playout engine for station {_StationId}", ex, True)
            End Try
        Loop
    End Function

    ''' <summary>
    ''' Items that were still playing out when the next item started, and have now completed, are
    ''' written back as played and forgotten
    ''' </summary>
    Private Sub RemoveCompletedItems()
        If _CompletingItems Is Nothing Then Return
        For Each item As QaeBaseItem In _CompletingItems.GetAllItems().Where(Function(i) i.IsCompleted)
            AddToMarkItemsDoneList(item)
            RemoveItemFromCompletedItems(item)
        Next
    End Sub

#End Region

#Region "Finding items"

    ''' <summary>
    ''' The active item (or its secondary) playing the log item with that reference
    ''' </summary>
    Private Function GetQaeItem(logReference As Integer) As QaeBaseItem
        If logReference = 0 OrElse _ActiveItems Is Nothing Then Return Nothing
        For Each item As QaeBaseItem In _ActiveItems.GetAllItems()
            If item.LogItem?.Reference = logReference Then Return item
            If item.SecondaryQaeItem?.LogItem?.Reference = logReference Then Return item.SecondaryQaeItem
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The index in the active items of the item playing that log item, or -1
    ''' </summary>
    Private Function GetQaeItemIndex(logReference As Integer) As Integer
        Dim items As List(Of QaeBaseItem) = _ActiveItems.GetAllItems()
        Return items.FindIndex(Function(i) i.LogItem?.Reference = logReference OrElse i.SecondaryQaeItem?.LogItem?.Reference = logReference)
    End Function

    ''' <summary>
    ''' The log item is active or still playing out in this engine
    ''' </summary>
    Private Function IsLogReferenceInQae(logReference As Integer) As Boolean
        If GetQaeItem(logReference) IsNot Nothing Then Return True
        Return _CompletingItems IsNot Nothing AndAlso _CompletingItems.GetAllItems().Any(Function(i) i.LogItem?.Reference = logReference)
    End Function

#End Region

#Region "Cueing"

    ''' <summary>
    ''' Cues fully the media items the station wants ready (MaxNumberFullyCuedActiveMediaItems,
    ''' counting from the item on air); with forceCue also the next item, whatever it is
    ''' </summary>
    Private Async Function CheckEnoughMediaItemsFullyCuedAsync(forceCue As Boolean) As Task
        If _ActiveItems Is Nothing OrElse _Log?.StationSettings Is Nothing Then Return
        Dim maxFullyCued As Integer = _Log.StationSettings.Qae.MaxNumberFullyCuedActiveMediaItems
        Dim mediaItemsCounted As Integer = 0
        Dim items As List(Of QaeBaseItem) = _ActiveItems.GetAllItems()
        For index As Integer = 0 To items.Count - 1
            Dim item As QaeBaseItem = items(index)
            If item.IsCompleted Then Continue For
            Dim needsCue As Boolean = (forceCue AndAlso index <= 1)
            If item.IsAudioItem Then
                mediaItemsCounted += 1
                If mediaItemsCounted <= maxFullyCued Then needsCue = True
            End If
            If needsCue AndAlso item.CueLevel < QaeBaseItem.CueLevelEnum.FullyCued Then
                Dim result As QaeBaseItem.CueResultEnum = Await item.CueAsync(QaeBaseItem.CueLevelEnum.FullyCued)
                ___BRDebug.Append($"QAE({_StationId}) cue '{item}': {result}", DebugMode.Maximum, DebugIndent.None)
            End If
        Next
    End Function

    ''' <summary>
    ''' Gives a playing (or cued) item the trim the AutoFade pass worked out for its log item
    ''' </summary>
    Private Async Function ChangeQaeItemAutoFadeAsync(logReference As Integer, autoTrimMode As LogItem.AutoTrimModeEnum, autoTrim As TimeSpan, autoTrimPlayRate As Double) As Task
        Dim item As QaeBaseItem = GetQaeItem(logReference)
        If item?.LogItem Is Nothing Then Return
        With item.LogItem
            .AutoTrimMode = autoTrimMode
            .AutoTrim = autoTrim
            .AutoTrimPlayRate = autoTrimPlayRate
        End With
        item.UpdateTimingOverrides()
        Await item.UpdateVolumeChangesAsync()
    End Function

#End Region

#Region "Playing state and played items"

    ''' <summary>
    ''' Sets the item's playing state and, with updateDatabase, writes it to the log with this
    ''' location (not in a segue editor, and not for an item outside the log)
    ''' </summary>
    Private Async Function UpdateQaeItemPlayingStateAsync(qaeItem As QaeBaseItem, playingState As LogItemPlayingStateEnum, updateDatabase As Boolean) As Task(Of Boolean)
        If qaeItem?.LogItem Is Nothing Then Return False
        qaeItem.LogItem.PlayingState = playingState
        If Not updateDatabase OrElse SegEditMode OrElse FullLog Is Nothing OrElse qaeItem.LogItem.Reference <= 0 Then Return True
        Dim location As Integer = If(playingState = LogItemPlayingStateEnum.NotPlayed OrElse playingState = LogItemPlayingStateEnum.Normal, 0, SharedSettings.LocationId)
        Return Await FullLog.SetItemPlayingStateAsync(qaeItem.LogItem.Reference, playingState, location)
    End Function

    ''' <summary>
    ''' Writes the queued played items back to the log, one batch at a time
    ''' </summary>
    Private Async Function ProcessMarkDoneQueueAsync() As Task
        If Not Await _ProcessingMarkedDoneSemaphone.WaitAsync(0) Then Return
        Try
            Dim doneItem As QAE_MARK_ITEM_DONE = Nothing
            Do While _MarkDoneQueue.TryDequeue(doneItem)
                If doneItem?.logItem Is Nothing OrElse FullLog Is Nothing Then Continue Do
                If Not Await FullLog.SetItemPlayedAsync(doneItem.logItem, True) Then
                    ___BRDebug.Append($"QAE({_StationId}) could not mark '{doneItem.logItem}' played", DebugMode.Normal, DebugIndent.None)
                End If
            Loop
        Finally
            _ProcessingMarkedDoneSemaphone.Release()
        End Try
    End Function

#End Region

#Region "Log timing"

    ''' <summary>
    ''' Runs a log timing update (AutoFade) off the engine loop. A new update cancels the one
    ''' waiting; UpdateLogTimingInactiveResetEvent is set while none runs.
    ''' </summary>
    Private Async Function UpdateLogItemTimingAsync(params As UpdateLogItemTimingParamsStruct, runDelayed As Boolean) As Task(Of Boolean)
        _UpdatingLogItemTimingCts?.Cancel()
        Dim cts As New CancellationTokenSource
        _UpdatingLogItemTimingCts = cts
        Await _UpdatingLogItemTimingSemaphore.WaitAsync()
        UpdateLogTimingInactiveResetEvent.Reset()
        Try
            If cts.IsCancellationRequested Then Return False
            Return Await UpdateLogItemTimingInternalAsync(params, runDelayed, cts.Token)
        Catch ex As OperationCanceledException
            Return False
        Catch ex As Exception
            ___BRDebug.ReportError($"updating the log timing of station {_StationId}", ex, True)
            Return False
        Finally
            _UpdatingLogItemTimingStatus = UpdatingLogItemTimingStatusEnum.Inactive
            UpdateLogTimingInactiveResetEvent.Set()
            _UpdatingLogItemTimingSemaphore.Release()
        End Try
    End Function

    ''' <summary>
    ''' Recalculates the log timing now (a user's request)
    ''' </summary>
    Public ReadOnly Property RecalculateTimingCommand As DelegateCommand
        Get
            If _RecalculateTimingCommand Is Nothing Then
                _RecalculateTimingCommand = New DelegateCommand(Sub() RequestUpdateLogItemTiming(New UpdateLogItemTimingParamsStruct(True, True, False), False),
                                                                Function() _QaeState IsNot Nothing AndAlso _QaeState.Mode <> DbCoreShared.QaeModeEnum.Off AndAlso _QaeState.Mode <> DbCoreShared.QaeModeEnum.Standby)
            End If
            Return _RecalculateTimingCommand
        End Get
    End Property

#End Region

#Region "Go"

    ''' <summary>
    ''' Starts the next item now: the item on air fades out over the station's Go fade
    ''' </summary>
    Private Async Function GoPressedAsync(reason As QaeGoReasonEnum) As Task
        If _IsHandlingGoPressed Then Return
        _IsHandlingGoPressed = True
        Try
            RaiseEvent GoPressedEvent(Me, reason)
            If _QaeState Is Nothing OrElse _QaeState.Mode = DbCoreShared.QaeModeEnum.Standby OrElse _QaeState.Mode = DbCoreShared.QaeModeEnum.Off Then Return
            Dim current As QaeBaseItem = _ActiveItems.GetItem(0)
            If current IsNot Nothing AndAlso current.HasStarted <> QaeItemHasStartedEnum.NotStarted AndAlso Not current.IsCompleted Then
                Await current.FadeOutAsync(current.PlayedTime, _Log.StationSettings.Qae.GoFadeDuration,
                                           _MyriadDatabase.DatabaseSettings.PlayerVolumes.FadeFirePercent, MediaPlayerState.VolumeChangeReasonEnum.FadeOut)
            End If
            RequestStartNextItem()
        Finally
            _IsHandlingGoPressed = False
        End Try
    End Function

#End Region

#Region "Refreshing the active items"

    ''' <summary>
    ''' Refreshes the active items half a second after the last of several quick changes
    ''' </summary>
    Private Async Sub RefreshActiveItemsDelayAsync(logHasChanged As Boolean)
        RefreshActiveItemsCts?.Cancel()
        Dim cts As New CancellationTokenSource
        RefreshActiveItemsCts = cts
        Try
            Await Task.Delay(500, cts.Token)
        Catch ex As OperationCanceledException
            Return
        End Try
        RequestUpdateActiveItems(logHasChanged)
    End Sub

    ''' <summary>
    ''' After a mode change: refreshes the active items and the commands that depend on the mode
    ''' </summary>
    Private Sub ManualUpdateScheduledList()
        RequestUpdateActiveItems(False)
        RecalculateTimingCommand.RaiseCanExecuteChanged()
        PreCueCommand?.RaiseCanExecuteChanged()
    End Sub

#End Region

#Region "Now playing"

    ''' <summary>
    ''' Stores the current show and the current and next items in the station's now-playing
    ''' information and sends them over the station's connections
    ''' </summary>
    Private Async Function UpdateNowPlayingInformationAsync(updateItems As Boolean, updateShow As Boolean) As Task
        If SegEditMode OrElse _QaeState Is Nothing Then Return
        Dim info = MyriadConnectionBase.LinkStationNowPlayingInformation(_StationId)
        If updateShow Then
            info.ShowInformation.Reference = If(_QaeState.CurrentHourShowReference, "")
            info.ShowInformation.Title = If(_QaeState.CurrentHourShowTitle, "")
            info.CurrentHourMode = _QaeState.Mode
            MyriadNetConnectionBase.UpdatedCurrentHourInfo(Me)
        End If
        If updateItems Then
            Dim sendable As New List(Of LogItem)
            For Each item As QaeBaseItem In _ActiveItems.GetAllItems()
                If item.LogItem Is Nothing OrElse item.IsCompleted Then Continue For
                If _Log?.StationSettings IsNot Nothing AndAlso Not _Log.StationSettings.GetMyriadItemTypeDetails(item.LogItem.ItemType).CanSendToOcp Then Continue For
                sendable.Add(item.LogItem)
                If sendable.Count > MyriadNetConnectionBase.SendNextItemsCount Then Exit For
            Next
            info.SetCurrentOcpLogItems(sendable)
            MyriadNetConnectionBase.UpdateCurrentAndNextLogItems(Me)
        End If

        Dim connections As New List(Of IMyriadConnection)
        If ExternalConnections IsNot Nothing Then connections.AddRange(ExternalConnections.Where(Function(c) c.Settings IsNot Nothing AndAlso c.Settings.EffectiveEnabled))
        If OcpSeConnection IsNot Nothing Then connections.Add(OcpSeConnection)
        If SplitManagerConnection IsNot Nothing Then connections.Add(SplitManagerConnection)
        Dim sends As New List(Of Task)
        For Each connection As IMyriadConnection In connections
            If updateShow Then sends.Add(connection.SendCurrentShowInfoAsync())
            If updateItems Then sends.Add(connection.SendCurrentAndNextLogItemsAsync())
        Next
        Try
            Await Task.WhenAll(sends)
        Catch ex As Exception
            ___BRDebug.ReportError($"sending the now-playing information of station {_StationId}", ex, True)
        End Try
    End Function

#End Region

#Region "Fallback list"

    ''' <summary>
    ''' The channel to the remote media engine server, which plays the fallback list on if the QAE
    ''' stops starting items (Nothing for an engine on this computer, which stops with the QAE)
    ''' </summary>
    Private Function GetRemoteEngineChannel() As RemoteMediaEngine.IMediaEngineServer
        Dim client As MediaEngineRemote = _MediaEngine?.RemoteMediaEngineClient
        If client Is Nothing OrElse client.ConnectionState <> MediaEngineRemote.ConnectionStateEnum.Connected Then Return Nothing
        Return client.RemoteEngineChannel
    End Function

    ''' <summary>
    ''' Gives the remote media engine the media items still to come
    ''' </summary>
    Private Async Function SendFallbackListToEngineAsync() As Task
        Dim channel As RemoteMediaEngine.IMediaEngineServer = GetRemoteEngineChannel()
        If channel Is Nothing OrElse SegEditMode OrElse _SendingFallbackListToEngine Then Return
        _SendingFallbackListToEngine = True
        Try
            Dim fallbackList As New MediaList
            For Each item As QaeBaseItem In _ActiveItems.GetAllItems().Skip(1)
                If item.IsAudioItem AndAlso item.LogItem?.MediaItem IsNot Nothing Then fallbackList.AddItem(item.LogItem.MediaItem)
            Next
            Await Task.Run(Sub() channel.SetFallbackMediaList(fallbackList))
        Catch ex As Exception
            ___BRDebug.ReportError($"sending the fallback list of station {_StationId} to the media engine", ex, True)
        Finally
            _SendingFallbackListToEngine = False
        End Try
    End Function

    Private Async Function ClearFallbackListOnEngineAsync() As Task
        Dim channel As RemoteMediaEngine.IMediaEngineServer = GetRemoteEngineChannel()
        If channel Is Nothing Then Return
        Try
            Await Task.Run(Sub() channel.ClearFallbackMediaList())
        Catch ex As Exception
            ___BRDebug.ReportError($"clearing the fallback list of station {_StationId} on the media engine", ex, True)
        End Try
    End Function

#End Region

#Region "Smart transfers"

    ''' <summary>
    ''' Cancels every transfer of the log playback still in progress
    ''' </summary>
    Private Function CancelSmartTransferAsync() As Task
        For Each transfer As SmartTransfer In ActiveQaeTransfersOut.ToList()
            transfer.Cancel()
            ActiveQaeTransfersOut.Remove(transfer)
        Next
        Return Task.CompletedTask
    End Function

#End Region

#Region "Hardware lines and splits"

    ''' <summary>
    ''' A line assigned to the QAE changed: a Myriad network line completes or dumps the split
    ''' break on air, a command line runs its command (or its cleared command when it goes off)
    ''' </summary>
    Private Sub _HardwareManager_LineEvent(sender As HardwareManagerBase, assignment As HardwareManagerBase.LineAssignment, e As GaldeLio.HardwareServiceCore5.HardwareEvent) Handles _HardwareManager.LineEvent
        If assignment?.Assignment Is Nothing OrElse e Is Nothing Then Return
        Dim isOn As Boolean = (e.State = HardwareLineStateEnum.On)
        Select Case True
            Case TypeOf assignment.Assignment Is MyriadNetworkControl
                If Not isOn OrElse _SplitManagerConnection Is Nothing Then Return
                Dim current As QaeBaseItem = _ActiveItems.GetItem(0)
                If current?.LogItem Is Nothing OrElse current.LogItem.ItemType <> MyriadItemTypes.SplitHardBreak Then Return
                Dim notification As ISplitManager.NotificationTypeEnum =
                    If(DirectCast(assignment.Assignment, MyriadNetworkControl).Action = MyriadNetworkControl.ActionEnum.SplitBreakCompleted,
                       ISplitManager.NotificationTypeEnum.Completed, ISplitManager.NotificationTypeEnum.Dumped)
                _SplitManagerConnection.TriggerSplitBreakNotificationEvent(New SplitBreakNotificationEventArgs(notification, current.LogItem.ReferenceDateTimeUtc.ToUniversalTime))
            Case TypeOf assignment.Assignment Is CommandProcessorControl
                If _CommandProcessor Is Nothing Then Return
                Dim control = DirectCast(assignment.Assignment, CommandProcessorControl)
                Dim commandText As String = If(isOn, control.CommandText, control.ClearedCommandText)
                If Not String.IsNullOrWhiteSpace(commandText) Then
                    _CommandProcessor.PerformCommand(commandText, assignment.Description, Commands.ProcessorBase.CommandSourceEnum.Hardware, assignment.Address.LineReference)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' The split breaks' log was edited: their lengths are asked for again and the timing redone
    ''' </summary>
    Private Sub _SplitManagerConnection_SplitBreakLogEdited(sender As ISplitManager, e As EventArgs) Handles _SplitManagerConnection.SplitBreakLogEdited
        If _QaeState Is Nothing OrElse _QaeState.Mode = DbCoreShared.QaeModeEnum.Standby OrElse _QaeState.Mode = DbCoreShared.QaeModeEnum.Off Then Return
        SplitLengthsRequest.LengthsNeeded = SplitLengthsRequestStructure.LengthsNeededEnum.Needed
        RequestUpdateLogItemTiming(New UpdateLogItemTimingParamsStruct(True, True, True) With {.SplitTimingUpdateNeeded = True}, True)
    End Sub

#End Region

End Class
