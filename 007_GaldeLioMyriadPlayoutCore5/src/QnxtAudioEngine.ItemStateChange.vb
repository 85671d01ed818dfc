' Reacts to state changes raised by items in the active list, and promotes the next item when one
' finishes. The handler branches on the change type. A play request moves the item up to index 1
' in both the log and the active list, then presses Go. Start and position events record start
' times, count started items and refresh timing. Cue events keep enough items loaded and cued, and
' completions queue items to be marked done. StartNextItemAsync treats index 0 as the current item
' and index 1 as the next one, loads more items or drops to standby when none follow, and retires
' the current item before playing the next.
Imports System.Threading
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.Notifications


Partial Public Class QnxtAudioEngine
    Inherits QaeBase
    Implements IQae

    ''' <summary>
    ''' Async Sub, so the code that raises the event gets control back at the first Await that does
    ''' not finish at once and does not wait for the rest of the handler.
    ''' </summary>
    Private Async Sub _ActiveItems_QaeItemStateChangeEvent(sender As QaeBaseItem, e As QaeBaseItem.StateChangeEventArgs) Handles _ActiveItems.QaeItemStateChangeEvent

        Select Case e.ChangeType
            Case QaeBaseItem.StateChangeEventArgs.ChangeTypeEnum.RequestToBePlayed
                ' Relies on RequestToBePlayed events carrying a StateChangeGoEventArgs, which
                ' supplies the Reason that is later passed to GoPressedAsync.
                Dim ev As QaeBaseItem.StateChangeGoEventArgs = e
                ___BRDebug.Append($"ActiveEventStateChangeEventHandler.RequestToBePlayed, reason:{ev.Reason}", DebugMode.Maximum, DebugIndent.None)

                ' Check if ITEM to be played is not at top position in List
                Dim idx As Integer = _ActiveItems.Items.IndexOf(sender)
                ' Index 0 is the playing item and index 1 the next. An item at index 3 is moved to
                ' index 1 so that Go plays it. Indexes 0 and 1, or -1 when the item is not in the
                ' list, cause no move.
                If idx > 1 Then
                    If Me.FullLog IsNot Nothing Then
                        ' Moves the log entry relative to the sequence of the item at index 1, so
                        ' the log order matches the active list reordering below.
                        Dim newSortOrder = Me.FullLog.MoveLogItem(sender.LogItem.ItemSequence, _ActiveItems.Items(1).LogItem.ItemSequence, True, _SilentMode)
                        ' A SequenceBase of 0 is treated as a failed move, and Exit Select also
                        ' skips the Go press.
                        If newSortOrder.SequenceBase = 0 Then Exit Select
                        sender.LogItem.ItemSequence = newSortOrder
                        Try
                            _ActiveItems.MoveItem(idx, 1)
                        Catch ex As Exception
                            'ignore, probably were out of sync anyway
                        End Try
                    End If
                End If

                ' Reached when no move was needed as well as after a successful one.
                Await Me.GoPressedAsync(ev.Reason)

            Case QaeBaseItem.StateChangeEventArgs.ChangeTypeEnum.StartedLevelChanged
                ' Only the change to FullyStarted is acted on; every other started level is
                ' ignored.
                If sender.HasStarted <> QaeItemHasStartedEnum.FullyStarted Then Exit Select

                ' If this Media Engine is controlling then save it's QAE state
                If Me.FullLog IsNot Nothing AndAlso Me._OnAirControl IsNot Nothing Then
                    ' Only the controlling engine writes start times back to the log.
                    If Me._OnAirControl.IsController Then
                        With sender
                            ' Not awaited, so the handler continues before the start time is
                            ' saved.
                            Me.FullLog.SetItemStartTimeAsync(.LogItem.Reference, .StartDateTimeUtc)
                        End With
                    End If
                End If

                ' An item whose secondary plays first also refreshes the now-playing data and
                ' every log timing part.
                If sender.SecondaryPlayFirst Then
                    UpdateNowPlayingInformationAsync(True, False)
                    Me.RequestUpdateLogItemTiming(New UpdateLogItemTimingParamsStruct(True, True, True), True)
                End If
                ' Interlocked keeps the counter correct if increments overlap.
                Interlocked.Increment(Me._ItemsStartedCount)

            Case QaeBaseItem.StateChangeEventArgs.ChangeTypeEnum.PositionChanged
                ' Position updates from any item other than the head are ignored.
                If sender IsNot _ActiveItems.Items.FirstOrDefault() Then Exit Select
                UpdateQaeStateMainItemTiming(sender)

            Case QaeBaseItem.StateChangeEventArgs.ChangeTypeEnum.SecondaryPositionChanged
                ' Secondary position drives the main timing only while the head item is still
                ' waiting for its secondary.
                If (sender IsNot _ActiveItems.Items.FirstOrDefault()) OrElse (sender.HasStarted <> QaeItemHasStartedEnum.WaitingForSecondary) Then Exit Select
                UpdateQaeStateMainItemTiming(sender)

            Case QaeBaseItem.StateChangeEventArgs.ChangeTypeEnum.PreCueNext
                ' Cue requests are ignored when there is no state or the engine is stopped.
                If Me.QaeState Is Nothing OrElse Me.QaeState.Mode = DbCoreShared.QaeModeEnum.Stopped Then Exit Select
                sender.IsNextItemPreCued = True
                ' The count means items wanted ahead of the current one. If the setting is 3, then
                ' 4 items are needed, and having 3 triggers a reload. A possibly short current
                ' item lowers this to 1, so 2 items are enough.
                Dim numRequiredItems = _Log.StationSettings.Qae.GetMaxNumberActiveItemsAhead
                If e.CurrentItemMayBeShort Then numRequiredItems = 1
                ___BRDebug.Append($"ActiveEvent_PreCueNextItem - minNeededQaeItemCount:{numRequiredItems}", DebugMode.Maximum, DebugIndent.None)
                ' In SegEditMode no reload is ever requested; the code only checks cueing, and
                ' passes SegEditMode so that the check applies to the Manual Item.
                If Me.SegEditMode = False And Me._ActiveItems.ItemsCount() < (numRequiredItems + 1) Then
                    ___BRDebug.Append($"Running low on ActiveItems, setting UpdateActiveItemsRequested=True", DebugMode.Normal, DebugIndent.None)
                    RequestUpdateActiveItems(False)
                Else
                    ' Even if we have enough ActiveItems, if we are in 
                    '  SegEditMode then the Manual Item may be Un-Mixed
                    '  and uncued, so check that the ActiveItems are properly cued 
                    RequestCheckEnoughMediaItemsFullyCued(Me.SegEditMode)
                End If

            Case QaeBaseItem.StateChangeEventArgs.ChangeTypeEnum.CueNext
                If Me.QaeState Is Nothing OrElse Me.QaeState.Mode = DbCoreShared.QaeModeEnum.Stopped Then Exit Select
                sender.IsNextItemPreCued = True
                ' Cueing implies pre-cueing, so both flags are set.
                sender.IsNextItemCued = True
                Dim numRequiredItems = _Log.StationSettings.Qae.GetMaxNumberActiveItemsAhead()
                If e.CurrentItemMayBeShort Then numRequiredItems = 1
                ___BRDebug.Append($"ActiveEvent_CueNextItem - minNeededQaeItemCount:{numRequiredItems}", DebugMode.Maximum, DebugIndent.None)
                ' Same sizing as PreCueNext, but the cueing check here always passes True.
                If Me.SegEditMode = False And Me._ActiveItems.ItemsCount() < (numRequiredItems + 1) Then
                    ___BRDebug.Append($"Running low on ActiveItems, setting UpdateActiveItemsRequested=True", DebugMode.Normal, DebugIndent.None)
                    RequestUpdateActiveItems(False)
                Else
                    ' Even if we have enough ActiveItems, the Manual Item may be Un-Mixed
                    '  and uncued, so check that the ActiveItems are properly cued 
                    Me.RequestCheckEnoughMediaItemsFullyCued(True)
                End If

            Case QaeBaseItem.StateChangeEventArgs.ChangeTypeEnum.StartNext
                ' Set before the head check, so a non-head item still records that its start-next
                ' point was reached.
                sender.IsNextItemStarted = True

                If sender IsNot Me._ActiveItems.Items.FirstOrDefault() Then Exit Select
                Dim StartThisItem = True
                With sender
                    ' In Automatic mode an unchained item stops the run of starts; in any other
                    ' mode, or for a chained item, the next item is started.
                    If Me._QaeState.Mode = DbCoreShared.QaeModeEnum.Automatic And .LogItem.ChainType = LogItemChainTypeEnum.None Then
                        StartThisItem = False
                    End If

                End With

                If StartThisItem Then Me.RequestStartNextItem()

            Case QaeBaseItem.StateChangeEventArgs.ChangeTypeEnum.Completed
                ' Queues the item to be marked done before listeners hear it completed.
                AddToMarkItemsDoneList(sender)

                RaiseEvent ItemCompletedEvent(Me, New QaeItemEventArgs(sender))

            Case QaeBaseItem.StateChangeEventArgs.ChangeTypeEnum.SecondaryStarted
                ' If this Media Engine is controlling then save it's QAE state
                If Me.FullLog IsNot Nothing AndAlso Me._OnAirControl IsNot Nothing Then
                    If Me._OnAirControl.IsController Then
                        ' Records the secondary's own start time against its own log entry, under
                        ' the same controller rule as primary starts.
                        With sender.SecondaryQaeItem
                            If Me.FullLog IsNot Nothing AndAlso .LogItem IsNot Nothing Then
                                Me.FullLog.SetItemStartTimeAsync(.LogItem.Reference, .StartDateTimeUtc)
                            End If
                        End With
                    End If
                End If
                ' Secondary starts are counted in the same counter as primary starts.
                Interlocked.Increment(Me._ItemsStartedCount)

            Case QaeBaseItem.StateChangeEventArgs.ChangeTypeEnum.SecondaryCompleted
                ' Relies on SecondaryCompleted carrying a StateChangeSuccessEventArgs for the
                ' Success flag.
                Dim ev As QaeBaseItem.StateChangeSuccessEventArgs = e
                ___BRDebug.Append($"QaeCurrentItem_SecondaryCompleted successfully:{ev.Success.ToString}", DebugMode.Maximum, DebugIndent.None)

                ' Disconnect Secondary Item from Primary
                Dim SecondaryQaeItem = If(sender IsNot Nothing, sender.SecondaryQaeItem, Nothing)
                ' No secondary means nothing to detach or mark.
                If SecondaryQaeItem Is Nothing Then Exit Select

                ' Detached before the on-air check, so even a secondary that never played is
                ' released from its primary.
                sender.SecondaryQaeItem = Nothing

                ' If the Secondary never played then exit
                If SecondaryQaeItem.HasEverBeenOnAir = False Then Exit Select

                ' If the Secondary played OK then MarkDone
                If ev.Success Then
                    ' Success marks the secondary done; failure instead sets its log playing state
                    ' to Stopped.
                    Me.AddToMarkItemsDoneList(SecondaryQaeItem)
                Else
                    ' Set secondary item playing state to off
                    Await Me.UpdateQaeItemPlayingStateAsync(SecondaryQaeItem, LogItemPlayingStateEnum.Stopped, False).ConfigureAwait(False)
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Start the next item in the log
    ''' </summary>
    Private Async Function StartNextItemAsync() As Task
        ' Callers go through RequestStartNextItem; this method does the actual promotion.
        ___BRDebug.EnterMethod2(DebugMode.Normal, $"(StationId:{_StationId})")

        ' Set on entry, so it holds even when the method leaves early.
        Me._SignalNextItemStarted = True

        ' An empty list leaves nothing to promote.
        Dim CurrentItem = Me._ActiveItems.Items.FirstOrDefault
        If CurrentItem Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, $"(StationId:{_StationId}) No items found in ActiveItems")
            Exit Function
        End If
        ___BRDebug.Append($"(StationId:{_StationId}) CurrentItem:{CurrentItem.ToString}", DebugMode.Normal, DebugIndent.None)

        Dim currentIndex As Integer = 0
        ' The current item is always at index 0 and the item to start is at index 1.
        Dim itemIndex As Integer = currentIndex + 1

        ' Check if we need more items
        If itemIndex > Me._ActiveItems.ItemsCount - 1 Then

            ___BRDebug.Append($"(StationId:{_StationId}) Run out of logitems, requesting more", DebugMode.Normal, DebugIndent.None)
            ' Run out of QNXT Log Items so get more if we are not in SegEdit mode, (otherwise the QAE will terminate)

            If Me.SegEditMode = False Then
                ' Loads more items only outside SegEditMode. Cancelled and OK both fall through to
                ' the count recheck below.
                Select Case Await UpdateActiveItemsListFromDatabaseAsync(False)

                    ' NoMoreItems returns without changing to standby.
                    Case UpdateActiveItemsListResultEnum.NoMoreItems
                        ___BRDebug.ExitMethod2(DebugMode.Normal, $"(StationId:{_StationId}) No more items in QAE")
                        Exit Function

                    Case UpdateActiveItemsListResultEnum.Cancelled
                        ' Should not happen

                    Case UpdateActiveItemsListResultEnum.OK
                End Select
            End If
        End If

        ' Check that we managed to get another item
        If itemIndex > Me._ActiveItems.ItemsCount - 1 Then
            ' Out of automation in our list. Go to STANDBY Mode
            If Not Me.SegEditMode Then
                ___BRDebug.Append($"(StationId:{_StationId}) No items left in engine, changing to Standby (itemIndex:{itemIndex.ToString}, ActiveItemsCount:{_ActiveItems.ItemsCount})", DebugMode.Normal, DebugIndent.None)
                ' Outside SegEditMode an exhausted list always ends automation and sends a
                ' notification.
                ChangeToStandbyMode(IQae.ChangeModeReasonEnum.ListEnded, True)

                Dim params = Manager.GetNotificationParams(NotificationTypeEnum.AutomationEnded, {Log.StationInfo.StationName})
                DirectCast(_MyriadDatabase, MyriadDatabase).NotificationManager.TriggerNotificationAsync(NotificationTypeEnum.AutomationStopped, Log.StationInfo.FamilySettingsStationId, params)
            Else
                Try
                    ' In SegEditMode, standby happens only if the list is empty or its head has
                    ' completed. Any exception during this check also leads to standby.
                    If ActiveItems Is Nothing OrElse ActiveItems.ItemsCount = 0 OrElse ActiveItems.GetItem(0).IsCompleted Then
                        ___BRDebug.Append($"(StationId:{_StationId})  No items left in engine, changing to Standby (itemIndex:{itemIndex.ToString}, ActiveItemsCount:{_ActiveItems.ItemsCount})", DebugMode.Normal, DebugIndent.None)
                        ChangeToStandbyMode(IQae.ChangeModeReasonEnum.ListEnded, True)
                    End If
                Catch ex As Exception
                    ___BRDebug.Append($"(StationId:{_StationId})  No items left in engine, changing to Standby (itemIndex:{itemIndex.ToString}, ActiveItemsCount:{_ActiveItems.ItemsCount})", DebugMode.Normal, DebugIndent.None)
                    ChangeToStandbyMode(IQae.ChangeModeReasonEnum.ListEnded, True)
                End Try

            End If


            ' Both branches return here without promoting anything.
            ___BRDebug.ExitMethod2(DebugMode.Normal, $"(StationId:{_StationId}) No more items in QAE")
            Exit Function
        End If


        ' Start This Item
        ' ===============

        Dim QAECurrentItem As QaeBaseItem = Me._ActiveItems.Items(itemIndex)
        ___BRDebug.Append($"(StationId:{_StationId}) QAENextItem Ref: {QAECurrentItem.ToString}", DebugMode.Normal, DebugIndent.None)

        Dim InfoArgs As New QaeItemEventArgs(QAECurrentItem)
        ' Listeners may set Cancel. This is checked before anything is removed, so cancelling
        ' leaves the current item at the head.
        RaiseEvent PreviewActiveItemPromotedEvent(Me, InfoArgs)

        If InfoArgs.Cancel Then
            GoTo ExitPoint
        End If

        ' A completed current item is queued done and removed. An unfinished one is removed and
        ' kept among the completed items instead.
        If CurrentItem.IsCompleted Then

            Me.AddToMarkItemsDoneList(CurrentItem)
            Me.RemoveItemFromActiveItems(CurrentItem)
        Else

            Me.RemoveItemFromActiveItems(CurrentItem)
            Me.AddItemToCompletedItems(CurrentItem)
        End If

        Dim SecondaryQae As QaeBaseItem = CurrentItem.SecondaryQaeItem
        If SecondaryQae IsNot Nothing AndAlso SecondaryQae.HasEverBeenOnAir Then
            ' An on-air secondary with any nonzero started level is marked done. Otherwise its
            ' playing state is set to Stopped without awaiting.
            If SecondaryQae.HasStarted <> 0 Then
                ' Secondary has been playing so just mark as done
                Me.AddToMarkItemsDoneList(SecondaryQae)
            Else
                ' Secondary never started so set state off
                UpdateQaeItemPlayingStateAsync(SecondaryQae, LogItemPlayingStateEnum.Stopped, False).ConfigureAwait(False)
            End If

        End If

        Dim newCurrentItem As QaeBaseItem = QAECurrentItem

        ' The main item is set before playback starts, so the state already points at the new item
        ' while PlayAsync runs.
        SetQaeStateMainItem(QAECurrentItem)
        Dim StartNewResult = Await newCurrentItem.PlayAsync()

        If StartNewResult = QaeBaseItem.CueResultEnum.Success Then
            ' Success => Audio should be playing, so update QAE State (Automation Mode)

            ___BRDebug.Append($"(StationId:{_StationId}) Started new 'current' item playing", DebugMode.Normal, DebugIndent.None)
            ' The playing state becomes PlayingAutomated only when PlayAsync reports Success;
            ' failure is only logged.
            Await UpdateQaeItemPlayingStateAsync(QAECurrentItem, LogItemPlayingStateEnum.PlayingAutomated, True).ConfigureAwait(False)

        Else
            ' Failure => Audio NOT started
            ___BRDebug.Append($"(StationId:{_StationId}) Failed to start the new 'current' item playing", DebugMode.Normal, DebugIndent.None)
        End If

        ' Set STime = Now for Item playing
        Dim IsCurrentItemPlaying As Boolean = newCurrentItem.HasStarted = QaeItemHasStartedEnum.FullyStarted
        ' Log timing is recalculated only when at least one second remains. The pending timing
        ' request flag is cleared either way.
        If newCurrentItem.EffectiveRemainingTime >= TimeSpan.FromSeconds(1) Then
            UpdateLogItemTimingAsync(New UpdateLogItemTimingParamsStruct(False, IsCurrentItemPlaying, True), True)
        End If
        Me._UpdateLogItemTimingRequested = False

        ' Update new NowPlaying so that tracks etc behave as expected

        Dim updateNowPlaying As Boolean = False

        If newCurrentItem.LogItem IsNot Nothing Then
            ' An unchained item with a chain type in Automatic mode always updates now-playing.
            ' Otherwise every item except a command item follows its item type's CanSendToOcp
            ' setting.
            If newCurrentItem.HasChainType = True And newCurrentItem.LogItem.ChainType = LogItemChainTypeEnum.None And Me._QaeState.Mode = DbCoreShared.QaeModeEnum.Automatic Then
                updateNowPlaying = True
            ElseIf newCurrentItem.QaeType <> QaeBaseItem.QaeItemTypeEnum.CommandItem Then
                updateNowPlaying = Me._Log.StationSettings.GetMyriadItemTypeDetails(newCurrentItem.LogItem.ItemType).CanSendToOcp
            End If
        End If

        If updateNowPlaying Then
            UpdateNowPlayingInformationAsync(True, False)
        End If

        ' The fallback list is sent only when at least five seconds remain on the new item.
        If newCurrentItem.EffectiveRemainingTime >= TimeSpan.FromSeconds(5) Then
            SendFallbackListToEngineAsync()
        End If

        newCurrentItem = Nothing

        ' Event
        RaiseEvent ActiveItemPromotedEvent(Me, InfoArgs)

' A cancelled promotion jumps here, skipping ActiveItemPromotedEvent.
ExitPoint:
        ___BRDebug.ExitMethod2(DebugMode.Normal, $"(StationId:{_StationId}) ")
    End Function

End Class
