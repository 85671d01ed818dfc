' Recalculates the estimated start times of one hour's log items from a given position, and works
' out when the next timed event falls and how much playing time lies before it, before the next
' hour start and before the next chain stop. PrvUpdateHourStartTimes reads the hour's item timings
' and walks them while advancing a running clock by each item's effective extro. It marks items
' whose start, length or status changed as needing a save, and can write them back in one batch.
' Sweepers that play over the next item are resolved through GetSweeperImpact, which picks a
' sweeper style from the intro and extro markers of both items. Subscribers can take over the
' whole update through the preview event, and get the results through the completion event, which
' carries the same arguments object.
Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5
Imports System.ComponentModel

Partial Public Class MyriadLog
    Implements ILog, INotifyPropertyChanged


#Region "Update Timing Functions"
    ''' <summary>
    ''' Results come back through params: RetChangesMade, the next timed event (sequence, type,
    ''' time, and early duration for soft times), the three durations, and WriteTimingParams, which
    ''' holds what WriteItemTimingChanges needs so a caller passing WriteTimingChanges = False can
    ''' write later. Returns False when no sequence base is given, when the items can't be read, or
    ''' when this hour is the QaeState current hour but this instance isn't the on-air controller;
    ''' True otherwise, including when a preview handler took over.
    ''' </summary>
    Private Function PrvUpdateHourStartTimes(ByRef params As ILog.UpdateStartTimesStructure, ByVal silentMode As Boolean) As Boolean

        Dim DebugStr As String = String.Format("StationId:{0}.SequenceBase:{1},SequenceIndex:{2},UseAutoFadeInfo:{3},WriteTimingChanges:{4}", _StationId, params.StartSequenceBase, params.StartSequenceIndex, params.UseAutoFadeInfo, params.WriteTimingChanges)
        ___BRDebug.EnterMethod(DebugStr)
        ' Cleared first so every early return, including the handled-elsewhere path, reports no
        ' changes.
        params.RetChangesMade = False

        ' A zero sequence base means no hour at all; nothing is read or raised.
        If params.StartSequenceBase = 0 Then
            DebugStr = "Failed - No SequenceBase Specified"
            ___BRDebug.ExitMethod(DebugStr)
            Return False
        End If

        ' The same event args object is raised again at the end, so preview and completion
        ' subscribers see one instance.
        Dim ev = New HourStartTimesUpdatedEventArgs With {.Params = params, .Handled = False}
        RaiseEvent PreviewHourStartTimesUpdated(Me, ev)
        ' A handler that sets Handled replaces the whole calculation: no items are read, no return
        ' fields are filled and the completion event is not raised.
        If ev.Handled Then
            DebugStr = "Handled elsewhere"
            ___BRDebug.ExitMethod(DebugStr)
            Return True
        End If

        Dim HourBaseStartDateTime As DateTime = LogItemSequence.GetUtcDateTimeFromSequenceBase(params.StartSequenceBase)

        ' Defaults to index 0 of the hour; replaced below by the Start item of this hour when one
        ' is read, and passed on for the write.
        Dim HourStartSequence As LogItemSequence = New LogItemSequence(params.StartSequenceBase, 0)

        Dim StartSequenceIndex As Integer = params.StartSequenceIndex
        ' Reading from the top of the hour lets CurrentOverallDuration cover every item, while
        ' start estimates are still only written for items after the requested position.
        If params.RecalculateEntireHourDuration Then StartSequenceIndex = 0
        ' Reads only this hour's items, from the chosen index up to the last hour index; Nothing
        ' means the database read failed.
        Dim Items As List(Of LogItemTiming) = ReadItemsTiming(params.StartSequenceBase, StartSequenceIndex, params.StartSequenceBase, SequenceLastHourIndex(), True)
        If Items Is Nothing Then
            DebugStr = "failed - Couldn't retrieve Log Items from Database"
            ___BRDebug.ExitMethod(DebugStr)
            Return False
        End If

        ' Handed back before the walk, so the caller holds the same list whose timing fields the
        ' walk changes.
        params.LogItemTimings = Items

        Dim FoundSequenceHour As Boolean = False

        ' Running clock. Items at or before the start position don't advance it, so
        ' BaseStartDateTimeUtc becomes the estimate of the first included item after that
        ' position, unless a played item or the on-air main item re-anchors it first.
        Dim CurrentStartDateTime As DateTime = params.BaseStartDateTimeUtc
        ' Start time written for the item being processed; it differs from the clock only for a
        ' sweep with a positive start offset.
        Dim StartDateTimeOfLastItem As DateTime = CurrentStartDateTime
        Dim CurrentOverallDuration As TimeSpan = TimeSpan.Zero
        ' TotalItemDurationUntilNextTime stops growing once the first timed marker is found,
        ' TotalItemDurationUntilNextHourStart keeps growing to the end of the walk, and
        ' TotalItemDurationUntilNextStop grows only until the first item with no chain.
        Dim TotalItemDurationUntilNextTime As TimeSpan = TimeSpan.Zero
        Dim TotalItemDurationUntilNextHourStart As TimeSpan = TimeSpan.Zero
        Dim FoundChainBreak As Boolean = False
        Dim TotalItemDurationUntilNextStop As TimeSpan = TimeSpan.Zero

        ' Reset so results of an earlier call can't remain when no marker is found.
        params.RetNextTimeEventSequence = New LogItemSequence()
        params.RetNextTimeItemType = QaeState.NextTimeItemTypeEnum.Unknown
        params.WriteTimingParams = New ILog.WriteLogItemTimingChangesStruct()

        Dim FirstItem As Boolean = False 'Used for PTT
        Dim CurrentHour As Boolean = False 'Used for PTT
        DebugStr = "Checking for Current hour"
        ___BRDebug.Append(DebugStr, DebugMode.Normal, DebugIndent.None)
        ' When this hour is the one on air, only the on-air controller may retime it; FirstItem
        ' then holds back start estimates until the walk passes the QaeState main item.
        If _QaeState IsNot Nothing And _OnAirControl IsNot Nothing Then
            If _QaeState.CurrentHourDateTimeUtc.Equals(HourBaseStartDateTime) Then
                If _OnAirControl.IsController Then
                    CurrentHour = True
                    FirstItem = True 'This makes sure we correct the MainEndDateTimeStart time in QaeState to the new extro start time
                    Dim MainEndDateTime As DateTime = _QaeState.MainItemEndDateTimeUtc

                Else
                    DebugStr = "failed - log is running current hour, but don't have OAC"
                    ___BRDebug.ExitMethod(DebugStr)
                    Return False
                End If
            End If
        End If

        DebugStr = "Iterate through Log"
        ___BRDebug.Append(DebugStr, DebugMode.Normal, DebugIndent.None)

        Dim ItemIndex As Integer = 0
        Do While (ItemIndex < Items.Count)
            Dim LogItemTiming As LogItemTiming = Items(ItemIndex)
            ' CurrentRelativeExtro is how far this item moves the clock, CurrentItemOverallLength
            ' the length to store, and CurrentTargetExtroLength the extro length passed to the
            ' sweeper calculation.
            Dim CurrentRelativeExtro As TimeSpan = TimeSpan.Zero
            Dim CurrentItemOverallLength As TimeSpan = LogItemTiming.ActualLength
            Dim CurrentTargetExtroLength As TimeSpan = TimeSpan.Zero
            ' Taken from the item at this index before any sweeper swap below, and written back as
            ' the status of whichever item is updated at the end of this iteration.
            Dim CurrentItemStatus As LogItemStatusEnum = LogItemTiming.ItemStatus
            Dim UsePrevSweeperItem As LogItemTiming = Nothing
            Dim StartDateTimeOfPreviousItem As DateTime = CurrentStartDateTime

            StartDateTimeOfLastItem = CurrentStartDateTime
            Dim IncludeItemInTiming As Boolean = True

            ' Start items are always included so the hour boundary can be recognised; other items
            ' leave the timing when bad, soft-deleted, dropped (only when UseAutoFadeInfo is set)
            ' or not valid at the clock's current time.
            If LogItemTiming.ItemType = MyriadItemTypes.Start Then

                IncludeItemInTiming = True

                If LogItemTiming.ItemSequence.SequenceBase = params.StartSequenceBase Then
                    HourStartSequence = LogItemTiming.ItemSequence
                End If

            Else
                If LogItemTiming.ItemStatus And LogItemStatusEnum.Bad Then IncludeItemInTiming = False
                If LogItemTiming.ItemStatus And LogItemStatusEnum.SoftDeleted Then IncludeItemInTiming = False
                If (LogItemTiming.ItemStatus And LogItemStatusEnum.Dropped) And params.UseAutoFadeInfo Then IncludeItemInTiming = False
                ' Validity is checked against the clock at this item, so an item can be in or out
                ' depending on where earlier items push it.
                If LogItemTiming.MediaItemTiming IsNot Nothing Then If Not LogItemTiming.MediaItemTiming.IsValidForDateTime(CurrentStartDateTime) Then IncludeItemInTiming = False

                If IncludeItemInTiming Then
                    ' A played item is never retimed; the clock is re-anchored to its recorded
                    ' start, and the excluded-item branch below adds its played length. Example:
                    ' started 10:05:00 and played 3:30, so the next item is timed from 10:08:30.
                    If LogItemTiming.HasPlayed Then
                        IncludeItemInTiming = False
                        CurrentStartDateTime = LogItemTiming.EstimatedStartDateTimeUtc
                        StartDateTimeOfLastItem = CurrentStartDateTime
                        CurrentRelativeExtro = LogItemTiming.PlayedLength
                        CurrentItemOverallLength = CurrentRelativeExtro
                    End If
                End If
            End If


            If IncludeItemInTiming Then

                'Check for MediaItemTiming
                If LogItemTiming.MediaItemTiming IsNot Nothing Then
                    ' With media timing the stored length becomes the main length; the zero-length
                    ' markers below override this.
                    CurrentItemOverallLength = LogItemTiming.MediaItemTiming.GetMainLength()
                End If

                Select Case LogItemTiming.ItemType
                    Case MyriadItemTypes.Start
                        CurrentItemOverallLength = TimeSpan.Zero

                        ' A Start item after the start position ends the walk and becomes the next
                        ' timed event unless an earlier marker already did. Exit Do skips the
                        ' index increment, so ItemIndex stays below Items.Count and the hour-end
                        ' fallback after the loop doesn't overwrite it.
                        If LogItemTiming.ItemSequence.IsAfter(params.StartSequenceBase, params.StartSequenceIndex) Then
                            If Not FoundSequenceHour Then
                                params.RetNextTimeEventSequence = LogItemTiming.ItemSequence
                                params.RetNextTimeEventDateTimeUtc = LogItemTiming.SequenceBaseDateTimeUtc
                                params.RetNextTimeItemType = QaeState.NextTimeItemTypeEnum.HourEnd
                                FoundSequenceHour = True
                            End If
                            Exit Do
                        End If

                    Case MyriadItemTypes.AbsoluteTime
                        CurrentItemOverallLength = TimeSpan.Zero

                        ' Only the first marker after the start position becomes the next timed
                        ' event; the walk goes on, and after the update step the clock jumps to
                        ' this item's reference time.
                        If LogItemTiming.ItemSequence.IsAfter(params.StartSequenceBase, params.StartSequenceIndex) Then
                            If Not FoundSequenceHour Then
                                params.RetNextTimeEventSequence = LogItemTiming.ItemSequence
                                params.RetNextTimeItemType = QaeState.NextTimeItemTypeEnum.AbsoluteTime
                                params.RetNextTimeEventDateTimeUtc = LogItemTiming.ReferenceDateTimeUtc
                                FoundSequenceHour = True
                            End If

                        End If

                    ' A soft time records its early allowance from FirstInformation as seconds (30
                    ' gives 00:00:30), but unlike an absolute time it doesn't reset the clock.
                    Case MyriadItemTypes.SoftTime
                        CurrentItemOverallLength = TimeSpan.Zero
                        If LogItemTiming.ItemSequence.IsAfter(params.StartSequenceBase, params.StartSequenceIndex) Then
                            If Not FoundSequenceHour Then
                                params.RetNextTimeEventSequence = LogItemTiming.ItemSequence
                                params.RetNextTimeItemType = QaeState.NextTimeItemTypeEnum.SoftTime
                                params.RetNextTimeEarlyDuration = TimeSpan.FromSeconds(LogItemTiming.FirstInformation)
                                params.RetNextTimeEventDateTimeUtc = LogItemTiming.ReferenceDateTimeUtc
                                FoundSequenceHour = True
                            End If
                        End If

                    ' Bookmarks take no time; like absolute times, they set the clock to their
                    ' reference time after the update step.
                    Case MyriadItemTypes.Bookmark
                        CurrentItemOverallLength = TimeSpan.Zero

                    Case MyriadItemTypes.Media, MyriadItemTypes.Music, MyriadItemTypes.Voicetrack, MyriadItemTypes.Promo, MyriadItemTypes.Jingle, MyriadItemTypes.LiveAssist, MyriadItemTypes.Prayertime
                        ' Media without a known length leaves CurrentRelativeExtro at zero, so it
                        ' doesn't move the clock.
                        If LogItemTiming.MediaItemTiming IsNot Nothing Then
                            If LogItemTiming.MediaItemTiming.HasLength Then
                                'check for fade info
                                Dim handled As Boolean = False


                                ' A sweep with a start offset: a positive offset places the sweep
                                ' that far after the clock without advancing it (clock 10:00:00,
                                ' offset 5s gives a start of 10:00:05, and the next item still
                                ' starts at 10:00:00); zero or a negative offset starts it on the
                                ' clock and advances by its effective extro.
                                If (LogItemTiming.ChainType = LogItemChainTypeEnum.Sweep) And LogItemTiming.StartOffset.HasValue Then
                                    handled = True

                                    If LogItemTiming.StartOffset > TimeSpan.Zero Then
                                        StartDateTimeOfLastItem = CurrentStartDateTime + If(Not LogItemTiming.StartOffset.HasValue, TimeSpan.Zero, LogItemTiming.StartOffset.Value)
                                        CurrentRelativeExtro = TimeSpan.Zero
                                    Else
                                        StartDateTimeOfLastItem = CurrentStartDateTime
                                        CurrentRelativeExtro = LogItemTiming.GetEffectiveRelativeExtro(True)
                                    End If

                                Else
                                    ' Unless sweepers are set to play dry, look ahead for the item
                                    ' this sweep plays over.
                                    If (LogItemTiming.ChainType = LogItemChainTypeEnum.Sweep) And (StationSettings.Qae.SweeperPosition <> StationSettings.SweeperPositionEnum.Dry) Then

                                        Dim prevItemIndex As Integer = ItemIndex + 1
                                        Dim foundTarget As Boolean = False
                                        Dim newItem As LogItemTiming = Nothing
                                        ' Entries that aren't Good, comments and voicetracks with
                                        ' no media are stepped over, and the first remaining entry
                                        ' decides: it is the target only if it is a sweepable type
                                        ' with media, isn't itself a sweep, has a length and has
                                        ' an intro end above zero; otherwise the look-ahead stops
                                        ' with no target.
                                        Do While prevItemIndex < Items.Count
                                            newItem = Items(prevItemIndex)
                                            If newItem Is Nothing Then Exit Do
                                            With newItem
                                                If (.ItemStatus = LogItemStatusEnum.Good) And (Not (.ItemType = MyriadItemTypes.Comment)) And Not ((.ItemType = MyriadItemTypes.Voicetrack) And (.MediaItemTiming Is Nothing)) Then

                                                    If Not ((MyriadMediaEngineCore5.MediaEngCoreShared.IsMyriadTypeSweepableOver(.ItemType)) And (.MediaItemTiming IsNot Nothing) And (Not (.ChainType = LogItemChainTypeEnum.Sweep))) Then
                                                        Exit Do
                                                    ElseIf (.MediaItemTiming.HasLength) AndAlso (.MediaItemTiming.IntroEnd > TimeSpan.Zero) Then
                                                        foundTarget = True
                                                        Exit Do
                                                    End If
                                                    Exit Do

                                                End If
                                            End With
                                            prevItemIndex += 1
                                        Loop

                                        ' The sweep keeps the clock time as its own start and this
                                        ' iteration carries on with the target in its place.
                                        ' ItemIndex moves to the target, so the outer loop doesn't
                                        ' visit it again, nor any entries the look-ahead stepped
                                        ' over.
                                        If foundTarget Then
                                            StartDateTimeOfPreviousItem = CurrentStartDateTime
                                            UsePrevSweeperItem = LogItemTiming
                                            LogItemTiming = newItem
                                            CurrentItemOverallLength = LogItemTiming.MediaItemTiming.GetMainLength()
                                            CurrentRelativeExtro = TimeSpan.Zero

                                            ItemIndex = prevItemIndex


                                            ' A Nothing result leaves SweeperImpact at zero, so
                                            ' the clock doesn't move.
                                            Dim SweeperImpactResults = GetSweeperImpact(CurrentTargetExtroLength, LogItemTiming.MediaItemTiming, UsePrevSweeperItem.MediaItemTiming)
                                            Dim SweeperImpact As TimeSpan
                                            If SweeperImpactResults IsNot Nothing Then SweeperImpact = SweeperImpactResults.SweeperImpact

                                            ' The impact delays the target's start and counts
                                            ' toward the duration totals only after the start
                                            ' position; CurrentOverallDuration takes it either
                                            ' way.
                                            If LogItemTiming.ItemSequence.IsAfter(params.StartSequenceBase, params.StartSequenceIndex) Then
                                                CurrentStartDateTime = CurrentStartDateTime + SweeperImpact
                                                StartDateTimeOfLastItem = CurrentStartDateTime
                                                If Not FoundSequenceHour Then TotalItemDurationUntilNextTime += SweeperImpact
                                                TotalItemDurationUntilNextHourStart += SweeperImpact
                                            End If

                                            CurrentOverallDuration += SweeperImpact

                                        End If
                                    End If 'sweep is /not/ treated as voicetrack

                                    ' Auto-fade items advance the clock by their effective extro
                                    ' and take the player's fade-out duration as the extro length;
                                    ' this path and the sweep-offset path both skip the
                                    ' marker-based default below.
                                    If (params.UseAutoFadeInfo) And (Not _MyriadDatabase.MediaEngineSettings Is Nothing) Then
                                        If LogItemTiming.HasAutoTrimFade Then
                                            CurrentRelativeExtro = CurrentRelativeExtro + LogItemTiming.GetEffectiveRelativeExtro(True)
                                            CurrentTargetExtroLength = _MyriadDatabase.DatabaseSettings.PlayerVolumes.GetFadePostDuration(StationSettings.Qae.PlayerFadeDuration)
                                            handled = True
                                        End If
                                    End If
                                End If

                                ' Default: advance by the effective extro and use the media's
                                ' extro span, MediaEnd minus ExtroStart, as the extro length.
                                If Not handled Then
                                    CurrentRelativeExtro = CurrentRelativeExtro + LogItemTiming.GetEffectiveRelativeExtro(True)
                                    CurrentTargetExtroLength = LogItemTiming.MediaItemTiming.MediaEnd - LogItemTiming.MediaItemTiming.ExtroStart
                                End If

                            End If 'If item has mediaitemtiming with length
                        End If
                    Case MyriadItemTypes.Break, MyriadItemTypes.TimeBreak
                        Dim ContinueProcessing As Boolean = True


                        ' In the on-air hour, once the main item has been passed, a break that
                        ' isn't Good takes no time and stores a zero length.
                        If CurrentHour = True And FirstItem = False AndAlso LogItemTiming.ItemStatus <> LogItemStatusEnum.Good Then
                            CurrentRelativeExtro = TimeSpan.Zero
                            CurrentItemOverallLength = TimeSpan.Zero
                            ContinueProcessing = False

                        End If
                        If ContinueProcessing Then
                            ' Otherwise a break advances the clock by its ActualLength only when
                            ' splits wait until complete; without that it takes no time.
                            If Me.StationSettings.Split.WaitUntilComplete AndAlso LogItemTiming.ActualLength > TimeSpan.Zero Then
                                CurrentRelativeExtro = CurrentRelativeExtro + LogItemTiming.ActualLength
                            End If
                        End If
                    Case MyriadItemTypes.AutoHook
                        Dim li = LogItemTiming

                        ' Station defaults apply unless the item's FirstInformationString parses
                        ' as JSON hook parameters; a parse failure is swallowed and the defaults
                        ' stand.
                        Dim hookParams = Me.StationSettings.AutoHooks.Defaults
                        If (li.FirstInformationString > "") Then
                            Try
                                Dim newHook = Newtonsoft.Json.JsonConvert.DeserializeObject(Of AutoHookParams)(li.FirstInformationString)
                                If Not newHook Is Nothing Then hookParams = newHook
                            Catch ex As Exception
                                'invalid json
                            End Try
                        End If

                        If Not hookParams Is Nothing Then

                            ' Reads the media to hook from this item onward, limited by the hook
                            ' parameters.
                            Dim mlst = ReadItemsWithHooks(li.ItemSequence.SequenceBase, li.ItemSequence.SequenceIndex, hookParams.StopAtNextHook, hookParams.NumberHours, silentMode)

                            ' With no list the alternate media item stands in; if it can't be
                            ' loaded and the item had no timing before, the hook takes no time.
                            If mlst Is Nothing Then
                                'use alternate
                                Dim nTiming = New LogItemTiming.MediaItemTimingClass()
                                If nTiming.SetFromMediaItem(_MyriadDatabase.Media.ReadItem(hookParams.AlternateMediaId, True)) Then
                                    li.MediaItemTiming = nTiming
                                End If
                                If li.MediaItemTiming IsNot Nothing Then
                                    CurrentRelativeExtro = li.GetEffectiveRelativeExtro(True)
                                    CurrentItemOverallLength = CurrentRelativeExtro
                                Else
                                    CurrentRelativeExtro = TimeSpan.Zero
                                    CurrentItemOverallLength = CurrentRelativeExtro
                                End If
                            Else
                                'create list using appropriate settings.
                                'retrieve MediaItemTiming from the result using the stop after length
                                Dim nList = _MyriadDatabase.Media.CreateAutoHookList(mlst, hookParams, li.ItemSequence.SequenceBase, li.EstimatedStartDateTimeUtc, silentMode)
                                ' The hook list's summary media item supplies the item's timing,
                                ' replacing its MediaItemTiming in memory; if no list is created
                                ' the hook takes no time.
                                If nList IsNot Nothing Then
                                    Dim nTiming = New LogItemTiming.MediaItemTimingClass()
                                    If nTiming.SetFromMediaItem(nList.SummaryMediaItem) Then
                                        li.MediaItemTiming = nTiming
                                    End If
                                    CurrentRelativeExtro = li.GetEffectiveRelativeExtro(True)
                                    CurrentItemOverallLength = CurrentRelativeExtro
                                End If
                            End If
                        End If
                    Case Else
                        ' Other item types, such as comments, take no time.
                        CurrentTargetExtroLength = TimeSpan.Zero

                End Select


                ' While FirstItem is set, items keep their estimated start; the first included
                ' item after the QaeState main item clears it and is itself updated. Lengths and
                ' statuses are refreshed either way.
                Dim AllowUpdateTimingEstimates As Boolean = True
                If FirstItem = True Then
                    Dim forceUpdate As Boolean = False
                    If _QaeState IsNot Nothing Then
                        If LogItemTiming.ItemSequence.IsAfter(_QaeState.MainItemSequence) Then forceUpdate = True
                    End If
                    If forceUpdate Then 'Force update of remaining items, because this is the first one after the adjusted main item
                        FirstItem = False
                    Else
                        AllowUpdateTimingEstimates = False
                    End If
                End If


                ' Only items after the start position are retimed and move the clock; items before
                ' it count only toward the overall duration.
                If LogItemTiming.ItemSequence.IsAfter(params.StartSequenceBase, params.StartSequenceIndex) Then
                    With LogItemTiming
                        'Update Timing if necessary
                        If (Not .EstimatedStartDateTimeUtc.Equals(StartDateTimeOfLastItem) Or (.ActualLength <> CurrentItemOverallLength) Or (Not .ItemStatus = CurrentItemStatus)) Then
                            .SaveStatus = LogItemTiming.SaveStatusEnum.SaveNeeded
                            If AllowUpdateTimingEstimates Then
                                .EstimatedStartDateTimeUtc = StartDateTimeOfLastItem
                            End If
                            .ItemStatus = CurrentItemStatus
                            .ActualLength = CurrentItemOverallLength
                            params.RetChangesMade = True
                        End If
                    End With

                    ' The sweep resolved with its target is checked separately: its start is the
                    ' clock time before the impact was added, and its stored length becomes its
                    ' main length.
                    If UsePrevSweeperItem IsNot Nothing Then
                        With UsePrevSweeperItem
                            If Not (.EstimatedStartDateTimeUtc.Equals(StartDateTimeOfPreviousItem)) Then
                                .SaveStatus = LogItemTiming.SaveStatusEnum.SaveNeeded
                                If AllowUpdateTimingEstimates And .ItemSequence.IsAfter(params.StartSequenceBase, params.StartSequenceIndex) Then
                                    .EstimatedStartDateTimeUtc = StartDateTimeOfPreviousItem
                                End If
                                If Not .MediaItemTiming Is Nothing Then
                                    .ActualLength = .MediaItemTiming.GetMainLength
                                End If
                                DebugStr = String.Format("Updating Sweeper Log Item {0} start to {1}", .ToString, .EstimatedStartDateTimeUtc.ToLocalTime.ToString)
                                ___BRDebug.Append(DebugStr, DebugMode.Maximum, DebugIndent.None)
                                params.RetChangesMade = True

                            End If
                        End With
                    End If

                    'increment StartDateTimeUTC
                    CurrentStartDateTime = CurrentStartDateTime + CurrentRelativeExtro

                    ' Absolute times and bookmarks re-anchor the clock to their reference time,
                    ' discarding any drift from the items before them.
                    If LogItemTiming.ItemType = MyriadItemTypes.AbsoluteTime Then
                        CurrentStartDateTime = LogItemTiming.ReferenceDateTimeUtc
                    ElseIf LogItemTiming.ItemType = MyriadItemTypes.Bookmark Then
                        CurrentStartDateTime = LogItemTiming.ReferenceDateTimeUtc
                    ElseIf LogItemTiming.ItemType = MyriadItemTypes.Start Then
                    End If
                End If

                ' Counted for every included item, before or after the start position; excluded
                ' and played items add nothing.
                CurrentOverallDuration = CurrentOverallDuration + CurrentRelativeExtro

                If LogItemTiming.ItemSequence.IsAfter(params.StartSequenceBase, params.StartSequenceIndex) Then
                    If Not FoundSequenceHour Then
                        TotalItemDurationUntilNextTime += CurrentRelativeExtro
                    End If
                    TotalItemDurationUntilNextHourStart += CurrentRelativeExtro
                End If

                ' Measures from the start position to the first unchained item: the extros of
                ' items after the start position, up to and including that item, are summed. If
                ' the item at the start position is itself unchained, the result is zero.
                If LogItemTiming.ItemSequence.IsAtLeast(params.StartSequenceBase, params.StartSequenceIndex) And Not FoundChainBreak Then
                    If LogItemTiming.ItemSequence.IsAfter(params.StartSequenceBase, params.StartSequenceIndex) Then
                        TotalItemDurationUntilNextStop += CurrentRelativeExtro
                    End If
                    If LogItemTiming.ChainType = LogItemChainTypeEnum.None Then
                        FoundChainBreak = True
                    End If
                End If


            Else 'Item is ignored (bad/deleted)
                ' Only played items carry a non-zero extro here, their played length.
                CurrentStartDateTime = CurrentStartDateTime + CurrentRelativeExtro
            End If

            ' Wherever the on-air main item sits, the clock jumps to the main item's end time from
            ' QaeState, so the items after it are timed from there.
            If Not _QaeState Is Nothing Then
                If LogItemTiming.ItemSequence.Reference = _QaeState.MainItemSequence.Reference Then
                    CurrentStartDateTime = _QaeState.MainItemEndDateTimeUtc
                End If
            End If

            ItemIndex += 1
        Loop

        ' Packaged whether or not it is written here, so a caller can write it later from
        ' params.WriteTimingParams.
        Dim ParamsStruct As New ILog.WriteLogItemTimingChangesStruct()
        ParamsStruct.Items = Items
        ParamsStruct.HourBaseStartDateTime = HourBaseStartDateTime
        ParamsStruct.HourStartSequence = HourStartSequence
        ParamsStruct.OverallHourDuration = CurrentOverallDuration
        ' The hour's total is written only when the walk covered the whole hour; that write counts
        ' as a change on its own, so it forces the save below when WriteTimingChanges is set.
        ParamsStruct.WriteOverallHourDuration = (params.StartSequenceIndex = 0) Or params.RecalculateEntireHourDuration
        params.WriteTimingParams = ParamsStruct
        If ParamsStruct.WriteOverallHourDuration Then params.RetChangesMade = True

        'save results
        If params.WriteTimingChanges And params.RetChangesMade Then
            WriteItemTimingChanges(ParamsStruct, silentMode)
        End If

        ' No marker found and the walk reached the end: the next event is the following hour's
        ' start, e.g. an hour based at 10:00 UTC gives 11:00 UTC, index 0, type HourEnd.
        If (ItemIndex >= Items.Count) And (Not FoundSequenceHour) Then
            params.RetNextTimeEventDateTimeUtc = HourBaseStartDateTime.AddHours(1)
            params.RetNextTimeEventSequence = New LogItemSequence(LogItemSequence.GetSequenceBaseFromUtcDateTime(params.RetNextTimeEventDateTimeUtc), 0)
            params.RetNextTimeItemType = QaeState.NextTimeItemTypeEnum.HourEnd
        End If

        ' Minus one second means no unchained item was found, so there is no known stop.
        If Not FoundChainBreak Then TotalItemDurationUntilNextStop = TimeSpan.FromSeconds(-1)

        params.RetTotalItemDurationUntilNextStop = TotalItemDurationUntilNextStop
        params.RetDurationUntilNextHourStart = TotalItemDurationUntilNextHourStart
        params.RetTotalItemDurationUntilNextTime = TotalItemDurationUntilNextTime

        ' Handled is set and the final params copied in before the completion event is raised.
        ev.Handled = True
        ev.Params = params

        RaiseEvent HourStartTimesUpdated(Me, ev)

        DebugStr = "Finished"
        ___BRDebug.ExitMethod(DebugStr)
        Return True
    End Function

    ''' <summary>
    ''' Chooses how a sweeper plays against the next item and builds the result from both items'
    ''' markers; returns Nothing when either timing is missing, which the caller above takes as zero
    ''' impact. The next item's intro counts as starting on its media start when IntroStart equals
    ''' MediaStart with a non-zero intro, and that flag blocks the PlayDry branch.
    ''' </summary>
    Public Shared Function GetSweeperImpact(ByVal previousItemExtroLength As TimeSpan, ByVal nextItem As LogItemTiming.MediaItemTimingClass, ByVal sweeperItem As LogItemTiming.MediaItemTimingClass) As GetSweeperImpactResult
        If nextItem Is Nothing Or sweeperItem Is Nothing Then Return Nothing
        Dim playSweeperDry As Boolean = False
        If nextItem.IntroStart.Equals(nextItem.MediaStart) And nextItem.GetIntroLength > TimeSpan.Zero Then

            playSweeperDry = True
        End If

        Dim result As GetSweeperImpactResult = Nothing
        ' Example: sweeper main length 6s against a 4s intro that starts after the next item's
        ' media start gives PlayDry with 6s and zero; a sweeper with an intro end also lands here.
        If Not playSweeperDry And ((sweeperItem.IntroEnd > TimeSpan.Zero) Or (sweeperItem.GetMainLength() > nextItem.GetIntroLength)) Then
            result = New GetSweeperImpactResult(GetSweeperImpactResult.SweeperStyleEnum.PlayDry, sweeperItem.GetMainLength, TimeSpan.Zero)
        ElseIf sweeperItem.IntroEnd > TimeSpan.Zero Then
            Dim sweepLength = sweeperItem.ExtroStart - sweeperItem.IntroEnd
            If nextItem.GetIntroLength() > sweepLength Then
                result = New GetSweeperImpactResult(GetSweeperImpactResult.SweeperStyleEnum.StartBeforeItem, sweeperItem.IntroEnd - sweeperItem.MediaStart, sweepLength)
            Else
                result = New GetSweeperImpactResult(GetSweeperImpactResult.SweeperStyleEnum.StartBeforeItem, sweeperItem.GetMainLength - (nextItem.IntroEnd - nextItem.MediaStart), nextItem.GetIntroLength)
            End If
        ElseIf nextItem.GetIntroLength > sweeperItem.GetMainLength Then
            result = New GetSweeperImpactResult(GetSweeperImpactResult.SweeperStyleEnum.StartAfterItem, TimeSpan.Zero, sweeperItem.GetMainLength)
        Else
            result = New GetSweeperImpactResult(GetSweeperImpactResult.SweeperStyleEnum.StartBeforeItem, sweeperItem.GetMainLength - (nextItem.IntroEnd - nextItem.MediaStart), nextItem.GetIntroLength)
        End If
        Return result
    End Function
#End Region


End Class
