Imports System.Threading
Imports System.Threading.Tasks
Imports GaldeLio.Common5
Imports GaldeLio.HardwareServiceCore5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.Multimedia5

Partial Public Class QnxtAudioEngine
    Inherits QaeBase
    Implements GaldeLio.MyriadDatabaseCore5.IQae


    ''' <summary>
    ''' Takes the current position within the db log and reads the next Myriad Log Items from the Myriad Log 
    ''' and then makes sure the qae is in sync with any changes in the log.
    ''' </summary>
    ''' <remarks>Myriad transitions should have been removed from the list. 
    ''' Setting this.UpdateActiveItemsRequested  means that there may be changes to the active items list before it is next accessed
    ''' as this routine is called on every hour swap</remarks>
    Private Async Function UpdateActiveItemsListFromDatabaseAsync(autoChosenItemsMayHaveChanged As Boolean) As Task(Of UpdateActiveItemsListResultEnum)

        ___BRDebug.EnterMethod2(DebugMode.Maximum, $"StationId:{Me._StationId}")

        ' NOTE:  We may be doing an update of all of the Myriad Sections asynchronously
        Me._UpdateActiveItemsRequested = Nothing  ' Indicates it has been requested and done
        ' Both request flags are cleared before any early return, so a pass that fails or finds
        ' the update already running still counts as having handled the request.
        Me._UpdateActiveItemsRequestLogHasChanged = Nothing

        ' This is checked before the semaphore is taken, so returning here owes no Release.
        If Me._QaeState Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Maximum, $"StationId:{Me._StationId}: No QAEState Object")

            Return UpdateActiveItemsListResultEnum.FatallyFailed
        End If


        ' NOTE: this object is shared and so the update of it's items must be protected by a semaphore 
        If Not Await Me.IsUpdatingActiveItemsFromDbSemaphore.WaitAsync(100) Then
            ' We just wont get a chance now as already doing it - so WILL HAVE A SECOND CHANCE IN A SECOND OR SO
            ___BRDebug.ExitMethod2(DebugMode.Maximum, $"StationId:{Me._StationId}: No QAEState Object")

            ' This returns before the Try, so the Finally does not release a semaphore this call
            ' never acquired.
            Return UpdateActiveItemsListResultEnum.AlreadyRunning
        End If

        ' Every return from here on goes through the Finally, which releases the semaphore.
        Try

            ' *************************************************
            ' step 1 - read what is planned for the Next Item
            ' could (exceptionally) become null during these processes - if any problems in scheduling in the past
            Dim readFromLogItemSequence As LogItemSequence = Me._QaeState.MainItemSequence

            ' A SequenceBase of 0 means the state holds no log position to read from.
            If readFromLogItemSequence.SequenceBase = 0 Then
                ___BRDebug.ExitMethod2(DebugMode.Maximum, $"StationId:{Me._StationId}: Nothing in qaeState to check for what should be in engine")

                Return UpdateActiveItemsListResultEnum.FatallyFailed
            End If


            ' The read starts from the item named by Reference. If that lookup returns no
            ' SequenceBase, the state's own position is used instead.
            If readFromLogItemSequence.Reference > 0 Then
                Dim priorLiShouldHaveReference = readFromLogItemSequence.Reference
                Dim priorLiShouldBe = Me._Log.ReadItemSequence(priorLiShouldHaveReference)

                If priorLiShouldBe.SequenceBase > 0 Then
                    ' we have the prior LogItem - so start from that
                    readFromLogItemSequence = priorLiShouldBe
                End If

            End If

            If Me._MediaEngine Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.Maximum, $"StationId:{Me._StationId}: failed - No media engine object")

                Return UpdateActiveItemsListResultEnum.FatallyFailed
            End If

            If Me._MediaEngine.MediaPlayers Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.Maximum, $"StationId:{Me._StationId}: failed - No player objects")

                Return UpdateActiveItemsListResultEnum.FatallyFailed
            End If

            'just read once into the future because everything will be Cued together
            'they won't need to update themselves for ~ 1 hour

            Dim myriadSubTypesToExclude As Long() = New Long() {GaldeLio.MyriadMediaEngineCore5.MyriadItemTypes.Section,
                                                            GaldeLio.MyriadMediaEngineCore5.MyriadItemTypes.Timing,
                                                            GaldeLio.MyriadMediaEngineCore5.MyriadItemTypes.TimingEntry,
                                                            GaldeLio.MyriadMediaEngineCore5.MyriadItemTypes.TimingExit,
                                                            GaldeLio.MyriadMediaEngineCore5.MyriadItemTypes.AsRunMarker}

            ' With the five types above, this renders as "([ItemType]<>a AND [ItemType]<>b AND ...
            ' AND [ItemType]<>e)", where a to e are each type's numeric value.
            Dim myriadSubTypeExclusionList As String = "(" &
                                           "[ItemType]<>" & String.Join(" AND [ItemType]<>", myriadSubTypesToExclude) &
                                       ")"

            ' Myriad control items are always included whatever their status. Other types are
            ' included only if not excluded and their ItemStatus is Good (2).
            Dim Includ As String = $"(([ItemType]={CInt(GaldeLio.MyriadMediaEngineCore5.MyriadItemTypes.Myriad)}) OR ({myriadSubTypeExclusionList} AND [ItemStatus]={CInt(LogItemStatusEnum.Good)}))"

            'by backhours, there should be no more than 5 complete items, so read only two hour ahead but not backwards ...

            Dim thisDb As GaldeLio.MyriadDatabaseCore5.MyriadDatabase = Me._MyriadDatabase

            'this needs to read Myriad sub items, expect the particular ones that can be additional to the active item list
            'Items of type Myriad control the syncronisation, and automatically positions themselves as the next active items 

            Dim numberItemsToRequest As Integer = (Me._Log.StationSettings.Qae.GetMaxNumberActiveItemsAhead * 2) + 1


            ' This list accumulates kept items across every read pass. Its count against
            ' numberItemsToRequest decides when reading stops. For example, a max of 5 items ahead
            ' gives a target of 11.
            Dim newSortedListItemsThisPass As LogItems = New LogItems

            ___BRDebug.Append("requesting " & numberItemsToRequest & " items for QAE from " & readFromLogItemSequence.ToString, DebugMode.Maximum, DebugIndent.None)

            Dim itemsReadFromScheduledLog = Me._Log.ReadItems(readFromLogItemSequence,
                                                 numberItemsToRequest,
                                                 LogItem.AdditionalInfoEnum.MediaItems,
                                                 Includ,
                                                 True)

            'make sure queued items in the database have not changed

            If itemsReadFromScheduledLog Is Nothing Then
                ' failed to read any items at all - this could be due to no items, database not connected.
                Me.HasDatabaseConnectionIssue = True

                ___BRDebug.ExitMethod2(DebugMode.Maximum, $"StationId:{Me._StationId}: failed to even try to read items from the Scheduled Log")

                Return UpdateActiveItemsListResultEnum.FatallyFailed

            Else
                ' Any non-null result, even an empty one, clears the connection issue flag.
                Me.HasDatabaseConnectionIssue = False
            End If

            ' The state is checked again after the read, because the mode may have switched to
            ' Standby while the read ran.
            If Me._QaeState Is Nothing OrElse Me._QaeState.Mode = DbCoreShared.QaeModeEnum.Standby Then
                ' We were cancelled out of 
                ___BRDebug.ExitMethod2(DebugMode.Maximum, $"StationId:{Me._StationId}: mode has changed to standby")

                Return UpdateActiveItemsListResultEnum.FatallyFailed
            End If

            ' With nothing read, the loop is skipped and the list stays empty. This leads to the
            ' emergency scheduling check below.
            If itemsReadFromScheduledLog IsNot Nothing AndAlso itemsReadFromScheduledLog.Count > 0 Then
                ___BRDebug.Append($"Received {itemsReadFromScheduledLog.Count} items read from the Scheduled Log, first item is '{itemsReadFromScheduledLog(0).ToString}'", DebugMode.Maximum, DebugIndent.None)

                ' The scan for the first Myriad item, and any AutoSchedule it triggers, happens
                ' only once the engine has finished starting.
                If Not Me._QaeState.IsStarting Then
                    ' don't forget - Myriad Transitions and AdvertTriggers wont have MediaItems - important for prefetch

                    ' ** PREPARE FOR LOOP
                    Dim itemsUpperBound As Integer = itemsReadFromScheduledLog.Count - 1
                    Dim itemsLowerBound As Integer = 0

                    For ixItem As Integer = itemsLowerBound To itemsUpperBound

                        Dim myriadItem As LogItem = itemsReadFromScheduledLog.Item(ixItem)

                        ' Only the first Myriad item in the read is examined. The Exit For below
                        ' ends the scan whether or not scheduling ran.
                        If myriadItem.EffectiveItemType = MyriadItemTypes.Myriad Then

                            ' Delay the firing of AutoSchedule when one is happening seconds after the last one
                            ' shouldn't ever happen, but can happen if system time gets messed up 
                            '(we get the list, then time changes, then AutoSchedule is fired multiple times )
                            Dim acceptableThreshold As DateTime = LogItemSequence.GetUtcDateTimeFromSequenceBase(readFromLogItemSequence.SequenceBase).AddHours(1)

                            ' The threshold is the time of the read start's SequenceBase plus one
                            ' hour. A first Myriad item referencing a later time means the main
                            ' log needs scheduling beyond it.
                            Dim needsMainLog As Boolean = myriadItem.ReferenceDateTimeUtc > acceptableThreshold

                            ' This is true whenever the operator flag is absent and advert
                            ' scheduling or import is enabled, independent of the time check
                            ' above.
                            Dim needsAdLog As Boolean = (Not (myriadItem.ItemFlags And LogItemFlagsEnum._NoAdFixFixedByOperator) = LogItemFlagsEnum._NoAdFixFixedByOperator) AndAlso Me._Log.StationSettings.IsAdvertScheduleOrImportEnabled

                            ' An AutoScheduleHoursAhead of -1 turns off automatic scheduling from
                            ' this method, both here and in the end-of-log check further down.
                            If (needsMainLog OrElse needsAdLog) AndAlso Not Me._Log.StationSettings.Scheduling.AutoScheduleHoursAhead = -1 Then
                                ' We know there is a trigger beyond the station period - so schedule the next log
                                ' NOTE: This means we always try to find a log OUTSIDE the original time period.
                                ' The prior one will not usually exist - so this should be harmless (unless it already partially exists)
                                ' but means autoscheduling should be fired if we roll around the schedule and past a timing entry which points forwards

                                Dim scheduler As New GaldeLio.MyriadDatabaseCore5.AutoSchedule(Me._MyriadDatabase, Me._StationId)
                                ' Start and end are both the hour after the QaeState current hour,
                                ' so a single hour is scheduled.
                                Dim autoScheduleParams As AutoSchedule.AutoScheduleParams = New AutoSchedule.AutoScheduleParams(Me, Me._QaeState.CurrentHourDateTimeUtc.AddHours(1), Me._QaeState.CurrentHourDateTimeUtc.AddHours(1), AutoSchedule.AutoScheduleParams.ReasonEnum.Request, Me._QaeState, Nothing)

                                ' This call passes the engine's own silent mode. The end-of-log
                                ' call further down always forces silent mode.
                                autoScheduleParams.SilentMode = Me._SilentMode
                                autoScheduleParams.EmergencySchedule = True
                                autoScheduleParams.AppCallback = Me.AppCallback

                                scheduler.SetParamsFromDefaultSchedulePreset(autoScheduleParams, True)

                                ' These overrides come after SetParamsFromDefaultSchedulePreset,
                                ' so they win over the preset. When only the adverts are needed,
                                ' every main-log source is turned off.
                                If Not needsMainLog Then
                                    autoScheduleParams.TryCopyFromParent = False
                                    autoScheduleParams.TryLogImport = False
                                    autoScheduleParams.TryMyriadSchedule = False
                                    autoScheduleParams.ScheduleMainLog = False
                                End If

                                If needsAdLog Then
                                    autoScheduleParams.ForceAdvertMerge = True
                                End If

                                ___BRDebug.Append($"Calling AutoSchedule for needMainLog:{needsMainLog}, needAdLog:{needsAdLog}", DebugMode.Normal, DebugIndent.None)

                                Dim autoScheduleResult = Await scheduler.AutoScheduleAsync(autoScheduleParams)

                                If autoScheduleResult.SchedulingResult Then
                                    ' presumably we now have a schedule - we may need to reload items
                                    Dim newListItems = Me._Log.ReadItems(readFromLogItemSequence,
                                                                         numberItemsToRequest,
                                                                         LogItem.AdditionalInfoEnum.MediaItems,
                                                                         Includ,
                                                                         Me._SilentMode
                                                                         )

                                    ' A null or empty re-read gives False here, so the list read
                                    ' before scheduling is kept.
                                    If newListItems?.Count > 0 Then
                                        itemsReadFromScheduledLog = newListItems
                                    End If

                                End If

                            End If

                            ' only the first Myriad item is checked
                            Exit For
                        End If

                    Next ' ixItem

                    ' Maybe we should check that the last log item is of type SECTION - otherwise check back further ?
                End If

                ' One Random is shared by the whole pass, so related-item choices across all items
                ' draw from a single sequence.
                Dim mediaRandom As New Random()

                Do
                    ' This is captured before the filter below removes anything, so the next read
                    ' continues after the last item read, not the last item kept. LastOrDefault is
                    ' never empty here: the first pass needs Count > 0 and later passes exit on an
                    ' empty read.
                    Dim lastScreenSequence As LogItemSequence = itemsReadFromScheduledLog.LastOrDefault.ItemSequence

                    ' assume we have the media item - should be the case as we read ahead last hour, merged in latest and re-read over items already in there
                    ' remove cues that have any problem with their media item
                    For Each checkItem As LogItem In itemsReadFromScheduledLog.ToList

                        ' see if one of the items already in the list has a mediaitem we can populate from
                        Dim existingCl As QaeBaseItem = (From ci In Me._ActiveItems.Items Where ci.IsAudioItem AndAlso ci.LogItem.MediaId = checkItem.MediaId).FirstOrDefault

                        ' leave the item matching the first active item as it is
                        If Me._ActiveItems.Items.IndexOf(existingCl) <> 0 Then

                            ' This is also reached when existingCl is Nothing, because IndexOf
                            ' then gives -1. Only an item sharing its MediaId with the first
                            ' active item skips these checks and is kept as read.
                            If MyriadMediaEngineCore5.MediaEngCoreShared.IsMyriadTypeMediaItem(checkItem.EffectiveItemType) Then

                                If checkItem.ItemType = MyriadItemTypes.AutoHook Then

                                    ' An AutoHook with no media first borrows the media of an
                                    ' active item with the same MediaId, but only when that active
                                    ' item is a MediaItem.
                                    If checkItem.MediaItem Is Nothing AndAlso checkItem.MediaList Is Nothing Then

                                        ' first attempt to populate the media item
                                        If existingCl IsNot Nothing AndAlso existingCl.QaeType = QaeBaseItem.QaeItemTypeEnum.MediaItem Then
                                            checkItem.MediaId = existingCl.LogItem.MediaId
                                            checkItem.MediaItem = existingCl.LogItem.MediaItem
                                            checkItem.MediaList = existingCl.LogItem.MediaList
                                        End If

                                    End If

                                    ' see if we have a populated Auto-hook item we can use to populate the autohook item
                                    If checkItem.MediaItem Is Nothing AndAlso checkItem.MediaList Is Nothing AndAlso Not Me._Log.PopulateAutoHookLogItem(checkItem, Me.SilentMode) Then
                                        ' we can't schedule an Auto-Hook item at all unless the previous audio item is populated
                                        ___BRDebug.Append($"Skipping AutoHook item '{checkItem.ToString}' as not populated", DebugMode.Maximum, DebugIndent.None)

                                        ' Continue For keeps the MediaId checks below from running
                                        ' on an item that has already been removed.
                                        itemsReadFromScheduledLog.Remove(checkItem)

                                        Continue For
                                    End If

                                End If

                                ' Items with a MediaId of 0 or less are kept without any media
                                ' checks.
                                If checkItem.MediaId > 0 Then
                                    ' must exist in our database, otherwise how would we have a primary relationship to it
                                    ' so no need to actually look it up from the database

                                    If checkItem.MediaItem Is Nothing AndAlso checkItem.MediaList Is Nothing Then
                                        ' cant schedule without a media item
                                        ___BRDebug.Append($"Skipping item '{checkItem.ToString}' as no media item", DebugMode.Maximum, DebugIndent.None)

                                        itemsReadFromScheduledLog.Remove(checkItem)
                                    ElseIf checkItem.MediaItem IsNot Nothing Then

                                        ' This flattens the item and its related items for the
                                        ' item's estimated start time, using the shared Random.
                                        Dim newQaeDefaultMediaItem = checkItem.MediaItem.GetSelfAndRelatedAsFlattened(mediaRandom, checkItem.EstimatedStartDateTimeUtc)

                                        If newQaeDefaultMediaItem Is Nothing Then
                                            ' cant schedule without a media item actually in the database
                                            ___BRDebug.Append($"Skipping item '{checkItem.ToString}' as could not resolve media item", DebugMode.Maximum, DebugIndent.None)

                                            itemsReadFromScheduledLog.Remove(checkItem)
                                        Else

                                            ' at least one item must have a name to avoid removing it

                                            If (From i As MediaItem In newQaeDefaultMediaItem Where i.HasLength AndAlso (Not i.ContentExists = MediaItem.ContentExistsEnum.DoesNotExist Or i.LocalContentExists = MediaItem.ContentExistsEnum.NameHasCuts)).ToList.Count = 0 Then
                                                ' The item is removed unless at least one flattened
                                                ' item has length, and either its content is not
                                                ' known to be missing or its local content is
                                                ' NameHasCuts.
                                                ___BRDebug.Append($"Skipping item '{checkItem.ToString}' as no media item could be resolved ", DebugMode.Maximum, DebugIndent.None)
                                                itemsReadFromScheduledLog.Remove(checkItem)
                                            End If

                                        End If

                                    End If

                                End If

                            ElseIf checkItem.EffectiveItemType = MyriadMediaEngineCore5.MyriadItemTypes.Myriad Then
                                ' Transition - no media item for now

                            ElseIf checkItem.EffectiveItemType = MyriadMediaEngineCore5.MyriadItemTypes.AdvertTrigger Then
                                ' Transition - no media item for now

                            ElseIf checkItem.EffectiveItemType = MyriadMediaEngineCore5.MyriadItemTypes.MyriadPlugin Then
                                ' Transition - no media item for now

                                ' just in case of upgrading and remaining in flush mode because of null items
                            ElseIf checkItem.EffectiveItemType = MyriadMediaEngineCore5.MyriadItemTypes.AsRunMarker Then
                                ' Transition - no media item for now

                                ' NOTE: maybe should add before SECTION, at least - maybe even BACKTIME to appear rather than go in the back
                            ElseIf checkItem.EffectiveItemType = MyriadMediaEngineCore5.MyriadItemTypes.TimeSignal Then
                                ' TimeSignal - no media item

                            ElseIf (checkItem.EffectiveItemType = MyriadMediaEngineCore5.MyriadItemTypes.DirectorySplit OrElse checkItem.EffectiveItemType = MyriadMediaEngineCore5.MyriadItemTypes.Interruption) AndAlso (Me._SplitManagerConnection Is Nothing OrElse Not Me._SplitManagerConnection.IsConnected) Then
                                ' remove split items (only display on GUI) - but not if we are connected
                                ___BRDebug.Append($"Skipping split item '{checkItem.ToString}' as not connected to Myriad Network", DebugMode.Maximum, DebugIndent.None)
                                ' Split and interruption items are kept only while the split
                                ' manager connection exists and is connected.
                                itemsReadFromScheduledLog.Remove(checkItem)

                            ElseIf checkItem.EffectiveItemType = MyriadMediaEngineCore5.MyriadItemTypes.Script Then
                                ' lets not process scripts from the qae just as yet
                                ___BRDebug.Append($"Skipping script item '{checkItem.ToString}'", DebugMode.Maximum, DebugIndent.None)
                                ' Script items are always dropped from the queue.
                                itemsReadFromScheduledLog.Remove(checkItem)

                            End If

                        End If

                    Next ' checkItem

                    ' This caps the total at the target. For example, with a target of 11, 8
                    ' already kept and 5 new, only 3 are taken.
                    If newSortedListItemsThisPass.Count + itemsReadFromScheduledLog.Count > numberItemsToRequest Then
                        ' shouldn't happen, but during tests we caused it when stuff was messed up in the Log
                        Dim remainingIndexes As Integer = numberItemsToRequest - newSortedListItemsThisPass.Count
                        If remainingIndexes > 0 Then
                            If remainingIndexes <= itemsReadFromScheduledLog.Count Then
                                newSortedListItemsThisPass.AddItems(itemsReadFromScheduledLog.Take(remainingIndexes))
                            Else
                                newSortedListItemsThisPass.AddItems(itemsReadFromScheduledLog)
                            End If
                        End If
                    Else
                        newSortedListItemsThisPass.AddItems(itemsReadFromScheduledLog)
                    End If

                    ' Leaving here skips the next read. The Loop Until repeats the same check for
                    ' passes that reach the bottom.
                    If newSortedListItemsThisPass.Count >= numberItemsToRequest Then
                        ' we've finished
                        Exit Do
                    End If

                    Dim nextIxToRead As LogItemSequence = Me._Log.ReadNextItemSequence(lastScreenSequence)

                    ' A Reference of 0 means there is no item after the last one read, so the log
                    ' has run out.
                    If nextIxToRead.Reference = 0 Then
                        Exit Do
                    End If

                    Dim extraItemsToRead = ((numberItemsToRequest - newSortedListItemsThisPass.Count) * 2) + 1

                    ___BRDebug.Append($"Requesting additional {extraItemsToRead} items for QAE from {nextIxToRead.ToString}", DebugMode.Maximum, DebugIndent.None)

                    itemsReadFromScheduledLog = Me._Log.ReadItems(nextIxToRead,
                                                                  extraItemsToRead,
                                                                  LogItem.AdditionalInfoEnum.MediaItems,
                                                                  Includ,
                                                                  Me._SilentMode)

                    ' A null or empty read ends the loop with whatever has been gathered so far.
                    If itemsReadFromScheduledLog Is Nothing OrElse itemsReadFromScheduledLog.Count = 0 Then
                        Exit Do
                    End If

                    ___BRDebug.Append($"Received additional {itemsReadFromScheduledLog.Count} items read from the Scheduled Log, first item is '{itemsReadFromScheduledLog(0).ToString}'", DebugMode.Maximum, DebugIndent.None)

                    ' and until we have more than what we require
                    ' maybe there's a problem with the Log if we've gone this far out
                Loop Until newSortedListItemsThisPass.Count >= numberItemsToRequest

            End If

            ' looks like we need to schedule early to get this crash out of ending then catching up
            If Me._QaeState Is Nothing OrElse Me._QaeState.IsStarting OrElse newSortedListItemsThisPass IsNot Nothing AndAlso newSortedListItemsThisPass.Count >= numberItemsToRequest OrElse Me._Log.StationSettings.Scheduling.AutoScheduleHoursAhead = -1 Then
                ' no problem - either we are starting or there are enough items

            Else
                Dim nextHourUtc As DateTime = Me._QaeState.CurrentHourDateTimeUtc.AddHours(1)

                Dim needsEmergencySchedule As Boolean = True

                ' No emergency schedule is needed if any kept item already starts at or after the
                ' next hour.
                If newSortedListItemsThisPass IsNot Nothing AndAlso newSortedListItemsThisPass.Count > 0 AndAlso newSortedListItemsThisPass.Any(Function(li) li.EstimatedStartDateTimeUtc >= nextHourUtc) Then
                    ' the items already reach into the next hour
                    needsEmergencySchedule = False
                End If

                If needsEmergencySchedule Then
                    Dim scheduler As New AutoSchedule(Me._MyriadDatabase, Me._StationId)
                    Dim autoScheduleParams As AutoSchedule.AutoScheduleParams = New AutoSchedule.AutoScheduleParams(Me, nextHourUtc, nextHourUtc, AutoSchedule.AutoScheduleParams.ReasonEnum.Request, Me._QaeState, Nothing)

                    autoScheduleParams.SilentMode = True
                    autoScheduleParams.EmergencySchedule = True
                    autoScheduleParams.AppCallback = Me.AppCallback

                    scheduler.SetParamsFromDefaultSchedulePreset(autoScheduleParams, True)

                    ___BRDebug.Append("Calling AutoSchedule due to EmergencyEndOfLog", DebugMode.Normal, DebugIndent.None)

                    Dim autoScheduleResult = Await scheduler.AutoScheduleAsync(autoScheduleParams)

                    ' On success, the accumulated list is replaced by one fresh read from the
                    ' original start position. On failure, the shorter list already gathered is
                    ' kept.
                    If autoScheduleResult.SchedulingResult Then
                        ' presumably we now have a schedule - we may need to reload items
                        newSortedListItemsThisPass = Me._Log.ReadItems(readFromLogItemSequence, numberItemsToRequest, LogItem.AdditionalInfoEnum.MediaItems, Includ, Me._SilentMode)
                    End If
                End If

            End If

            ' An empty or null list after all reads and scheduling attempts leaves nothing to
            ' queue.
            If newSortedListItemsThisPass Is Nothing OrElse newSortedListItemsThisPass.Count <= 0 Then
                ' we can't do much without this

                ___BRDebug.ExitMethod2(DebugMode.Maximum, $"StationId:{Me._StationId}: failed to Cue any more Item, even after InstantTrack")

                Return UpdateActiveItemsListResultEnum.FatallyFailed

            Else
                ' **************************************
                ' set the Qae Mode on all Items accordingly
                ' ensure Qae Mode on Items is already set before we update active items list
                ' we should set this back in MyriadPlayoutDbCore ...

                Dim initialHourMode = Me._QaeState.Mode
                ' in this case we actually want to update only those in the actual items read in from scheduledLog
                ' we MUST update them all with a mode even if there's no Myriad control type item there
                ' ALTERNATIVELY we could get the main log to tell us what the correct mode is for a point in time  
                For Each newLi As LogItem In newSortedListItemsThisPass
                    ' The mode carries forward. Each Myriad item sets the mode for itself and
                    ' every following item until the next Myriad item. Items before the first
                    ' Myriad item get the QaeState mode.
                    If newLi.ItemType = MyriadItemTypes.Myriad Then
                        initialHourMode = newLi.Information(1)

                    Else
                        ' if we still have no clue choose what we will started with GROSS
                    End If
                    newLi.ParentSectionHourMode = initialHourMode
                Next
                ' **************************************
                ' step 2 - make sure the qae is in sync (incuding adding additional items after tranisitions) with any changes since we last read from the log
                ' ideally, needs access to media engine items to see if any with items in them were pulled out while in checks were happening

                Dim udResult As UpdateActiveItemsListResultEnum = Await Me.UpdateActiveItemsFromLogItemsAsync(newSortedListItemsThisPass, autoChosenItemsMayHaveChanged)

                ___BRDebug.ExitMethod2(DebugMode.Maximum, $"StationId:{Me._StationId}: result: " &
                              udResult.ToString)

                Return udResult
            End If

        Catch ex As Exception
            ' Any exception is reported and mapped to FatallyFailed. The Finally still releases
            ' the semaphore.
            ___BRDebug.ReportError($"while updating the Active Items list from the database", ex, True)

            ___BRDebug.ExitMethod2(DebugMode.Maximum, $"StationId:{Me._StationId}: Failed:")

            Return UpdateActiveItemsListResultEnum.FatallyFailed

        Finally
            ' This is reached only after WaitAsync succeeded, so each acquired slot is released
            ' exactly once, on every return path inside the Try, including exceptions.
            Me.IsUpdatingActiveItemsFromDbSemaphore.Release()
        End Try

    End Function


End Class
