' Reconciles the engine's list of active playout items with a fresh run of log items, slot by
' slot: each slot is kept, updated in place, replaced, or filled with a newly cued item.
' UpdateActiveItemsFromLogItemsAsync moves one pointer through the log items and a second index
' through the active list. It checks each log item by type, pairs a kept EndToEnd item with the
' next valid item as primary and secondary, and stops once the station's look-ahead limit is
' reached. Active items left beyond the last used slot are closed and removed. Afterwards it tops
' up fully cued items, re-arms the SQL change notification over the active range and, if anything
' changed, refreshes the fallback list and now-playing information.
Option Strict On
Option Explicit On
Option Infer Off

Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.MediaEngCoreShared
Imports GaldeLio.MyriadDatabaseCore5

Partial Public Class QnxtAudioEngine
    Inherits QaeBase
    Implements IQae

    ''' <summary>
    ''' Returns ActiveItemsChangedSomething only when an item was appended or replaced; in-place
    ''' updates of existing items alone give NoChangesRequired. autoChosenItemsMayHaveChanged is
    ''' consulted only for ImportedLogItem entries that don't match the current first slot.
    ''' </summary>
    Friend Async Function UpdateActiveItemsFromLogItemsAsync(logItems As LogItems, autoChosenItemsMayHaveChanged As Boolean) As Task(Of UpdateActiveItemsListResultEnum)

        Dim d As DebugMode = DebugMode.Maximum
        EnterMethod2(d, $"StationId:{_StationId}, autoChosenItemsMayHaveChanged: {autoChosenItemsMayHaveChanged.ToString}")

        ' Set only where an item is appended or replaced; it decides the fallback-list and
        ' now-playing refresh at the end and the return value.
        Dim _cuedOrChangedSomething As Boolean = False

        ' Index of the active slot the current log item is compared with. It advances only for log
        ' items that end up valid, so skipped, parked or failed log items don't use up a slot.
        Dim activeItemsUsed As Integer = 0

        ' A WaitingForGo item, or one whose LogItem.Reference is 0, in the first slot is left
        ' untouched and matching starts at slot 1; that slot still counts toward the look-ahead
        ' limit below.
        If _ActiveItems.ItemsCount > 0 Then
            If _ActiveItems.List(0).QaeType = QaeBaseItem.QaeItemTypeEnum.WaitingForGoItem OrElse _ActiveItems.List(0).LogItem.Reference = 0 Then
                activeItemsUsed = 1
            End If

        End If
        Dim s As String
        If logItems.Count > 0 Then
            s = $"{logItems.Count} logItems supplied, first is '{logItems(0).ToString}'"
        Else
            s = "no LogItems passed in!?"
        End If
        Append(s, DebugMode.Maximum, DebugIndent.None)

        Dim logItemsPtr As Integer = 0
        ' Holds an EndToEnd log item set aside until the next valid log item arrives, which
        ' becomes its primary and receives it as SecondaryQaeItem; it is cleared only once a later
        ' log item passes the first validity stage.
        Dim hookTimerItemMarker As LogItem = Nothing

        ' Number of visited slots holding a fully cued MediaItem, compared with
        ' MaxNumberFullyCuedActiveMediaItems when choosing a cue level.
        Dim activeItemsCuedFully As Integer = 0
        ' The loop exits once activeItemsUsed reaches this limit plus one, so a limit of 2 allows
        ' slots 0, 1 and 2 to be used.
        Dim maxNumberAllowedActiveItems As Integer = _Log.StationSettings.Qae.GetMaxNumberActiveItemsAhead
        ' Becomes True once a Silence split item in a visited slot is fully cued; later Silence
        ' items are then only part cued.
        Dim _criticalItemsPresetForSplit As Boolean = False

        Do While logItemsPtr <= logItems.Count - 1

            Dim newLogItem As LogItem = logItems(logItemsPtr)

            Dim secondaryLogItem As LogItem = Nothing
            ' The follower is needed for EndToEnd chaining and graphic-timer skipping; it stays
            ' Nothing on the last log item.
            If logItemsPtr < logItems.Count - 1 Then
                secondaryLogItem = logItems(logItemsPtr + 1)
            End If
            If newLogItem.ItemType = MyriadItemTypes.HookGraphicTimer Then
                ' With a limit of 1 and a graphic timer as the second log item, the limit becomes
                ' 2, so up to three slots can be used.
                If logItemsPtr = 1 And maxNumberAllowedActiveItems = 1 Then
                    'Allow 2 items in the Engine to allow Graphic to play during splitItem playing
                    maxNumberAllowedActiveItems += 1
                End If
                'Skip over any directly following graphic timers
                Do While secondaryLogItem IsNot Nothing AndAlso secondaryLogItem.ItemType = MyriadItemTypes.HookGraphicTimer
                    ' Advancing logItemsPtr here means the skipped timers never get a pass of
                    ' their own; after the loop newLogItem is the last timer in the run and
                    ' secondaryLogItem is whatever follows it.
                    logItemsPtr += 1
                    newLogItem = secondaryLogItem
                    secondaryLogItem = Nothing
                    If logItemsPtr < logItems.Count - 1 Then
                        secondaryLogItem = logItems(logItemsPtr + 1)
                    End If
                Loop
            End If

            Dim completeNewQaeItemGeneric As LogItem = newLogItem

            Dim currentItemIfAny As QaeBaseItem = Nothing
            ' Nothing once every existing slot has been used, which later turns this log item into
            ' an append.
            If activeItemsUsed < _ActiveItems.ItemsCount Then currentItemIfAny = _ActiveItems.List(activeItemsUsed)

            'Supress any Silence from cleared segments
            Dim validType As Boolean = True

            ' Decides whether the log item may take a slot. An invalid item is skipped without
            ' advancing activeItemsUsed, so the next log item is compared with the same slot.
            Select Case completeNewQaeItemGeneric.ItemType
                Case MyriadItemTypes.Silence
                    ' Silence is accepted only in SegEditMode or while a split manager connection
                    ' is live.
                    If SegEditMode OrElse (_SplitManagerConnection IsNot Nothing AndAlso _SplitManagerConnection.IsConnected) Then
                    Else
                        'Don't allow the cue orf Silence when not in UI
                        validType = False
                    End If

                Case MyriadItemTypes.MediaSegment
                    ' MediaSegment needs the same mode or connection and, in addition, a positive
                    ' Information(1) value.
                    If SegEditMode OrElse (_SplitManagerConnection IsNot Nothing AndAlso _SplitManagerConnection.IsConnected) Then
                        If completeNewQaeItemGeneric.Information(1) > 0 Then
                        Else
                            validType = False
                        End If
                    Else
                        validType = False
                    End If

                Case MyriadItemTypes.ImportedLogItem
                    'Bombay imported Items
                    If activeItemsUsed = 0 And currentItemIfAny IsNot Nothing AndAlso currentItemIfAny.LogItem.Reference = completeNewQaeItemGeneric.Reference Then
                        'See if current Playing segment is the same as the new root Item, 
                        'if it is copy the Reference details as the download may have adjusted these in Wbc
                        completeNewQaeItemGeneric.MediaId = currentItemIfAny.LogItem.MediaId
                        completeNewQaeItemGeneric.MediaItem = currentItemIfAny.LogItem.MediaItem
                        completeNewQaeItemGeneric.MediaList = currentItemIfAny.LogItem.MediaList

                    Else
                        ' When auto-chosen content is known not to have changed, media is taken
                        ' instead from the first active item that IsParentOf the log item, and
                        ' only if that item is a MediaItem.
                        If autoChosenItemsMayHaveChanged = False Then
                            'We have a situation when for instance Park and Play is enabled and parkContinue loop play has chnaged the displayed program in preveiw. disReguard the active program item
                            Dim currentItemIfAnyParentOfCurrent As QaeBaseItem = (From aItem In _ActiveItems.List Where aItem.IsParentOf(completeNewQaeItemGeneric)).FirstOrDefault
                            If currentItemIfAnyParentOfCurrent IsNot Nothing Then
                                If currentItemIfAnyParentOfCurrent.QaeType = QaeBaseItem.QaeItemTypeEnum.MediaItem Then
                                    completeNewQaeItemGeneric.MediaId = currentItemIfAnyParentOfCurrent.LogItem.MediaId
                                    completeNewQaeItemGeneric.MediaItem = currentItemIfAnyParentOfCurrent.LogItem.MediaItem
                                    completeNewQaeItemGeneric.MediaList = currentItemIfAnyParentOfCurrent.LogItem.MediaList
                                End If
                            End If
                        End If
                    End If

                    ' Population through _Log happens only when no media was copied above.
                    ' logItems(logItemsPtr) refers to the same log item as
                    ' completeNewQaeItemGeneric, so the check that follows sees the result.
                    If completeNewQaeItemGeneric.MediaItem Is Nothing AndAlso completeNewQaeItemGeneric.MediaList Is Nothing Then
                        _Log.PopulateAutoHookLogItem(logItems(logItemsPtr), SilentMode)
                    End If
                    ' An imported item that still has neither a MediaItem nor a MediaList after
                    ' population is dropped.
                    If completeNewQaeItemGeneric.MediaItem Is Nothing And completeNewQaeItemGeneric.MediaList Is Nothing Then
                        validType = False
                    End If

                Case Else
                    ' Media-type items with a MediaId of zero pass when the ItemReference test
                    ' succeeds. Otherwise they need a MediaId, a MediaItem with length, and
                    ' content not reported as missing.
                    If IsMyriadTypeMediaItem(completeNewQaeItemGeneric.ItemType) = True Then
                        If completeNewQaeItemGeneric.MediaId = 0 And (completeNewQaeItemGeneric.ItemReference > "") = True Then
                            'Is OK
                        Else
                            If completeNewQaeItemGeneric.MediaId = 0 OrElse completeNewQaeItemGeneric.MediaItem Is Nothing Then
                                validType = False

                            Else
                                If completeNewQaeItemGeneric.MediaItem.HasLength = False Or completeNewQaeItemGeneric.MediaItem.ContentExists = MediaItem.ContentExistsEnum.No Then
                                    validType = False
                                End If
                            End If
                        End If
                    End If

            End Select

            If validType = True Then

                ' EndToEnd survives only when a follower exists that has media with length, is not
                ' itself EndToEnd and can be swept over. Otherwise the item is downgraded to
                ' ItemToItemKeepCurve and jumps to update to be handled as an ordinary item.
                If completeNewQaeItemGeneric.ChainType = LogItemChainTypeEnum.EndToEnd Then
                    If secondaryLogItem IsNot Nothing Then
                        If (secondaryLogItem.MediaItem Is Nothing OrElse secondaryLogItem.MediaItem.HasLength = False) Or
                           secondaryLogItem.ChainType = LogItemChainTypeEnum.EndToEnd Or
                            Not IsMyriadTypeSweepableOver(secondaryLogItem.ItemType) Then
                            completeNewQaeItemGeneric.ChainType = LogItemChainTypeEnum.ItemToItemKeepCurve
                            GoTo update
                        End If
                    End If
                    'This code makes the actual chainType = EndToEnd, the LogItem ChainType is handled above, the code below uses the modified value
                    hookTimerItemMarker = completeNewQaeItemGeneric
                    validType = False
                End If
            End If
update:

            If validType Then

                ' Starts at PartCued. FullyCued is chosen when the first active item is
                ' WaitingForGo and at most one slot is used, or in SegEditMode when the first item
                ' isn't WaitingForGo, except for Silence once a split item is already fully cued.
                Dim completeNewQaeItemCueLevelRequired As QaeBaseItem.CueLevelEnum = QaeBaseItem.CueLevelEnum.PartCued
                ' Despite its name this is the first active item, not the one at activeItemsUsed.
                Dim secondItemIfAny As QaeBaseItem = _ActiveItems.List.FirstOrDefault
                If TypeOf secondItemIfAny Is QaeWaitingForGoItem And activeItemsUsed <= 1 Then
                    'Probable Cleared (but not played) segment passed from Bombay
                    completeNewQaeItemCueLevelRequired = QaeBaseItem.CueLevelEnum.FullyCued
                ElseIf TypeOf secondItemIfAny Is QaeWaitingForGoItem Then
                ElseIf activeItemsCuedFully < _Log.StationSettings.Qae.MaxNumberFullyCuedActiveMediaItems Or
                        SegEditMode Then
                    If completeNewQaeItemGeneric.ItemType = MyriadItemTypes.Silence And _criticalItemsPresetForSplit = True Then
                        completeNewQaeItemCueLevelRequired = QaeBaseItem.CueLevelEnum.PartCued
                    ElseIf SegEditMode Then
                        'Cue is a BCLib so cue Fully
                        completeNewQaeItemCueLevelRequired = QaeBaseItem.CueLevelEnum.FullyCued
                    End If
                End If

                ' Derived from the log item at logItemsPtr, which after graphic-timer skipping is
                ' the item being processed.
                Dim newQaeItemType As QaeBaseItem.QaeItemTypeEnum = QaeBaseItem.GetQaeItemType(logItems(logItemsPtr))
                Dim replaceCurrentItem As Boolean = False

                Dim isNewItem As Boolean = False

                ' Past the end of the list the item is appended. For the first log item the slot
                ' is updated in place or left alone, never replaced. Elsewhere a different item
                ' replaces the slot and a matching one is refreshed through UpdateItemAsync.
                If activeItemsUsed > _ActiveItems.ItemsCount - 1 Then
                    isNewItem = True
                ElseIf logItemsPtr = 0 Then
                    'We are items at the start of the logItems

                    If currentItemIfAny.IsSameItem(completeNewQaeItemGeneric, currentItemIfAny?.SecondaryQaeItem?.LogItem) Then

                        'We only need to update the ExtroOffset and other item properties.
                        Dim currentLogItem As LogItem = currentItemIfAny.LogItem
                        ' When the first log item matches, only ExtroOffset, VolumePoints and
                        ' ChainType are copied onto the existing log item, and then its timing
                        ' overrides and volume changes are rebuilt from them without recueing.
                        s = $"Updating currently playingitem, ExtroOffset {currentLogItem.ExtroOffset}->{completeNewQaeItemGeneric.ExtroOffset}, chainType {currentLogItem.ChainType}->{completeNewQaeItemGeneric.ChainType} '"
                        Append(s, DebugMode.Maximum, DebugIndent.None)
                        currentLogItem.ExtroOffset = completeNewQaeItemGeneric.ExtroOffset
                        currentLogItem.VolumePoints = completeNewQaeItemGeneric.VolumePoints
                        currentLogItem.ChainType = completeNewQaeItemGeneric.ChainType

                        currentItemIfAny.UpdateTimingOverrides()
                        Await currentItemIfAny.UpdateVolumeChangesAsync()

                    Else
                        ' Only logged: neither flag is set, so the existing first slot stays as it
                        ' is and still advances activeItemsUsed.
                        s = $"Current Item has entirely changed activeQaeItemIndex:{activeItemsUsed}, logItemIndex:{logItemsPtr}"
                        Append(s, DebugMode.Maximum, DebugIndent.None)
                    End If

                ElseIf currentItemIfAny.IsSameItem(completeNewQaeItemGeneric, hookTimerItemMarker) = False Then
                    replaceCurrentItem = True
                Else
                    'Check for logItem changes

                    Dim logItemChanged As Boolean = Await currentItemIfAny.UpdateItemAsync(completeNewQaeItemGeneric, hookTimerItemMarker)

                    ' UpdateItemAsync applies changes to the existing item, and a False result
                    ' from it also rebuilds the slot.
                    If logItemChanged Then

                        'If a hookTimerItemMarker timing has changed then we must recalculate of parent 

                        If hookTimerItemMarker IsNot Nothing Then
                            'IF we have changed the extro on a hook such that chain type is now different the the in progress playing item must get itemToitem etc.
                            UpdateQaeItemAutomaticOffsets(currentItemIfAny, currentItemIfAny.SecondaryQaeItem)

                            ' Offsets between primary and secondary are recalculated first, then
                            ' both halves get their timing overrides and volume changes rebuilt;
                            ' the secondary may be Nothing.
                            currentItemIfAny.UpdateTimingOverrides()
                            Await currentItemIfAny.UpdateVolumeChangesAsync()
                            currentItemIfAny.SecondaryQaeItem?.UpdateTimingOverrides()
                            If currentItemIfAny.SecondaryQaeItem IsNot Nothing Then
                                Await currentItemIfAny.SecondaryQaeItem.UpdateVolumeChangesAsync()
                            End If
                        End If

                        'NB 29 Jan 21 Seems a bit strange to have this broadcast, mmay lead to problems? but may be usefull to Preview
                        TriggerActiveItemLogItemUpdatedEvent(Me, e:=New QaeItemEventArgs(qaeItem:=currentItemIfAny))

                    Else
                        replaceCurrentItem = True
                    End If

                End If

                validType = True

                If isNewItem Or replaceCurrentItem Then

                    ' The incoming log item and its parked partner start from Normal before the
                    ' new engine item is built and cued.
                    completeNewQaeItemGeneric.PlayingState = LogItemPlayingStateEnum.Normal
                    If hookTimerItemMarker IsNot Nothing Then
                        hookTimerItemMarker.PlayingState = LogItemPlayingStateEnum.Normal
                    End If

                    Dim newQaeItem As QaeBaseItem
                    newQaeItem = Nothing

                    ' Silence always becomes a SplitItem. MediaSegment becomes a MediaItem only in
                    ' SegEditMode with media, and a SplitItem otherwise. ImportedLogItem always
                    ' becomes a MediaItem, and other types use the type from GetQaeItemType.
                    Select Case completeNewQaeItemGeneric.ItemType
                        Case MyriadItemTypes.Silence
                            newQaeItem = QaeBaseItem.GetNewQaeItem(completeNewQaeItemGeneric, QaeBaseItem.QaeItemTypeEnum.SplitItem, qae:=Me)
                        Case MyriadItemTypes.MediaSegment
                            If SegEditMode AndAlso completeNewQaeItemGeneric.MediaItem IsNot Nothing Then
                                newQaeItem = QaeBaseItem.GetNewQaeItem(completeNewQaeItemGeneric, QaeBaseItem.QaeItemTypeEnum.MediaItem, qae:=Me)
                            Else
                                newQaeItem = QaeBaseItem.GetNewQaeItem(completeNewQaeItemGeneric, QaeBaseItem.QaeItemTypeEnum.SplitItem, qae:=Me)
                            End If
                        Case MyriadItemTypes.ImportedLogItem
                            newQaeItem = QaeBaseItem.GetNewQaeItem(completeNewQaeItemGeneric, QaeBaseItem.QaeItemTypeEnum.MediaItem, qae:=Me)

                        Case Else
                            newQaeItem = QaeBaseItem.GetNewQaeItem(completeNewQaeItemGeneric, newQaeItemType, qae:=Me)

                    End Select

                    If newQaeItem IsNot Nothing Then

                        If completeNewQaeItemGeneric.MediaItem IsNot Nothing AndAlso
                            completeNewQaeItemGeneric.MediaItem.HasLength = True Then
                            ' Image locations are loaded only when the database object is the
                            ' concrete MyriadDatabase type; otherwise the item goes ahead without
                            ' them.
                            Dim myriadDatabase As MyriadDatabaseCore5.MyriadDatabase = TryCast(_MyriadDatabase, MyriadDatabaseCore5.MyriadDatabase)
                            If myriadDatabase IsNot Nothing Then

                                completeNewQaeItemGeneric.MediaItem.SetImageLocations(myriadDatabase.Media.ReadItemImages(completeNewQaeItemGeneric.MediaItem.MediaId, True))
                            End If
                        End If

                        ' The parked EndToEnd item becomes the secondary of the new primary, with
                        ' offsets set between the two before SecondaryQaeItem is assigned. If its
                        ' engine item can't be built, the primary is used alone.
                        If hookTimerItemMarker IsNot Nothing Then

                            Dim newQaeItemTypeHookGraphicTimer As QaeBaseItem.QaeItemTypeEnum = QaeBaseItem.GetQaeItemType(hookTimerItemMarker)
                            If SegEditMode AndAlso hookTimerItemMarker.ItemType = MyriadItemTypes.MediaSegment Then
                                'UI only
                                newQaeItemTypeHookGraphicTimer = QaeBaseItem.QaeItemTypeEnum.MediaItem
                            End If
                            Dim hookTimerQaeItemGeneric As QaeBaseItem = QaeBaseItem.GetNewQaeItem(hookTimerItemMarker, newQaeItemTypeHookGraphicTimer, qae:=Me)
                            If hookTimerQaeItemGeneric IsNot Nothing Then

                                UpdateQaeItemAutomaticOffsets(newQaeItem, hookTimerQaeItemGeneric)

                                newQaeItem.SecondaryQaeItem = hookTimerQaeItemGeneric
                            End If
                        End If

                        If isNewItem Then
                            s = $"StationId:{_StationId}, Appending item '{newQaeItem.ToString}'"
                            Append(s, DebugMode.Maximum, DebugIndent.None)

                            ' The item is added only after a successful cue. A failed cue leaves
                            ' validType False, so the slot index doesn't advance and the next log
                            ' item is tried for the same position.
                            Dim cueResult As QaeBaseItem.CueResultEnum = Await newQaeItem.CueAsync(cueLevel:=completeNewQaeItemCueLevelRequired)
                            If cueResult >= QaeBaseItem.CueResultEnum.CuedSuccessfully Then
                                AddItemToActiveItems(newQaeItem)
                                _cuedOrChangedSomething = True

                                ' A fully cued item is marked Playing in the database, and the
                                ' in-memory state changes only when that update reports success.
                                If newQaeItem.CueLevel >= QaeBaseItem.CueLevelEnum.FullyCued AndAlso newQaeItem.LogItem.PlayingState <> LogItemPlayingStateEnum.Playing Then
                                    If Await UpdateQaeItemPlayingStateAsync(qaeItem:=newQaeItem, playingState:=LogItemPlayingStateEnum.Playing, updateDatabase:=True).ConfigureAwait(False) Then
                                        newQaeItem.LogItem.PlayingState = LogItemPlayingStateEnum.Playing
                                    End If
                                End If
                            Else
                                'Failed to cue item
                                validType = False
                            End If

                        ElseIf replaceCurrentItem Then
                            'Replace current item
                            Dim oldActiveItem As QaeBaseItem = _ActiveItems.List(activeItemsUsed)
                            s = $"StationId:{_StationId}, Replacing old item index:{activeItemsUsed} ('{oldActiveItem.ToString}') with '{newQaeItem.ToString}'"
                            Append(s, DebugMode.Maximum, DebugIndent.None)

                            ' The old item is released and marked NotCued, and the playing states
                            ' of it and its secondary are reset to Normal. These database updates
                            ' run together and are awaited as a group before the new item is cued.
                            oldActiveItem.Close(MediaListPlayer.CloseItemLevelEnum.CueLevel)
                            oldActiveItem.CueLevel = QaeBaseItem.CueLevelEnum.NotCued

                            Dim tasks As New List(Of Task(Of Boolean))
                            If oldActiveItem?.LogItem IsNot Nothing Then
                                If oldActiveItem.LogItem.PlayingState <> LogItemPlayingStateEnum.Normal Then
                                    tasks.Add(UpdateQaeItemPlayingStateAsync(qaeItem:=oldActiveItem, playingState:=LogItemPlayingStateEnum.Normal, updateDatabase:=True))
                                End If
                            End If
                            If oldActiveItem.SecondaryQaeItem IsNot Nothing Then
                                oldActiveItem.SecondaryQaeItem.CueLevel = QaeBaseItem.CueLevelEnum.NotCued
                                If oldActiveItem.SecondaryQaeItem?.LogItem IsNot Nothing Then
                                    If oldActiveItem.SecondaryQaeItem.LogItem.PlayingState <> LogItemPlayingStateEnum.Normal Then
                                        tasks.Add(UpdateQaeItemPlayingStateAsync(qaeItem:=oldActiveItem.SecondaryQaeItem, playingState:=LogItemPlayingStateEnum.Normal, updateDatabase:=True))
                                    End If
                                End If

                            End If

                            Await Task.WhenAll(tasks).ConfigureAwait(False)
                            Dim cueResult As QaeBaseItem.CueResultEnum = Await newQaeItem.CueAsync(cueLevel:=completeNewQaeItemCueLevelRequired)
                            ' Only a successful cue swaps the new item into the slot.
                            If cueResult >= QaeBaseItem.CueResultEnum.CuedSuccessfully Then
                                ReplaceActiveItem(activeItemsUsed, newQaeItem)
                                _cuedOrChangedSomething = True

                                ' Unlike an append, a replacement is marked Playing only when this
                                ' engine is the on-air controller.
                                If (_OnAirControl IsNot Nothing AndAlso _OnAirControl.IsController) And newQaeItem.CueLevel >= QaeBaseItem.CueLevelEnum.FullyCued Then
                                    If Await UpdateQaeItemPlayingStateAsync(qaeItem:=newQaeItem, playingState:=LogItemPlayingStateEnum.Playing, updateDatabase:=True).ConfigureAwait(False) Then
                                        newQaeItem.LogItem.PlayingState = LogItemPlayingStateEnum.Playing
                                    End If
                                End If
                            Else
                                'Failed to replace current item
                                validType = False
                            End If

                        End If

                    Else
                        'Most likely not in where clause or ItemType = Myriad Memo (50)
                        validType = False
                    End If
                End If

                ' Whatever now sits in the slot, whether kept, updated or newly cued, feeds the
                ' fully cued count and the split flag, so kept items count as well as new ones.
                If activeItemsUsed < _ActiveItems.ItemsCount Then

                    Dim itemX As QaeBaseItem = _ActiveItems.List(activeItemsUsed)
                    If itemX.QaeType = QaeBaseItem.QaeItemTypeEnum.MediaItem AndAlso
                        itemX.CueLevel >= QaeBaseItem.CueLevelEnum.FullyCued Then
                        'Not a memo or breakout so count
                        activeItemsCuedFully += 1
                    End If
                    If itemX.QaeType = QaeBaseItem.QaeItemTypeEnum.SplitItem AndAlso
                        itemX.LogItem.ItemType = MyriadItemTypes.Silence Then
                        If itemX.CueLevel >= QaeBaseItem.CueLevelEnum.FullyCued Then
                            _criticalItemsPresetForSplit = True
                        End If
                    End If
                    itemX = Nothing
                End If
                If validType = True Then
                    activeItemsUsed += 1
                End If
                ' With a limit of 2 and no waiting slot, valid items fill slots 0, 1 and 2, after
                ' which activeItemsUsed is 3 and the loop ends.
                If activeItemsUsed >= maxNumberAllowedActiveItems + 1 Then Exit Do

                ' The parked item has been paired with this log item, so it is cleared before the
                ' next pass.
                hookTimerItemMarker = Nothing
            End If

            logItemsPtr += 1
        Loop

        'Delete all Items left in Engine
        s = $"StationId:{_StationId}, Removing any items left in Engine after removal from log"
        Append(s, DebugMode.Maximum, DebugIndent.None)
        ' Slots from activeItemsUsed to the end no longer match the log. They are visited from the
        ' end backwards, so lower indexes stay valid if removal shifts the list; five items with
        ' activeItemsUsed 3 remove index 4 and then 3.
        Dim loopToIndex As Integer = _ActiveItems.ItemsCount - 1
        Dim startOfLoopIndex As Integer = activeItemsUsed
        activeItemsUsed = loopToIndex
        Do While activeItemsUsed >= startOfLoopIndex
            Dim itemAtIndex As QaeBaseItem = _ActiveItems.List(activeItemsUsed)

            If itemAtIndex IsNot Nothing Then
                s = $"Removing item '{itemAtIndex.ToString}'"
                Append(s, DebugMode.Maximum, DebugIndent.None)

                ' Each leftover item is closed, taken out of the list and reset to Normal in the
                ' database, one at a time.
                itemAtIndex.Close(MediaListPlayer.CloseItemLevelEnum.CueLevel)

                RemoveItemFromActiveItems(itemAtIndex)

                Await UpdateQaeItemPlayingStateAsync(qaeItem:=itemAtIndex, playingState:=LogItemPlayingStateEnum.Normal, updateDatabase:=True).ConfigureAwait(False)

            End If
            activeItemsUsed -= 1

        Loop
        s = $"StationId:{_StationId}, Finished removing any items left in Engine after removal from log"
        Append(s, DebugMode.Maximum, DebugIndent.None)

        ' Runs after trimming, so the fully cued check sees the final list.
        Await CheckEnoughMediaItemsFullyCuedAsync(False)

        If FullLog IsNot Nothing AndAlso
            _DatabaseNotification IsNot Nothing Then
            'Need to restart New SQL Notification
            If _ActiveItems.ItemsCount > 0 Then
                s = $"StationId:{_StationId}, Recreating SQL Notification"
                Append(s, DebugMode.Maximum, DebugIndent.None)

                ' The notification range runs from the first active item that has a log item to
                ' whichever is later: that sequence's last index or the last such item's sequence.
                Dim firstActiveItem As QaeBaseItem = _ActiveItems.List.FirstOrDefault(Function(l) l.LogItem IsNot Nothing)
                Dim lastActiveItem As QaeBaseItem = _ActiveItems.List.LastOrDefault(Function(l) l.LogItem IsNot Nothing)
                If firstActiveItem IsNot Nothing Then
                    Dim notificationFromSequence As LogItemSequence = firstActiveItem.LogItem.ItemSequence
                    Dim notificationToSequence As LogItemSequence = MyriadLog.GetSequencesLastIndex(notificationFromSequence)
                    If lastActiveItem IsNot Nothing Then
                        Dim sq As LogItemSequence = lastActiveItem.LogItem.ItemSequence
                        If sq.IsAfter(notificationToSequence) Then
                            notificationToSequence = lastActiveItem.LogItem.ItemSequence
                        End If
                    End If
                    With _DatabaseNotification
                        Dim npArgs As SqlNotification.NotificationParams = MyriadLog.GetSqlNotificationParams(notificationFromSequence, notificationToSequence, SharedSettings.LocationId)

                        With npArgs
                            ' The command string built for the range goes through
                            ' FullLog.ProcessSqlString before the notification is set up.
                            .CommandString = FullLog.ProcessSqlString(.CommandString)
                        End With

                        Await .SetupNotificationAsync(npArgs).ConfigureAwait(False)
                    End With
                End If
            End If
        End If

        If _cuedOrChangedSomething Then
            If _MediaEngine.PlayersType = MediaEngine.PlayerTypeEnum.SoftwarePlayer Then
                ' Called without Await, like the now-playing update below, so the method returns
                ' without waiting for either to finish.
                SendFallbackListToEngineAsync()
            End If

            UpdateNowPlayingInformationAsync(True, False)


        End If
        s = "CuedOrChangedSomething: " & _cuedOrChangedSomething.ToString
        ExitMethod2(DebugMode.Maximum, s)

        Return If(_cuedOrChangedSomething = True, UpdateActiveItemsListResultEnum.ActiveItemsChangedSomething, UpdateActiveItemsListResultEnum.NoChangesRequired)
    End Function

End Class
