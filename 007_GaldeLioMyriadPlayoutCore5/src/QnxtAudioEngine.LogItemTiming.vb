Imports System.Data.SqlClient
Imports System.Threading
Imports System.Transactions
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Extensions
Imports GaldeLio.HardwareServiceCore5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.Notifications
Imports GaldeLio.MyriadDatabaseCore5.Schedule
Imports GaldeLio.MyriadMediaEngineCore5
Imports Newtonsoft.Json

Partial Public Class QnxtAudioEngine
    Inherits QaeBase
    Implements IQae

    ''' <summary>
    ''' Do not call this from any part of the system which will be blocking the QAE worker thread. 
    ''' Use RequestUpdateLogItemTiming instead. This routine exists because it needs to run outside 
    ''' of the main worker thread to ensure that the worker thread doesn't get stuck while waiting for it to complete
    ''' </summary>
    ''' <param name="params"></param>
    ''' <param name="token"></param>
    ''' <returns></returns>
    Private Async Function UpdateLogItemTimingInternalAsync(params As UpdateLogItemTimingParamsStruct, runDelayed As Boolean, token As CancellationToken) As Task(Of Boolean)
        EnterMethod2(DebugMode.Normal, $"StationId:{StationId}, runDelayed:{runDelayed}")
        ' The request flag is cleared on entry rather than on exit. A request made while this run
        ' is in progress therefore stays set.
        _UpdateLogItemTimingRequested = False
        Dim sWAutotrimRunning As Stopwatch = Stopwatch.StartNew


        Dim database As MyriadDatabase = TryCast(_MyriadDatabase, MyriadDatabase)


        If database Is Nothing Then
            ExitMethod2(DebugMode.Normal, "Not a full Myriad DB object")
            Return False
        End If


        Dim qaeState As QaeState = If(params.OverrideQaeState, _QaeState)
        If FullLog Is Nothing OrElse qaeState Is Nothing OrElse SegEditMode Then
            ExitMethod2(DebugMode.Normal, "Not a full Myriad Log object/No QaeState/SegEdit mode")
            Return False
        End If

        Dim autoTrimSettings As StationSettings.AutoTrimSettings = _Log.StationSettings.AutoTrim

        'This is the start item we want to use for calculating the impact of the autoTrim process
        Dim baseItemSequence As LogItemSequence = qaeState.MainItemSequence

        Dim baseStartTiming As ILog.UpdateStartTimesStructure

        _UpdatingLogItemTimingStatus = UpdatingLogItemTimingStatusEnum.PreFirstWrite
        Append($"StationId: {FullLog.StationId}", DebugMode.Normal, DebugIndent.None)
        'This is a new function to make sure that the Qae has the length of all the split items before we continue the process.
        If _SplitManagerConnection IsNot Nothing AndAlso _SplitManagerConnection.IsConnected Then
            '* if we don't have a length from the split manager connection, and there is work to do, then we need to wait
            '* if a split length request is in progress and we have no lengths for the next X hours
            '* then we can wait up to a second or two to see if we get any more lengths

            Dim waitForLength As Boolean = False
            Select Case SplitLengthsRequest.LengthsNeeded
                Case SplitLengthsRequestStructure.LengthsNeededEnum.Needed
                    ' With lengths merely Needed, this waits only if the current item has more
                    ' than MinimumCalculationDuration left. The 100 ms delay is paid before the
                    ' wait is requested. UrgentlyNeeded and SplitTimingUpdateNeeded always wait.
                    If qaeState.MainItemTimeRemaining > _Log.StationSettings.Qae.MinimumCalculationDuration Then
                        'We will give a little bit of time for the lengths to come back here
                        Await Task.Delay(100)
                        waitForLength = True
                    End If
                Case SplitLengthsRequestStructure.LengthsNeededEnum.UrgentlyNeeded
                    waitForLength = True
            End Select
            If params.SplitTimingUpdateNeeded Then waitForLength = True
            If waitForLength Then

                Append("Controlling Network so Requesting Split Lengths", DebugMode.Normal, DebugIndent.None)
                SplitLengthsRequest.Reset()

                Dim startItemSeq As LogItemSequence = baseItemSequence

                Dim sW As Stopwatch = Stopwatch.StartNew()
                Dim waitResult As Boolean = Await RequestSplitItemLengthsAsync(startItemSeq, CShort(_Log.StationSettings.Split.NumberHoursToQuery))

                If waitResult Then
                    'If the split manager isn't connected then we will not run this code, and SplitItemLengthRequest will return false
                    Dim timeOutTime As Date = Date.UtcNow.AddSeconds(5)
                    ' This polls every millisecond for at most five seconds. Thread.Sleep blocks
                    ' the current thread rather than yielding, which is one reason this routine
                    ' must stay off the QAE worker thread.
                    While Date.UtcNow <= timeOutTime And Not SplitLengthsRequest.RecievedMinimum
                        '* wait for the minimum needed to complete.
                        Thread.Sleep(1)
                    End While

                End If
                sW.Stop()

                ' The flag is cleared only when the minimum arrived. Otherwise the next run sees
                ' the lengths still needed and requests them again.
                If SplitLengthsRequest.RecievedMinimum Then SplitLengthsRequest.LengthsNeeded = SplitLengthsRequestStructure.LengthsNeededEnum.NotNeeded

            End If
        End If

        '* Now that we have all the length information, we can re-calculate the start times etc.
        '* this will let us work out how much time we have left
        baseStartTiming = New ILog.UpdateStartTimesStructure() With {.StartSequenceBase = baseItemSequence.SequenceBase}

        If params.LogIsEdited Then
            baseStartTiming.RecalculateEntireHourDuration = True
        End If
        baseStartTiming.StartSequenceIndex = baseItemSequence.SequenceIndex


        baseStartTiming.UseAutoFadeInfo = True
        baseStartTiming.CalledByQae = True
        ' This first pass only calculates. Its start-time changes are written either by
        ' WriteItemTimingChanges on an early exit or by the final recalculation, which writes.
        baseStartTiming.WriteTimingChanges = False
        ' Durations are measured from the end of the current item. The time left in the log is
        ' therefore the current item's remaining time plus BaseTimeRemain.
        baseStartTiming.BaseStartDateTimeUtc = qaeState.MainItemEndDateTimeUtc


        Append("Updating Hour Start Times", DebugMode.Normal, DebugIndent.None)

        If Not FullLog.UpdateHourStartTimes(baseStartTiming, params.SilentMode) Then
            ExitMethod2(DebugMode.Normal, "Failed to do initial check and read of timing information")
            Return False
        End If

        Dim forceFadeLastItem As Boolean = False
        Dim waitForTimePointBeforeFading As Boolean = True
        Dim doTimeStretch As Boolean = False

        doTimeStretch = (autoTrimSettings.EnableTimeStretch AndAlso SmoothStream5.AudioPlayer.SMXVersion = SmoothStream5.AudioPlayer.SmxVersionEnum.V3)

        Dim changesMadeInTiming As Boolean = baseStartTiming.RetChangesMade

        'This should be the max item duration before our next time point, assuming that the 'first' items have no fade            
        Dim maxLengthAvailableFromItemImpact As TimeSpan = TimeSpan.Zero


        qaeState.BaseTimeRemain = baseStartTiming.RetTotalItemDurationUntilNextTime
        qaeState.BaseTimeToNextStop = baseStartTiming.RetTotalItemDurationUntilNextStop
        Append("Upd. complete - time remaining after current item=" & qaeState.BaseTimeRemain.ToString & " (" & qaeState.BaseTimeRemain.TotalSeconds & " secs)", DebugMode.Normal, DebugIndent.None)


        qaeState.NextTimeItemSequence = baseStartTiming.RetNextTimeEventSequence
        qaeState.NextTimeItemDateTimeUtc = baseStartTiming.RetNextTimeEventDateTimeUtc
        qaeState.NextTimeItemType = baseStartTiming.RetNextTimeItemType

        'This is used to set the "current" time availability
        Select Case baseStartTiming.RetNextTimeItemType
            ' A PreHourHook moves the target earlier by its early duration and turns off fading
            ' entirely. Only dropping and stretching then apply.
            Case QaeState.NextTimeItemTypeEnum.ACTime
                forceFadeLastItem = autoTrimSettings.ForceFadeLastItemBeforeAbTime
            Case QaeState.NextTimeItemTypeEnum.HourEnd
                forceFadeLastItem = autoTrimSettings.ForceFadeLastItemBeforeHourEnd
            Case QaeState.NextTimeItemTypeEnum.PreHourHook
                forceFadeLastItem = False
                waitForTimePointBeforeFading = False
                maxLengthAvailableFromItemImpact = baseStartTiming.RetNextTimeEarlyDuration
            Case Else
                forceFadeLastItem = False
        End Select

        ' Listeners first see the untrimmed timings. A second update follows after trimming.
        RaiseEvent QaeStateTimingUpdated(Me, EventArgs.Empty)

        Dim initialCalculationsOK As Boolean = True

        If qaeState.Mode <> DbCoreShared.QaeModeEnum.AutoFade Or
                (Not params.IgnoreRealtimeStatus AndAlso (_OnAirControl Is Nothing OrElse Not _OnAirControl.IsController)) Then
            '* We don't need to do anything 
            Append("Not using AutoFade or don't have control so no further work", DebugMode.Normal, DebugIndent.None)
            initialCalculationsOK = False
        ElseIf Not params.AllowAutofadeCalculations Then
            Append("Not allowed to do AutoFade calculations so no further work", DebugMode.Normal, DebugIndent.None)
            initialCalculationsOK = False
        Else

            '* Do we have enough information to do any more 
            If qaeState.NextTimeItemSequence.SequenceBase = 0 Or qaeState.NextTimeItemDateTimeUtc.Year < 2000 Then
                Append($"No next time point item reference ({qaeState.NextTimeItemSequence.SequenceBase}) or time point {qaeState.NextTimeItemDateTimeUtc.Year}", DebugMode.Normal, DebugIndent.None)
                initialCalculationsOK = False
            ElseIf Not params.IgnoreRealtimeStatus And qaeState.MainItemTimeRemaining < _Log.StationSettings.Qae.MinimumCalculationDuration Then
                '* we don't have enough time on the current item to do anything
                Append("Not enough time left on current item so no further work", DebugMode.Normal, DebugIndent.None)
                initialCalculationsOK = False

            End If

        End If

        ' A delayed run writes its first-pass timings now. So does a run that will go no further.
        ' Otherwise the final recalculation writes them.
        If (Not initialCalculationsOK Or runDelayed) AndAlso changesMadeInTiming Then
            'Write any changes that have been made in the hour timings to the log item so that they end up in the database.
            'Only write the timing changes before we have completed our own calculations if we are running the AutoTrim 'Delayed'
            'This blocks our real-time feedback which we want to give asap when in auto trim mode
            FullLog.WriteItemTimingChanges(baseStartTiming.WriteTimingParams, params.SilentMode)
        End If

        ' Having no AutoTrim work to do counts as success, so this returns True.
        If Not initialCalculationsOK Then
            sWAutotrimRunning.Stop()

            ExitMethod2(DebugMode.Normal, $"StationId:{StationId}, Not doing any AutoTrim work, timeTaken={sWAutotrimRunning.ElapsedMilliseconds}ms")
            Return True
        End If

        If runDelayed Then
            Append($"Waiting for 750ms cancel state: {token.IsCancellationRequested}", DebugMode.Normal, DebugIndent.None)
            ' Task.Delay with a token ends as a cancelled task when the token fires. A
            ' cancellation during this wait therefore reaches the caller as an
            ' OperationCanceledException instead of the True return below.
            Await Task.Delay(750, token)
        End If

        Append($"Resuming UpdatingLogItemTiming for station {StationId}", DebugMode.Normal, DebugIndent.None)

        If token.IsCancellationRequested Then
            sWAutotrimRunning.Stop()

            ExitMethod2(DebugMode.Normal, $"StationId:{StationId}, Not doing any AutoTrim work, (cancelled), timeTaken={sWAutotrimRunning.ElapsedMilliseconds}ms")
            Return True
        End If
        ' This is the preparation and delay time. It is subtracted from the total to report the
        ' time spent trimming.
        Dim guaranteedTime As Long = sWAutotrimRunning.ElapsedMilliseconds


        _UpdatingLogItemTimingStatus = UpdatingLogItemTimingStatusEnum.Processing

        '* Now we can start to look at re-calaculating what we are going to put in there
        Append("AutoTrim Processing, clearing fade/drop lists", DebugMode.Normal, DebugIndent.None)

        Try

            ' Serialising the settings is only diagnostic, so a failure here is ignored.
            If DebugEnabled Then Append($"AutoTrim Settings: {JsonConvert.SerializeObject(autoTrimSettings)}", DebugMode.Normal, DebugIndent.None)

        Catch ex As Exception
            'We don't really want this to throw. The problem is usually that the PlayoutSettings have been corrupted or modified by the user in the station.settings.xml file
            'This would usually happen when opening a standard Playedit Log in Playout
        End Try

        ' Local copies let the hour clamp and registry offset move the target without changing
        ' qaeState. Autofill still separates from the unadjusted qaeState time.
        Dim nextTimeDateTimeUtc As Date = qaeState.NextTimeItemDateTimeUtc
        Dim nextTimeItemType As QaeState.NextTimeItemTypeEnum = qaeState.NextTimeItemType

        '* First we will look for the next stop time we can use in Log Timer
        If nextTimeDateTimeUtc <= Date.MinValue Then
            sWAutotrimRunning.Stop()

            ExitMethod2(DebugMode.Normal, "qae no longer has a NextTimeItemDateTimeUtc")
            Return True
        End If

        If nextTimeItemType = QaeState.NextTimeItemTypeEnum.Unassigned Or nextTimeItemType = QaeState.NextTimeItemTypeEnum.HourEnd Then

            ' Both the date and the hour are compared because the same hour on another day also
            ' has to be clamped.
            If nextTimeDateTimeUtc.Date <> qaeState.CurrentHourDateTimeUtc.Date Then
                ' The next time point of an HourEnd or unassigned item must lie in the current
                ' hour. When it falls in another day or hour it is clamped to one millisecond
                ' before the hour ends: 14:00:00 becomes 14:59:59.999.
                nextTimeDateTimeUtc = qaeState.CurrentHourDateTimeUtc.AddSeconds(3599.999)
            ElseIf nextTimeDateTimeUtc.Hour <> qaeState.CurrentHourDateTimeUtc.Hour Then
                nextTimeDateTimeUtc = qaeState.CurrentHourDateTimeUtc.AddSeconds(3599.999)
            End If
        End If



        ' A time point at index 0 of its hour is aimed early by a registry offset of 200 ms by
        ' default. 15:00:00.000 becomes 14:59:59.800. A negative value moves it later, and 0
        ' leaves it unchanged.
        If qaeState.NextTimeItemSequence.SequenceIndex = 0 Then
            Dim timingOffsetRegKey As String = PlayoutSettingsCore.SharedHkcuRegistryKey & "\QAE"

            Dim timingOffsetValueName As String = "HourStartTimingPreOffsetMsec"
            Dim timingOffset As Integer = BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKEY_CURRENT_USER, timingOffsetRegKey, timingOffsetValueName, 200)
            If timingOffset <> 0 Then nextTimeDateTimeUtc = nextTimeDateTimeUtc.AddMilliseconds(-1 * timingOffset)
        End If

        'This is the first step of the process where we work out how much the main item can be trimmed by on it's own
        Dim mainItemTimeRemaining As TimeSpan = qaeState.MainItemTimeRemaining
        Dim mainItemTimePlayed As TimeSpan = qaeState.MainItemTimePlayed

        Dim adjustedTimeToNextTime As TimeSpan
        If params.IgnoreRealtimeStatus AndAlso params.OverrideQaeState IsNot Nothing Then
            ' With an override state and realtime ignored, "now" is the override's
            ' CurrentHourDateTimeUtc. This allows a calculation for a simulated moment.
            adjustedTimeToNextTime = nextTimeDateTimeUtc.Subtract(params.OverrideQaeState.CurrentHourDateTimeUtc)
        Else
            adjustedTimeToNextTime = nextTimeDateTimeUtc.Subtract(Date.UtcNow)
        End If


        '* These variables only contain valid data at this point
        Dim baseTimingToNextTime As TimeSpan = qaeState.BaseTimeRemain
        Dim totalTimeLeftInLog As TimeSpan = mainItemTimeRemaining + baseTimingToNextTime

        '*  note that with SMX transition to a new non-ad item may take anything from 0 to 5 seconds
        '* but ideally we should shut up in less than 1.0 seconds
        Append("Next time Type             : " & nextTimeItemType.ToString & " '" & nextTimeDateTimeUtc.ToLocalTime & "' (early: " & maxLengthAvailableFromItemImpact.TotalSeconds & " secs)", DebugMode.Normal, DebugIndent.None)
        Append("Time req to next time      : " & adjustedTimeToNextTime.ToString & " (" & adjustedTimeToNextTime.TotalSeconds & " secs)", DebugMode.Normal, DebugIndent.None)
        Append("CurrentItem Time remaining : " & mainItemTimeRemaining.ToString & " (" & mainItemTimeRemaining.TotalSeconds & " secs)", DebugMode.Normal, DebugIndent.None)
        Append("CurrentItem Time Played    : " & mainItemTimePlayed.ToString & " (" & mainItemTimePlayed.TotalSeconds & " secs)", DebugMode.Normal, DebugIndent.None)
        Append("Time remain in Log         : " & totalTimeLeftInLog.ToString & " (" & totalTimeLeftInLog.TotalSeconds & " secs)", DebugMode.Normal, DebugIndent.None)


        '* Create the list of all we have to match and shove the last item in
        '* If something isn't an item with length, then we need to ignore it.
        Dim itemsStillInLog As List(Of LogItemTiming)
        If baseStartTiming.RetNextTimeEventSequence.Reference > 0 Then
            itemsStillInLog = baseStartTiming.LogItemTimings.Where(Function(i) Not i.ItemSequence.IsAfter(baseStartTiming.RetNextTimeEventSequence)).ToList
        Else
            itemsStillInLog = baseStartTiming.LogItemTimings
        End If

        ' This keeps the items from the base item up to and including the next time event. The
        ' base item itself stays in the list.
        itemsStillInLog = itemsStillInLog.Where(Function(li) li.ItemSequence.IsAtLeast(baseItemSequence)).ToList


        ' An empty item list is a failure and returns False.
        If itemsStillInLog Is Nothing Then
            ExitMethod2(DebugMode.Normal, "No Items were found in the Log")
            Return False
        ElseIf itemsStillInLog.Count <= 0 Then
            ExitMethod2(DebugMode.Normal, "No Items were returned by querying the Log")
            Return False
        End If

        '* If nothing left to trim or fade then just exit
        If Not params.ForceRecalculate Then

            '* We also don't really want to try to restore items too much above the stopTime (Approx 1s)
            Dim minAcceptableLogRemain As TimeSpan = adjustedTimeToNextTime - maxLengthAvailableFromItemImpact - TimeSpan.FromSeconds(0.15F)
            Dim maxAcceptableLogRemain As TimeSpan = adjustedTimeToNextTime + TimeSpan.FromSeconds(0.15F)

            If IsInRange(totalTimeLeftInLog, minAcceptableLogRemain, maxAcceptableLogRemain) Then
                'We have an acceptable amount of time left
                If changesMadeInTiming Then
                    FullLog.WriteItemTimingChanges(baseStartTiming.WriteTimingParams, params.SilentMode)
                End If
                sWAutotrimRunning.Stop()

                ExitMethod2(DebugMode.Normal, $"StationId:{StationId}, No AutoTrim work required, timeTaken={sWAutotrimRunning.ElapsedMilliseconds}ms")
                Return True
            End If
        End If


        '* Make Autotrim Start of timing calculations are happening.
        Dim ea As New AutoTrimProcessEventArgs With {.AutoTrimmedHourUtc = baseItemSequence.SequenceBaseDateTimeUtc}
        ' Every return after this raises either AutoTrimAbandoned or AutoTrimFinished.
        RaiseEvent AutoTrimStarting(Me, ea)

        ' From here the flag covers only changes made by this run's restore, fill, drop, stretch
        ' and fade. It decides whether the run is abandoned and whether the active items are
        ' refreshed.
        changesMadeInTiming = False

        Dim timeStillToReinstateOrFade As TimeSpan = adjustedTimeToNextTime - maxLengthAvailableFromItemImpact - totalTimeLeftInLog
        Append("Time Still to add/reinstate: " & timeStillToReinstateOrFade.ToString & " (" & timeStillToReinstateOrFade.TotalSeconds & " secs)", DebugMode.Normal, DebugIndent.None)

        'Firstly we restore the previously faded or trimmed items...

        For listIndex As Integer = 0 To itemsStillInLog.Count - 1

            Dim lit As LogItemTiming = itemsStillInLog(listIndex)
            Dim itemSequence As LogItemSequence = lit.ItemSequence

            If itemSequence.IsAfter(qaeState.NextTimeItemSequence) Then
                'We shouldn't be allowing the next item after our next break point to start, so let's exit
                Exit For
            End If

            If (lit.ItemStatus And LogItemStatusEnum.Played) <> 0 Then
                'This is not playable so ignore completely
            ElseIf lit.MediaItemTiming Is Nothing OrElse Not lit.MediaItemTiming.HasLength Then
                'No audio to fade/trim/'reinstate
            Else
                ' This item has been faded or trimmed previously - how much fade/trim time was it originally carrying?    
                '* Get the relative extro time to use for the restore value
                Dim restoreTrimValue As ULITChangeTypeEnum = ULITChangeTypeEnum.None

                ' The status mask is used as a Boolean, so any set Dropped bit counts.
                If (lit.ItemStatus And LogItemStatusEnum.Dropped) Then
                    restoreTrimValue = ULITChangeTypeEnum.Dropped
                ElseIf lit.AutoTrimMode <> LogItem.AutoTrimModeEnum.None Then
                    restoreTrimValue = ULITChangeTypeEnum.Trimmed
                End If

                Dim preTrimExtroTime As TimeSpan

                Select Case restoreTrimValue

                    Case ULITChangeTypeEnum.None
                        'Nothing to restore for this item
                        Continue For
                    Case ULITChangeTypeEnum.Dropped
                        preTrimExtroTime = TimeSpan.Zero
                    Case Else

                        ' This must be read before the trim fields are cleared below. The restored
                        ' length is the difference between this value and the extro read after
                        ' clearing.
                        preTrimExtroTime = lit.GetEffectiveRelativeExtro(True)
                End Select

                ' Index 0 is the item the engine is running now. For that item the stretch play
                ' rate and the other mode bits are kept, and only the pass-through fade bit is
                ' cleared. Any other index, including whatever is returned for an item not in the
                ' active list, resets the play rate to 1.
                Dim liOnAirIndex As Integer = GetQaeItemIndex(itemSequence.Reference)

                If restoreTrimValue = ULITChangeTypeEnum.Dropped Then
                    lit.SaveStatus = LogItemTiming.SaveStatusEnum.NeedsUpdate
                    lit.ItemStatus = lit.ItemStatus And Not LogItemStatusEnum.Dropped
                    lit.AutoTrim = Nothing
                    lit.AutoTrimMode = LogItem.AutoTrimModeEnum.None
                    If liOnAirIndex <> 0 Then
                        lit.AutoTrimPlayRate = 1
                    End If
                Else
                    lit.SaveStatus = LogItemTiming.SaveStatusEnum.NeedsUpdate
                    lit.ItemStatus = lit.ItemStatus And Not LogItemStatusEnum.Dropped
                    If liOnAirIndex = 0 Then
                        lit.AutoTrimMode = lit.AutoTrimMode And Not LogItem.AutoTrimModeEnum.SmxFadePassThrough
                    Else
                        lit.AutoTrimMode = LogItem.AutoTrimModeEnum.None
                        lit.AutoTrimPlayRate = 1
                    End If
                    lit.AutoTrim = Nothing
                End If

                'We only need to 'restore' the trim/dropped length for audio that is 'after The Current one running on air now'
                Dim restoredLength As TimeSpan = lit.GetEffectiveRelativeExtro(True) - preTrimExtroTime

                '* find out how much we can reinstate this item
                changesMadeInTiming = True
                If restoreTrimValue = ULITChangeTypeEnum.Trimmed Then
                    Append($"FirstRestore: Unfaded/unstretched {lit.ToString()} - Restored {restoredLength.ToString()} ({restoredLength.TotalSeconds} secs) ", DebugMode.Normal, DebugIndent.None)
                    'On Air Log
                    If Not itemSequence.IsSameSequence(baseItemSequence) Then

                        If itemSequence.IsAfter(baseItemSequence) Then
                            ' The base item itself is never added here. Its length comes from
                            ' qaeState.MainItemTimeRemaining, which is read again after this loop.
                            baseTimingToNextTime += restoredLength
                        End If
                    End If
                Else

                    'This item has been dropped entirely so we need to know if there is an empty that had more of an effect on it's length.
                    Dim fullDropLength As TimeSpan = lit.MediaItemTiming.GetMainLength()

                    '* if this item is a sweeper then we need to wait until we know how much the sweeper impact was before changing
                    'the next item's length
                    If lit.ChainType = LogItemChainTypeEnum.Sweeper And listIndex < itemsStillInLog.Count - 1 Then
                        '* find the main time of that item, and the sweeper impact
                        Dim sweeperImpact As MyriadLog.GetSweeperImpactResult = MyriadLog.GetSweeperImpact(TimeSpan.Zero, itemsStillInLog(listIndex + 1).MediaItemTiming, lit.MediaItemTiming)

                        If sweeperImpact IsNot Nothing AndAlso sweeperImpact.SweeperImpact >= TimeSpan.Zero Then

                            fullDropLength = sweeperImpact.SweeperImpact
                        End If
                    End If


                    Append($"Restored {lit.ItemTitle} {fullDropLength.ToString()} ({fullDropLength.TotalSeconds} secs)", DebugMode.Normal, DebugIndent.None)

                    If itemSequence.IsAfter(baseItemSequence) Then
                        baseTimingToNextTime += fullDropLength
                    End If
                End If

                ' And notify the server of the change - just wait on the result here we don't need to keep going.
                Await ChangeQaeItemAutoFadeAsync(itemSequence.Reference, lit.AutoTrimMode, lit.AutoTrim, lit.AutoTrimPlayRate)

            End If


        Next


        mainItemTimeRemaining = qaeState.MainItemTimeRemaining
        totalTimeLeftInLog = mainItemTimeRemaining + baseTimingToNextTime


        Append("CurrentItem Time remaining: " & mainItemTimeRemaining.ToString & " (" & mainItemTimeRemaining.TotalSeconds & " secs)", DebugMode.Normal, DebugIndent.None)
        Append("Next time Type             : " & nextTimeItemType.ToString & " '" & nextTimeDateTimeUtc.ToLocalTime & "' (early: " & maxLengthAvailableFromItemImpact.TotalSeconds & " secs)", DebugMode.Normal, DebugIndent.None)
        Append("Time req to next time      : " & adjustedTimeToNextTime.ToString & " (" & adjustedTimeToNextTime.TotalSeconds & " secs)", DebugMode.Normal, DebugIndent.None)
        Append("Time remain in Log         : " & totalTimeLeftInLog.ToString & " (" & totalTimeLeftInLog.TotalSeconds & " secs)", DebugMode.Normal, DebugIndent.None)

        '* Now need to check for more things that could be trimmed
        '* MainAutoTrim process has completed, now see if we can fade or drop enough items to fill the gap
        Dim stretchableTrimmableItems As List(Of LogItemTiming) = GetStretchableItems(qaeState, itemsStillInLog, doTimeStretch)

        '* AutoFill is now also enabled - we want to do this just before starting to drop songs.
        '* this is done before fading or trimming

        If autoTrimSettings.AutoFillMode <> StationSettings.AutoFillModeEnum.NoAutoFill Then
            Dim doAutoFill As Boolean = False
            Dim minFillLength As TimeSpan

            'Called based only on the amount of time without stretching
            minFillLength = adjustedTimeToNextTime - maxLengthAvailableFromItemImpact - totalTimeLeftInLog
            Dim maxStretchableDuration As TimeSpan


            If doTimeStretch AndAlso stretchableTrimmableItems.Count > 0 Then

                'We want to use this less, need to change the calculations bellow to remove any
                'fades if we are stretching
                maxStretchableDuration = GetMaximumStretchableAmount(stretchableTrimmableItems, autoTrimSettings)
                ' Stretch that could absorb part of the gap reduces the fill needed. With 180 s to
                ' the time point, 170 s of log and 4 s of possible stretch, 6 s must be filled.
                ' Only gaps over 2 s are filled.
                minFillLength -= maxStretchableDuration

            Else
                minFillLength = adjustedTimeToNextTime.Subtract(totalTimeLeftInLog) - maxLengthAvailableFromItemImpact
            End If

            'Now we know the smallest length item which can be used to fill the space

            If minFillLength > TimeSpan.FromSeconds(2) Then doAutoFill = True

            If doAutoFill Then

                Dim autoFillClock As Clock = Nothing

                Dim station As StationInfo = Nothing
                database.Stations.TryGetValue(StationId, station)
                ' Clock assignments are read for the family station, falling back to this station
                ' when it is not in the database list.
                Dim uiStationId As Integer = If(station IsNot Nothing, station.FamilyStationId, StationId)

                Append($"Using AutoFill for for family station {uiStationId}", DebugMode.Normal, DebugIndent.None)
                Dim clockAssignmentSetRef As Integer = database.ScheduleStorage.ReadDefaultClockAssignmentSetReference(uiStationId, SilentMode)

                Dim clockAssignmentItem As ClockAssignmentItem

                If clockAssignmentSetRef > 0 Then
                    clockAssignmentItem = database.ScheduleStorage.ReadClockAssignmentForHour(clockAssignmentSetRef, qaeState.CurrentHourDateTimeUtc, SilentMode)
                    If clockAssignmentItem IsNot Nothing Then
                        autoFillClock = database.ScheduleStorage.ReadClock(clockAssignmentItem.ClockInfo.ClockReference, _Log.AttributesStationId, False, params.SilentMode)
                    End If
                End If


                If autoFillClock IsNot Nothing Then
                    Append("AutoFill Using " & autoFillClock.ClockName, DebugMode.Normal, DebugIndent.None)
                    '* Work out the place to insert
                    'We insert before the last song that doesn't have a link
                    Dim insertBeforeItemSequence As LogItemSequence = qaeState.NextTimeItemSequence
                    Dim previousLinkExists As Boolean = False
                    ' This walks back from the end, stopping before index 0. Each trailing
                    ' non-song item moves the insertion point in front of itself. A song directly
                    ' followed by a link does the same, but the link itself never becomes the
                    ' insertion point. The walk stops at the first song with no link after it, so
                    ' the fill lands straight after that song and never splits a song from its
                    ' link.
                    For i As Integer = itemsStillInLog.Count - 1 To 1 Step -1

                        If itemsStillInLog(i) IsNot Nothing Then

                            With itemsStillInLog(i)
                                Select Case .ItemType
                                    Case MyriadItemTypes.Song
                                        If Not previousLinkExists Then Exit For
                                        previousLinkExists = False
                                    Case MyriadItemTypes.Link
                                        previousLinkExists = True
                                        Continue For
                                    Case Else
                                        previousLinkExists = False
                                End Select
                                insertBeforeItemSequence = .ItemSequence
                            End With

                        End If
                    Next
                    Append($"insertBeforeItemSequence={insertBeforeItemSequence.ToString()}", DebugMode.Normal, DebugIndent.None)

                    autoFillClock.ClockType = Clock.ClockTypeEnum.Log
                    With autoFillClock.Settings
                        .UseAutoAddLinkInterval = False
                        .UseStartAutoHook = False
                        .UseStartWithMediaId = False
                        .UseFinishWithMediaId = False
                        ' MinimumDuration makes the scheduler choose at least the calculated gap.
                        ' The clock's automatic links, hooks and media IDs are switched off for
                        ' the fill.
                        .MinimumDuration = minFillLength
                    End With

                    Try

                        Dim scheduler As Scheduler = New Scheduler(database.ScheduleStorage, StationId)

                        Await scheduler.LoadFromDatabaseAsync(True, params.SilentMode)

                        ' The chosen items are placed in the current hour. All scheduling rules
                        ' may be broken.
                        Dim schedulerArg As New Scheduler.ChooseItemsParams With {
                            .Clock = autoFillClock,
                            .StationId = StationId,
                            .AttributesStationId = _Log.AttributesStationId,
                            .DestinationDateTimeUtc = qaeState.CurrentHourDateTimeUtc,
                            .DateTimeUtcToSeparateFrom = qaeState.NextTimeItemDateTimeUtc,
                            .ExpectedUse = Scheduler.ChooseItemsParams.ExpectedUseEnum.Timing,
                            .ForceAllRulesToBeBreakable = True,
                            .ReturnRejectedItems = _Log.StationSettings.Scheduling.KeepTestedItemsList,
                            .SilentMode = params.SilentMode}
                        Dim chosenItems As LogItems

                        chosenItems = Await scheduler.ChooseItemsBasicAsync(schedulerArg)

                        If chosenItems Is Nothing OrElse chosenItems.Count <= 0 Then
                            Append("Didn't 'Choose' any items", DebugMode.Normal, DebugIndent.None)
                        Else
                            Append("'Chose' " & chosenItems.Count & " items", DebugMode.Normal, DebugIndent.None)

                            Dim newItems As New List(Of LogItem)
                            'We want to insert the chosen items just before the end of the list
                            For Each mi As LogItem In chosenItems
                                If MediaEngCoreShared.IsMyriadTypePlayable(mi.ItemType, True) Then
                                    'Test that the item we have selected will fit into the log as expected
                                    Dim testItem As LogItem = mi
                                    testItem.ItemFlags = testItem.ItemFlags Or LogItemFlagsEnum.AutoAdded
                                    testItem.SaveNeeded = True
                                    totalTimeLeftInLog += testItem.EffectiveMainLength
                                    baseTimingToNextTime += testItem.EffectiveMainLength
                                    'Make sure the logref is going to be correct
                                    testItem.ItemSequence = FullLog.GetInsertSequenceBefore(insertBeforeItemSequence, True, params.SilentMode)

                                    changesMadeInTiming = True
                                    If FullLog.WriteNewItem(mi, False, params.SilentMode) Then
                                        'The item is going in an hour which is covered by our list of logitem timings so let's 
                                        'add it in.
                                        Dim newInsertIndex As Integer = LogItemTiming.IndexOfLogReference(itemsStillInLog, insertBeforeItemSequence.Reference)
                                        If newInsertIndex >= 0 Then
                                            ' Inserting at the current index of the insertion
                                            ' point pushes that point back one place each time.
                                            ' Successive fill items therefore stay in the order
                                            ' the scheduler chose them, and the list stays in log
                                            ' order.
                                            itemsStillInLog.Insert(newInsertIndex, New LogItemTiming(mi))
                                        Else
                                            itemsStillInLog.Add(New LogItemTiming(mi))
                                        End If
                                        newItems.Add(mi)
                                    End If
                                Else
                                    'We don't want to insert any empties into the log, they should have their length from the 
                                    'last full non-Myriad 'relative extro' before the end of the log, and any songs they are 
                                    'meant to play before should be either automatic, effects (playing with the last), links to the next
                                    'or manual items also playing after the last one
                                End If
                            Next
                            '* Need to re-check the effect of the fill.

                            If newItems.Count > 0 Then
                                'Tell our clients about the Auto-Fill event
                                Dim nType As NotificationTypeEnum = NotificationTypeEnum.AutoFillStopRestored
                                Dim nParams() As String = {If(station IsNot Nothing, station.StationName, StationId),
                                    LogItemSequence.GetUtcDateTimeFromSequenceBase(baseItemSequence.SequenceBase).ToLocalTime.ToString,
                                    newItems.Count}
                                Dim nParamString As NotificationParams = Notifications.Manager.GetNotificationParams(nType, nParams)

                                ' The notification task is not awaited, so autofill does not wait
                                ' for delivery.
                                database.NotificationManager.TriggerNotificationAsync(NotificationTypeEnum.AutoFillStopRestored, CStr(If(station IsNot Nothing, station.FamilySettingsStationId, StationId)), nParamString)
                            End If
                            ' The stretch candidates are rebuilt so that the inserted items can be
                            ' stretched.
                            stretchableTrimmableItems = GetStretchableItems(qaeState, itemsStillInLog, doTimeStretch)

                        End If

                    Catch ex As Exception
                        ' A failure is reported and trimming carries on. Items already inserted
                        ' stay in place.
                        ReportErrorAsync($"AutoFilling the log with {autoFillClock.Settings.MinimumDuration} up to {qaeState.NextTimeItemDateTimeUtc}", ex, params.SilentMode)
                    End Try
                Else

                    Append("No AutoFill clock found", DebugMode.Normal, DebugIndent.None)
                End If
            End If

        End If

        '* Add in a stretch of the automatic items that are not already being trimmed (songs only) This will ensure that we 
        '* try to use all available stretch before starting to trim.
        Dim maxAvailableStretchAmount As TimeSpan = Nothing

        If doTimeStretch AndAlso stretchableTrimmableItems.Count > 0 Then
            maxAvailableStretchAmount = GetMaximumStretchableAmount(stretchableTrimmableItems, autoTrimSettings)
        End If

        '* Now we can start to do the trimming required.
        '* Check if we even need to run the trimming part of the algorithm. 
        '* this could happen if we still have too much item remaining in the log without any automatic fades

        If totalTimeLeftInLog + maxAvailableStretchAmount <= adjustedTimeToNextTime - maxLengthAvailableFromItemImpact + TimeSpan.FromSeconds(0.15F) And
                    Not params.ForceRecalculate And Not changesMadeInTiming Then
            '* Restore any time changes
            qaeState.BaseTimeRemain = baseTimingToNextTime
            '* nothing left to fade/trim 

            RaiseEvent AutoTrimAbandoned(Me, ea)

            ' This exit is reached when the log is still short even with all available stretch:
            ' log plus stretch is at most target - early + 0.15 s. It also requires that nothing
            ' changed and no recalculation was forced. It returns False, unlike the "nothing to
            ' do" exits.
            ExitMethod2(DebugMode.Normal, $"StationId:{StationId}, Not enough items left in log to reinstate to fill time")
            Return False
        End If

        ' A positive value means the log is still too long, and a negative value means it is
        ' short.
        Dim timeStillToShave As TimeSpan = totalTimeLeftInLog - adjustedTimeToNextTime
        Append("Time still to shave       : " & timeStillToShave.ToString & " (" & timeStillToShave.TotalSeconds & " secs)", DebugMode.Normal, DebugIndent.None)

        Dim allDroppableRuns As New Qae_AllDroppableRuns

        '* These 2 items are both re-initialised when dropping is completed
        Dim itemsStillInLogTrimmableFade As New List(Of LogItemTiming)

        'This variable will be created to track items that are linked so that they are accounted for as 1 run or not
        Dim currentAutoTrimMinSeparationValue As Integer = 1
        Dim itemsRunNumberCounter As Integer = 0
        Dim liPreRollLink As LogItemTiming = Nothing
        Dim currentDroppableRun As QAE_DroppableRun = Nothing
        '* First we work out what we are going to drop
        '* We track the drop score of each item as we go so that we know which ones we can drop, we also track the amount of time we can generally gain per drop score so that we know
        '* how many of the unimportant items (songs etc) to drop before the more important ones (link songtitles etc)
        Do Until itemsRunNumberCounter >= itemsStillInLog.Count


            Dim logTimingItem As LogItemTiming = itemsStillInLog(itemsRunNumberCounter)
            Dim lit As LogItemTiming = logTimingItem

            Dim itemSequence As LogItemSequence = lit.ItemSequence

            If itemSequence.IsAfter(qaeState.NextTimeItemSequence) Then
                'We shouldn't be allowing the next item after our next break point to start, so let's exit
                Exit Do
            End If

            If (lit.ItemStatus And LogItemStatusEnum.Played) = 0 Then

                If MediaEngCoreShared.IsMyriadTypeMediaItem(lit.EffectiveItemType) Then

                    If _Log.StationSettings.IsMyriadItemTypeTrimmable(lit.ItemType) Then

                        'This is trimmableFade as far as we are concerned
                        If lit.ItemStatus = LogItemStatusEnum.InProgress AndAlso lit.MediaItemTiming IsNot Nothing Then

                            '* Get the non-trimmed relative extro time to use for the trimmable value
                            Dim nonTrimmedRelativeExtroTime As TimeSpan = lit.GetNonTrimmedAbsoluteExtro()

                            Dim itemOnAir As QaeBaseItem = GetQaeItem(itemSequence.Reference)

                            '* We don't want to drop a link track which is currently on air. 
                            If itemOnAir Is Nothing OrElse _ActiveItems.Items.IndexOf(itemOnAir) > 0 Then

                                If (lit.ItemFlags And LogItemFlagsEnum.NeverAutoDrop) = 0 Then
                                    'This item can be trimmed, but it is not playing yet so we need to have the whole length ready to do some trim processing on if needed
                                    Dim qDRItem As New QAE_DroppableRunItem

                                    qDRItem.LogReference = logTimingItem.ItemSequence.Reference
                                    qDRItem.Flags = logTimingItem.ItemFlags
                                    ' The length runs from the media start to the untrimmed extro,
                                    ' never less than zero. An extro at 185 s with a start at 2 s
                                    ' gives 183 s.
                                    qDRItem.MainLength = CSng(Math.Max(0.0, (nonTrimmedRelativeExtroTime - lit.MediaItemTiming.MediaStart).TotalSeconds))
                                    qDRItem.UnImportance = currentAutoTrimMinSeparationValue
                                    ' A play rate other than 1 is kept only for songs already
                                    ' stretched while stretching is on.
                                    If doTimeStretch AndAlso lit.ItemType = MyriadItemTypes.Song AndAlso lit.HasAutoTrimStretch AndAlso lit.HasAutoTrimPlayRate Then
                                        qDRItem.PlayRate = CSng(lit.AutoTrimPlayRate)
                                    Else
                                        qDRItem.PlayRate = 1.0F
                                    End If

                                    If currentDroppableRun Is Nothing Then
                                        currentDroppableRun = New QAE_DroppableRun
                                        If liPreRollLink IsNot Nothing Then
                                            ' The pre-roll is attached only to the run it directly
                                            ' precedes, then released. Its length is the sweeper
                                            ' impact (not below 0) or, for a non-sweeper, its
                                            ' untrimmed relative extro.
                                            currentDroppableRun.LinkPreRollItem = liPreRollLink
                                            'We need to work out the relationship between the length of this item, and the std. relative extro of the pre-roll item
                                            If lit.ChainType = LogItemChainTypeEnum.Sweeper Then
                                                Dim sweeperImpact As MyriadLog.GetSweeperImpactResult = MyriadLog.GetSweeperImpact(TimeSpan.Zero, lit.MediaItemTiming, liPreRollLink.MediaItemTiming)

                                                If sweeperImpact IsNot Nothing Then
                                                    currentDroppableRun.LinkPreRollLength = CSng(Max(sweeperImpact.SweeperImpact.TotalSeconds, 0.0))
                                                End If
                                            Else
                                                'if this isn't waiting for a sweeper then it will start immediately after the relative extro of its pre-roll
                                                currentDroppableRun.LinkPreRollLength = CSng(liPreRollLink.GetNonTrimmedRelativeExtro().TotalSeconds)
                                            End If
                                            liPreRollLink = Nothing

                                        End If
                                        allDroppableRuns.Runs.Add(currentDroppableRun)
                                    End If

                                    currentDroppableRun.Items.Add(qDRItem)
                                    Append($"Available to Drop {lit.ToString()}, {qDRItem.ToString()}", DebugMode.Maximum, DebugIndent.None)

                                End If
                                ' DropMode is tested as a number here. Any non-zero drop mode
                                ' keeps every droppable item at UnImportance 1, so all runs
                                ' compete equally.
                                If autoTrimSettings.DropMode Then
                                    'We only run one type as we go through the list
                                    currentAutoTrimMinSeparationValue = 1
                                Else
                                    ' Each droppable item takes the current value as its
                                    ' UnImportance before the value advances. The sequence runs
                                    ' 0→2, then 1..9 go up by one, and 10 or more stays put. After
                                    ' a link or sweeper a run therefore reads 0, 2, 3, ...; after
                                    ' any other non-trimmable item it reads 1, 2, 3, .... The drop
                                    ' passes only go down to 1, so an item given 0 is never
                                    ' dropped.
                                    Select Case currentAutoTrimMinSeparationValue
                                        'First we drop all songs which have no importance assigned to them. this includes most linked tracks
                                        Case 0
                                            currentAutoTrimMinSeparationValue = 2
                                        Case Is < 10
                                            currentAutoTrimMinSeparationValue += 1
                                        Case Else

                                    End Select
                                End If
                            End If

                            If waitForTimePointBeforeFading Then
                                'This will be any item after the start of the breakItem or the currentItem started early

                                Dim moveToFadeList As Boolean = False

                                If autoTrimSettings.AutoTrimAllowFadeMode <> StationSettings.AutoTrimAllowFadeModeEnum.NoAutoTrimFade Then
                                    If autoTrimSettings.AutoTrimAllowFadeMode = StationSettings.AutoTrimAllowFadeModeEnum.FadeWherePossible Then
                                        moveToFadeList = True
                                    ElseIf lit.MediaItemTiming.Ending = MediaItem.MediaEndingEnum.SmxFade Or lit.MediaItemTiming.Ending = MediaItem.MediaEndingEnum.Fade Then
                                        moveToFadeList = True
                                    End If
                                End If
                                ' Items flagged NoAutoTrimFade are faded only when they are the
                                ' last item in the list and a fade is forced.
                                If lit.ItemFlags And LogItemFlagsEnum.NoAutoTrimFade Then
                                    If itemsStillInLog.Count = 1 AndAlso forceFadeLastItem Then
                                        moveToFadeList = True
                                    Else
                                        moveToFadeList = False
                                    End If
                                End If

                                If moveToFadeList Then

                                    Dim litItemType As MediaItem.ContentTypesEnum = lit.MediaItemTiming.ContentType
                                    ' List content is never faded, even when the fade mode allows
                                    ' it.
                                    If litItemType = MediaItem.ContentTypesEnum.MediaListAll Then
                                        'If this cannot be faded we won't take anything else it's place in the list of items which can be faded
                                        moveToFadeList = False
                                        Append($"Rejecting Fade {lit.ToString()}, due to being a List", DebugMode.Maximum, DebugIndent.None)
                                    End If
                                End If
                                If moveToFadeList Then
                                    itemsStillInLogTrimmableFade.Add(logTimingItem)
                                    Append($"Available to Fade {lit.ToString()}, Length {logTimingItem.GetNonTrimmedRelativeExtro()}", DebugMode.Maximum, DebugIndent.None)
                                End If

                            End If

                        End If
                        ' This is cleared after every trimmable item. The pre-roll check below can
                        ' set it again when the item is a droppable voice track.
                        liPreRollLink = Nothing

                    Else

                        '* This executes if we find an item that cannot be trimmed
                        currentDroppableRun = Nothing
                        'Once a location on the log has been established which cannot be dropped then nothing before that can be dropped
                        'unless either they are both even(1) or odd(0) in importance

                        If autoTrimSettings.AllowLinksToBeDroppedWhenSongsAreDropped Then
                            If lit.ItemType = MyriadItemTypes.Link Then
                                'This is a link which cannot be trimmed, any songs before this can come apart as much as they need to
                                currentAutoTrimMinSeparationValue = 0
                            Else
                                currentAutoTrimMinSeparationValue = 1
                            End If
                        Else

                            If lit.ChainType = LogItemChainTypeEnum.Sweeper Or lit.ItemType = MyriadItemTypes.Link Then
                                '* For non link items then they need to stay unless we drop everything
                                currentAutoTrimMinSeparationValue = 0
                            Else
                                currentAutoTrimMinSeparationValue = 1
                            End If
                        End If
                    End If
                End If

                '* Check if the link item itself needs to be considered as the pre-roll of the next droppable run
                If autoTrimSettings.AllowLinksToBeDroppedWhenSongsAreDropped Then
                    Select Case lit.ItemType
                        ' These break types leave the pending pre-roll unchanged. A droppable
                        ' voice track becomes the pre-roll, and anything else clears it.
                        Case MyriadItemTypes.EndBreak, MyriadItemTypes.TransBreak, MyriadItemTypes.NonStopMix, MyriadItemTypes.NewsBreak, MyriadItemTypes.InternalLink
                            'There should be no action here
                        Case MyriadItemTypes.VoiceTrack
                            'If this item cannot be dropped then the current pre-roll item stays as it is
                            If (lit.ItemFlags And LogItemFlagsEnum.NeverAutoDrop) = 0 Then
                                liPreRollLink = logTimingItem
                            End If
                        Case Else
                            liPreRollLink = Nothing
                    End Select
                End If
            End If

            itemsRunNumberCounter += 1
        Loop

        mainItemTimeRemaining = qaeState.MainItemTimeRemaining
        mainItemTimePlayed = qaeState.MainItemTimePlayed
        totalTimeLeftInLog = mainItemTimeRemaining + baseTimingToNextTime
        ' The shave is recalculated here from the running totals, which reflect the restores and
        ' autofill.
        timeStillToShave = totalTimeLeftInLog - adjustedTimeToNextTime

        Append("CurrentItem Time remaining : " & mainItemTimeRemaining.ToString & " (" & mainItemTimeRemaining.TotalSeconds & " secs)", DebugMode.Normal, DebugIndent.None)
        Append("CurrentItem Time Played    : " & mainItemTimePlayed.ToString & " (" & mainItemTimePlayed.TotalSeconds & " secs)", DebugMode.Normal, DebugIndent.None)
        Append("Next time Type             : " & nextTimeItemType.ToString & " '" & nextTimeDateTimeUtc.ToLocalTime & "' (early: " & maxLengthAvailableFromItemImpact.TotalSeconds & " secs)", DebugMode.Normal, DebugIndent.None)
        Append("Time req to next time      : " & adjustedTimeToNextTime.ToString & " (" & adjustedTimeToNextTime.TotalSeconds & " secs)", DebugMode.Normal, DebugIndent.None)
        Append("Time remain in Log         : " & totalTimeLeftInLog.ToString & " (" & totalTimeLeftInLog.TotalSeconds & " secs)", DebugMode.Normal, DebugIndent.None)
        Append("Post restore/Pre-Drop", DebugMode.Normal, DebugIndent.None)
        Append($"Available Drop/Fade count{allDroppableRuns.GetTotalItemCount()}/{itemsStillInLogTrimmableFade.Count}, still to shave:{timeStillToShave.ToString} ({timeStillToShave.TotalSeconds} secs)", DebugMode.Normal, DebugIndent.None)

        If ___BRDebug.DebugMode >= DebugMode.Maximum Then
            Try
                Append($"List of Item Runs ({allDroppableRuns.Runs.Count} runs):", DebugMode.Maximum, DebugIndent.None)
                For runIndex As Integer = 0 To allDroppableRuns.Runs.Count - 1
                    Dim itemRun As QAE_DroppableRun = allDroppableRuns.Runs(runIndex)
                    If itemRun IsNot Nothing Then
                        Append($"Item Run({runIndex}) Info:", DebugMode.Maximum, DebugIndent.None)
                        With itemRun
                            If .LinkPreRollItem IsNot Nothing Then
                                Append($"  LinkPreRollItem: {.LinkPreRollItem.ToString()} Info:", DebugMode.Maximum, DebugIndent.None)
                            End If
                            For itemIndex As Integer = 0 To .Items.Count - 1
                                Append($"  Item({itemIndex}): {.Items(itemIndex).ToString()}:", DebugMode.Maximum, DebugIndent.None)
                            Next
                        End With
                    End If
                Next
            Catch ex As Exception
                ReportError("walking the qaeDroppableRuns to log them to debug files", ex, True)
            End Try
            Append("Listed all Item Runs.", DebugMode.Maximum, DebugIndent.None)
        End If

        '* Now we check how much the importance three times, then add one to the marker value before starting again

        If allDroppableRuns.GetTotalItemCount() > 0 Then
            Append("Dropping Items", DebugMode.Normal, DebugIndent.Indent)

            Dim highestUnImportance As Integer = allDroppableRuns.GetHighestUnImportanceValue
            If highestUnImportance <= 0 Then highestUnImportance = 1

            Dim earlyTimeHasBeenExceeded As Boolean = False
            Dim currentImportanceScan As Integer = 1

            '* We need to start by dropping the most unimportant items, then moving on 
            Do
                If earlyTimeHasBeenExceeded Then Exit Do

                'Try to drop items with the highest UnImportance value first
                For currentUnimportance As Integer = highestUnImportance To 1 Step -1
                    If earlyTimeHasBeenExceeded Then Exit For

                    Dim allItemInRuns As List(Of QAE_DroppableRun) = allDroppableRuns.GetAllRunsWithUnImportance(currentUnimportance)
                    If allItemInRuns IsNot Nothing AndAlso allItemInRuns.Count <> 0 Then
                        ' Runs and their items are walked from last to first, so later audio is
                        ' dropped before earlier audio.
                        allItemInRuns.Reverse()
                        For Each qDRun As QAE_DroppableRun In allItemInRuns
                            If earlyTimeHasBeenExceeded Then Exit For
                            Dim reverseRunItems As List(Of QAE_DroppableRunItem) = qDRun.Items.ToList
                            reverseRunItems.Reverse()
                            For Each qItem As QAE_DroppableRunItem In reverseRunItems
                                If qItem.LogReference > 0 Then
                                    Dim logRef As Integer = qItem.LogReference
                                    Dim doDroppable As Boolean = True

                                    Select Case currentImportanceScan
                                        ' Pass 1 drops only autofilled items. Pass 2 skips items
                                        ' already chosen for fading. Pass 3 allows any item.
                                        Case 1
                                            If (qItem.Flags And LogItemFlagsEnum.AutoAdded) = 0 Then
                                                doDroppable = False
                                            End If

                                        Case 2
                                            If itemsStillInLogTrimmableFade.Any(Function(li) li.ItemSequence.Reference = logRef) Then
                                                'The item we are trying to drop is already being faded in, so don't start dropping it
                                                doDroppable = False
                                            End If
                                    End Select


                                    Dim lengthToGain As Single = qDRun.GetItemImpactLength(qItem.LogReference)


                                    If doDroppable Then
                                        If autoTrimSettings.DropMode = StationSettings.AutoTrimDropModeEnum.AnitcipatedLateAudioStart Then
                                            If lengthToGain > (timeStillToShave + maxLengthAvailableFromItemImpact).TotalSeconds Then
                                                earlyTimeHasBeenExceeded = True
                                                Exit For
                                            End If
                                        End If

                                        ' An item is dropped only if its gain fits within the
                                        ' shave plus the early allowance. With 200 s to shave, a
                                        ' 190 s song is dropped and 10 s remain. A following 180 s
                                        ' song is then skipped.
                                        If lengthToGain <= (timeStillToShave + maxLengthAvailableFromItemImpact).TotalSeconds Then
                                            If qItem.UnImportance = currentUnimportance Then
                                                'We have either the base length or the full length depending on if the song has been started early
                                                Dim indexOfLeadingItem As Integer = LogItemTiming.IndexOfLogReference(itemsStillInLog, qItem.LogReference)

                                                ' An item missing from the timing list is not
                                                ' marked, and no time is taken off for it.
                                                If indexOfLeadingItem >= 0 Then
                                                    'This item is in the hour we are trying to modify so drop it
                                                    Dim logTimingDroppableItem As LogItemTiming = itemsStillInLog(indexOfLeadingItem)
                                                    logTimingDroppableItem.ItemStatus = logTimingDroppableItem.ItemStatus Or LogItemStatusEnum.Dropped
                                                    logTimingDroppableItem.SaveStatus = LogItemTiming.SaveStatusEnum.NeedsUpdate
                                                    changesMadeInTiming = True
                                                    Dim loseTime As TimeSpan = TimeSpan.FromSeconds(lengthToGain)
                                                    Append($"Dropped {logTimingDroppableItem.ToString()} - Pass {currentImportanceScan} - {TrimmedTime(loseTime, TrimTimeParts.HoursMinsSecsHundredths)}", DebugMode.Normal, DebugIndent.None)
                                                    timeStillToShave -= loseTime
                                                    totalTimeLeftInLog -= loseTime
                                                    ' The total always shrinks. The base-timing figure
                                                    ' shrinks only for items after the base item.
                                                    If logTimingDroppableItem.ItemSequence.IsAfter(baseItemSequence) Then
                                                        baseTimingToNextTime -= loseTime
                                                    End If

                                                    'We want to remove it from our fade and drop lists
                                                    QAE_AF_RemoveFromDropFadeLists(qItem.LogReference, allDroppableRuns, itemsStillInLogTrimmableFade, stretchableTrimmableItems)

                                                    ' The run is checked for emptiness after the removal
                                                    ' call. The pre-roll's length is logged but not
                                                    ' subtracted from the shave or the totals.
                                                    If autoTrimSettings.AllowLinksToBeDroppedWhenSongsAreDropped AndAlso
                                                        qDRun.Items.Count < 1 AndAlso qDRun.LinkPreRollItem IsNot Nothing Then
                                                        'We Also drop the link/s from before the song
                                                        Dim preRollItem As LogItemTiming = qDRun.LinkPreRollItem
                                                        preRollItem.ItemStatus = preRollItem.ItemStatus Or LogItemStatusEnum.Dropped
                                                        preRollItem.SaveStatus = LogItemTiming.SaveStatusEnum.NeedsUpdate
                                                        changesMadeInTiming = True
                                                        Append($"Also Dropped pre-roll link item {preRollItem.ToString()} - Pass {currentImportanceScan} which accounted for {TrimmedTime(TimeSpan.FromSeconds(qDRun.LinkPreRollLength), TrimTimeParts.HoursMinsSecsHundredths)}", DebugMode.Normal, DebugIndent.None)
                                                    End If

                                                Else
                                                    'This must be an event which has extended items with tracks to drop
                                                End If
                                            End If
                                        End If

                                    End If

                                End If
                            Next
                        Next
                    End If
                Next
                currentImportanceScan += 1

            Loop Until currentImportanceScan > 3
            Append("Finished dropping items", DebugMode.Normal, DebugIndent.Outdent)
            Append($"Available Drop/Fade count{allDroppableRuns.GetTotalItemCount()}/{itemsStillInLogTrimmableFade.Count}, still to shave:{timeStillToShave.ToString} ({timeStillToShave.TotalSeconds} secs)", DebugMode.Normal, DebugIndent.None)

        End If

        '* We need to change how we handle this to give an even set of cuts now

        If (doTimeStretch AndAlso Not IsInRange(timeStillToShave.TotalSeconds, -0.15F, 0.15F)) And stretchableTrimmableItems.Count > 0 Then
            'We try to use all the possible stretch first, then fade
            Append("Starting stretching if possible", DebugMode.Normal, DebugIndent.Indent)

            ' Stretching runs only when the shave is outside ±0.15 s and there is something to
            ' stretch.
            Dim totalLength As Double = GetTotalStretchableDuration(stretchableTrimmableItems)
            '* We stretch the total length, and timeStillToShave
            Dim goodHumanStretchValue As Double = totalLength / (totalLength - timeStillToShave.TotalSeconds)
            Dim tempCompressValue As Double = 1 + autoTrimSettings.MaxTimeShrinkPercentage() / 100
            Dim tempStretchValue As Double = 1 - autoTrimSettings.MaxTimeStretchPercentage() / 100

            ' The rate is limited to [1 - stretch%, 1 + shrink%]. With 3% either way the range is
            ' [0.97, 1.03].
            goodHumanStretchValue = ToRange(goodHumanStretchValue, tempStretchValue, tempCompressValue)
            ' The comparison is exact, so a rate clamped to exactly 1.0 leaves every item
            ' untouched.
            If Not goodHumanStretchValue.Equals(1.0) Then
                For Each trimItem As LogItemTiming In stretchableTrimmableItems
                    ' StretchMode replaces any earlier mode bits, and the fade point is cleared.
                    trimItem.AutoTrimMode = LogItem.AutoTrimModeEnum.StretchMode
                    trimItem.AutoTrimPlayRate = goodHumanStretchValue
                    trimItem.AutoTrim = Nothing
                    Dim relativeExtro As Double = trimItem.GetEffectiveRelativeExtro(False).TotalSeconds
                    ' This is the change in playing length at the new rate. A 200 s extro at
                    ' 1.0204 plays for 196.0 s, so -3.92 s (rounded to the millisecond) is added
                    ' to the shave. A faster rate therefore always reduces timeStillToShave.
                    Dim currentAmountToTrim As Double = relativeExtro / goodHumanStretchValue - relativeExtro
                    currentAmountToTrim = Math.Round(currentAmountToTrim, 3)
                    timeStillToShave += TimeSpan.FromSeconds(currentAmountToTrim)
                    totalTimeLeftInLog += TimeSpan.FromSeconds(currentAmountToTrim)
                    trimItem.SaveStatus = LogItemTiming.SaveStatusEnum.NeedsUpdate
                    changesMadeInTiming = True
                    Await ChangeQaeItemAutoFadeAsync(trimItem.ItemSequence.Reference, trimItem.AutoTrimMode, trimItem.AutoTrim, trimItem.AutoTrimPlayRate)
                Next
            End If

            Append("Finished stretching if possible", DebugMode.Normal, DebugIndent.Outdent)


        End If

        timeStillToShave = totalTimeLeftInLog - adjustedTimeToNextTime

        If waitForTimePointBeforeFading AndAlso timeStillToShave > TimeSpan.Zero Then
            Append("Starting Fading if possible", DebugMode.Normal, DebugIndent.Indent)


            Dim listIndex As Integer
            '* We do 2 passes here, first try to use the most 'Generous' item, then if we are still not there, 
            '* then start to worry about messing up the play of the last item with our fades. 

            '* In either case if we can't actually bring in all the time we need then jump out

            Dim fadeLastItemPassIndex As Integer = 1
            Dim fadeLogItems As List(Of LogItemTiming) = itemsStillInLog

            Do


                Dim withoutFadeLogItem As Boolean = False
                ' When the fade list is empty and the next time type forces a fade, any eligible
                ' item may be faded regardless of AutoTrimAllowFadeMode.
                If itemsStillInLogTrimmableFade.Count = 0 And forceFadeLastItem Then
                    withoutFadeLogItem = True
                End If

                Dim autoFadeAllowedToStartFromThisPoint As Boolean = False


                If itemsStillInLogTrimmableFade.Count >= 1 Or withoutFadeLogItem Then

                    Append($"FadePassIndex:{fadeLastItemPassIndex}, TrimmableItems.Count={itemsStillInLogTrimmableFade.Count.ToString}, ForceFadeLastItem={withoutFadeLogItem}", DebugMode.Normal, DebugIndent.None)

                    listIndex = fadeLogItems.Count - 1
                    ' Fading stops once no more than 0.1 s is left to shave, or once the start of
                    ' the list is reached.
                    Do Until listIndex < 0 Or timeStillToShave <= TimeSpan.FromSeconds(0.1)

                        '* Search backwards for the next item which is allowed to be faded
                        Do While listIndex >= 0

                            Dim lbExtroTypeItem As LogItemTiming = fadeLogItems(listIndex)
                            autoFadeAllowedToStartFromThisPoint = False

                            ' Items already adjusted in this run are skipped. This is what lets
                            ' the second pass, which restarts from the end, move on to earlier
                            ' items. Status must equal InProgress exactly.
                            If (Not lbExtroTypeItem.AutoTrimAdjusted AndAlso _Log.StationSettings.IsMyriadItemTypeTrimmable(lbExtroTypeItem.ItemType)) And lbExtroTypeItem.ItemStatus = LogItemStatusEnum.InProgress Then

                                'Check if this item is allowed to be faded at all
                                If (lbExtroTypeItem.ItemFlags And LogItemFlagsEnum.NoAutoTrimFade) = 0 Then

                                    If lbExtroTypeItem.MediaItemTiming Is Nothing Then
                                        'We don't do any fades if there is no Length or mainTiming for the item
                                    Else

                                        If withoutFadeLogItem Then
                                            autoFadeAllowedToStartFromThisPoint = True
                                            Exit Do
                                        Else

                                            Select Case autoTrimSettings.AutoTrimAllowFadeMode

                                                Case StationSettings.AutoTrimAllowFadeModeEnum.NoAutoTrimFade
                                                Case StationSettings.AutoTrimAllowFadeModeEnum.FadeWherePossible
                                                    autoFadeAllowedToStartFromThisPoint = True
                                                    Exit Do
                                                Case StationSettings.AutoTrimAllowFadeModeEnum.AutoFadeOverrun
                                                    If lbExtroTypeItem.MediaItemTiming.Ending = MediaItem.MediaEndingEnum.Fade Or lbExtroTypeItem.MediaItemTiming.Ending = MediaItem.MediaEndingEnum.SmxFade Then
                                                        autoFadeAllowedToStartFromThisPoint = True
                                                        Exit Do
                                                    End If
                                                Case Else

                                            End Select
                                        End If


                                    End If
                                Else
                                    '* This prevents auto items from playing longer than is needed.
                                    If itemsStillInLog.Count = 1 AndAlso forceFadeLastItem Then
                                        autoFadeAllowedToStartFromThisPoint = True
                                        Exit Do
                                    End If

                                End If

                            End If

                            ' This check comes after the eligibility test, so the base item itself
                            ' can still be faded. Nothing before it is examined.
                            If lbExtroTypeItem.ItemSequence.IsBefore(baseItemSequence) Then
                                'This logitem is before the current item so don't process any more
                                Exit Do
                            End If

                            listIndex -= 1
                        Loop


                        If autoFadeAllowedToStartFromThisPoint And listIndex >= 0 And listIndex < fadeLogItems.Count Then
                            '* End trimming this particular item here.
                            Dim autoFadeAmount As TimeSpan = TimeSpan.Zero
                            Dim doDecrement As Double = 0

                            Dim autoFadeTimeItem As LogItemTiming = fadeLogItems(listIndex)

                            Dim maxTrimLastItem As Boolean = autoTrimSettings.MaxTrimLastItemIsEnabled

                            ' With MaxTrimLastItem set, one fade takes at most that duration
                            ' unless it is the forced last-item fade.
                            If maxTrimLastItem And autoTrimSettings.MaxTrimLastItemDuration.TotalSeconds > 0 Then
                                If timeStillToShave > autoTrimSettings.MaxTrimLastItemDuration And Not withoutFadeLogItem Then
                                    autoFadeAmount = autoTrimSettings.MaxTrimLastItemDuration
                                Else
                                    autoFadeAmount = timeStillToShave
                                End If
                            Else
                                If itemsStillInLogTrimmableFade.Count <= 1 Then
                                    autoFadeAmount = timeStillToShave
                                Else
                                    ' With several fade candidates the shave is spread out. Each
                                    ' other candidate's share is round(shave / count, 2), capped
                                    ' at MaxTrimEachItemDuration, and this item, the latest in the
                                    ' log, takes the remainder. For example, 9 s over 3 items with
                                    ' a 5 s cap gives shares of 3 s, and this item fades 9 - 6 = 3
                                    ' s. With a 2 s cap this item fades 9 - 4 = 5 s.
                                    doDecrement = Math.Round(timeStillToShave.TotalSeconds / itemsStillInLogTrimmableFade.Count, 2)
                                    doDecrement = Math.Min(autoTrimSettings.MaxTrimEachItemDuration.TotalSeconds, doDecrement)

                                    autoFadeAmount = timeStillToShave - TimeSpan.FromSeconds(doDecrement * (itemsStillInLogTrimmableFade.Count - 1))
                                End If
                            End If


                            Dim calculatedPlayRate As TimeSpan = autoFadeAmount

                            If autoFadeTimeItem.HasAutoTrimStretch And autoFadeTimeItem.HasAutoTrimPlayRate Then
                                ' calculatedPlayRate holds a duration, not a rate. The fade amount
                                ' is in playing time, so it is scaled into media time: 4 s at play
                                ' rate 1.02 means the fade must start 4.08 s of media earlier.
                                calculatedPlayRate = TimeSpan.FromSeconds(autoFadeAmount.TotalSeconds * autoFadeTimeItem.AutoTrimPlayRate)
                            End If


                            Dim fadeWillStartAtPoint As TimeSpan = TimeSpan.Zero
                            If autoFadeTimeItem.HasAutoTrimFade Then
                                fadeWillStartAtPoint = fadeWillStartAtPoint
                            End If

                            fadeWillStartAtPoint = autoFadeTimeItem.MediaItemTiming.ExtroStart - calculatedPlayRate
                            ' A fade that would start within 1.5 s of the media start is treated
                            ' as removing the whole item. The item now on air instead fades from 5
                            ' s past its played position. For example, after 40 s played the fade
                            ' starts at 45 s. Any other item is marked dropped.
                            If fadeWillStartAtPoint <= autoFadeTimeItem.MediaItemTiming.MediaStart.Add(TimeSpan.FromSeconds(1.5)) Then
                                Dim qBaseItem As QaeBaseItem = GetQaeItem(autoFadeTimeItem.ItemSequence.Reference)
                                If qBaseItem IsNot Nothing AndAlso _ActiveItems.Items.IndexOf(qBaseItem) = 0 Then
                                    '* Handle this case
                                    Append($"FirstFade: Item needs To be faded by more than it Is Long, but Is currently playing item '{autoFadeTimeItem.ToString()}'", DebugMode.Normal, DebugIndent.None)
                                    '* make sure the time that we try to fade from is at least the extent of how much of the item has already played
                                    fadeWillStartAtPoint = Max(qBaseItem.PlayedTime, TimeSpan.FromSeconds(0.01)).Add(TimeSpan.FromSeconds(5))
                                    autoFadeAmount = autoFadeTimeItem.MediaItemTiming.ExtroStart - fadeWillStartAtPoint
                                    ' Or keeps any stretch bits already set on the item. This
                                    ' branch does not call ChangeQaeItemAutoFadeAsync, so the
                                    ' engine learns of this fade only after the database save
                                    ' below.
                                    autoFadeTimeItem.AutoTrimMode = autoFadeTimeItem.AutoTrimMode Or LogItem.AutoTrimModeEnum.SmxFadePassThrough
                                    autoFadeTimeItem.AutoTrim = fadeWillStartAtPoint
                                    timeStillToShave -= autoFadeAmount
                                    Append("FirstFade: Faded QAECurrentItem:" & autoFadeAmount.ToString & " off " & autoFadeTimeItem.ToString, DebugMode.Normal, DebugIndent.None)
                                    autoFadeTimeItem.SaveStatus = LogItemTiming.SaveStatusEnum.NeedsUpdate
                                    autoFadeTimeItem.AutoTrimAdjusted = True
                                    changesMadeInTiming = True

                                Else

                                    'This is the case where we would be fading more of the item until it was shorter than the 'Next Event hook'. 
                                    autoFadeTimeItem.ItemStatus = autoFadeTimeItem.ItemStatus Or LogItemStatusEnum.Dropped
                                    autoFadeTimeItem.SaveStatus = LogItemTiming.SaveStatusEnum.NeedsUpdate
                                    autoFadeTimeItem.AutoTrimAdjusted = True
                                    changesMadeInTiming = True

                                    ' The whole item from media start to extro start is taken off
                                    ' the shave.
                                    timeStillToShave -= autoFadeTimeItem.MediaItemTiming.ExtroStart - autoFadeTimeItem.MediaItemTiming.MediaStart
                                    'This TimeSpan should never be negative 
                                    If autoFadeTimeItem.ItemSequence.IsAfter(baseItemSequence) Then
                                        baseTimingToNextTime -= (autoFadeTimeItem.MediaItemTiming.ExtroStart - autoFadeTimeItem.MediaItemTiming.MediaStart)
                                    End If


                                    Append($"Faded too much, so dropped {autoFadeTimeItem.ToString()}", DebugMode.Normal, DebugIndent.None)

                                End If

                            Else
                                '* change the trimExtroTime value so that it is the full extension of the previous item which is actually being trimmed
                                '* The end of the item as it was played plus the shortest length we have

                                autoFadeTimeItem.AutoTrimMode = autoFadeTimeItem.AutoTrimMode Or LogItem.AutoTrimModeEnum.SmxFadePassThrough
                                autoFadeTimeItem.AutoTrim = fadeWillStartAtPoint
                                timeStillToShave -= autoFadeAmount
                                totalTimeLeftInLog -= autoFadeAmount
                                If autoFadeTimeItem.ItemSequence.IsAfter(baseItemSequence) Then
                                    baseTimingToNextTime -= autoFadeAmount
                                End If

                                Append("FirstFade: Faded " & autoFadeAmount.ToString & " off " & autoFadeTimeItem.ToString, DebugMode.Normal, DebugIndent.None)
                                autoFadeTimeItem.SaveStatus = LogItemTiming.SaveStatusEnum.NeedsUpdate
                                autoFadeTimeItem.AutoTrimAdjusted = True
                                changesMadeInTiming = True

                                Await ChangeQaeItemAutoFadeAsync(autoFadeTimeItem.ItemSequence.Reference, autoFadeTimeItem.AutoTrimMode, autoFadeTimeItem.AutoTrim, autoFadeTimeItem.AutoTrimPlayRate)

                            End If

                            'And remove this item from the fade list
                            QAE_AF_RemoveFromDropFadeLists(autoFadeTimeItem.ItemSequence.Reference, allDroppableRuns, itemsStillInLogTrimmableFade, stretchableTrimmableItems)

                        End If

                        ' This steps past the item just handled so the next search starts before
                        ' it.
                        listIndex -= 1
                    Loop
                End If
                ' There are two passes over the same items. Items faded in the first pass are
                ' marked adjusted, so the second pass can only pick items earlier in the log.
                fadeLastItemPassIndex += 1
            Loop While fadeLastItemPassIndex <= 2


            Append("Finished fading if possible", DebugMode.Normal, DebugIndent.Outdent)

        End If

        Append("Starting log item updates", DebugMode.Normal, DebugIndent.None)

        '**************************************************************************
        Try
            ' All row updates share one ReadCommitted transaction. A connection opened inside the
            ' scope joins it. Each row's failure is caught separately, so the rows that did save
            ' are still committed.
            Using transScope As TransactionScope = DatabaseFn.CreateTransactionScope(System.Transactions.IsolationLevel.ReadCommitted)
                Try
                    Using db As SqlConnection = database.GetNewDbConnection(False)
                        Dim sql As String = "UPDATE [" & FullLog.TableName & "] " &
                                        " SET [AutoTrimMode]=@autoTrimMode,AutoTrim=@autoTrim,AutoTrimPlayRate=@autoTrimPlayRate, " &
                                        " ItemStatus=@itemStatus,PlayingLocation=@PlayingLocation,PlayingState=@PlayingState WHERE [Reference]=@Reference"
                        Using cmd As SqlCommand = New SqlCommand(sql, db)

                            cmd.Parameters.Add("@autoTrimMode", SqlDbType.Int).Value = DBNull.Value
                            cmd.Parameters.Add("@autoTrim", SqlDbType.Float).Value = DBNull.Value
                            cmd.Parameters.Add("@autoTrimPlayRate", SqlDbType.Float).Value = DBNull.Value
                            cmd.Parameters.Add("@itemStatus", SqlDbType.Int).Value = 0
                            cmd.Parameters.Add("@Reference", SqlDbType.Int).Value = 0
                            cmd.Parameters.Add("@playingLocation", SqlDbType.Int).Value = 0
                            cmd.Parameters.Add("@playingState", SqlDbType.Int).Value = LogItemPlayingStateEnum.None

                            For listIndex As Integer = 0 To itemsStillInLog.Count - 1

                                Dim liTiming As LogItemTiming = itemsStillInLog(listIndex)

                                If liTiming.SaveStatus = LogItemTiming.SaveStatusEnum.NeedsUpdate Then
                                    Append($"Updating '{liTiming.ToString()}' trimMode:{liTiming.AutoTrimMode.ToString()}, trim:{liTiming.AutoTrim.TotalSeconds} secs, AutoTrimPlayRate:{liTiming.AutoTrimPlayRate}, status:{liTiming.ItemStatus.ToString()}", DebugMode.Normal, DebugIndent.None)
                                    Try

                                        If liTiming.AutoTrimMode <> LogItem.AutoTrimModeEnum.None Then

                                            cmd.Parameters("@autoTrimMode").Value = liTiming.AutoTrimMode
                                            ' A fade point of zero or less is stored as NULL. A
                                            ' play rate of 0 or 1 is also stored as NULL. Mode
                                            ' None stores NULL in all three columns.
                                            cmd.Parameters("@autoTrim").Value = If(liTiming.AutoTrim <= TimeSpan.Zero, DBNull.Value, CType(liTiming.AutoTrim.TotalSeconds, Object))
                                            cmd.Parameters("@autoTrimPlayRate").Value = If(liTiming.AutoTrimPlayRate <> 0.0 AndAlso liTiming.AutoTrimPlayRate <> 1.0, CType(liTiming.AutoTrimPlayRate, Object), DBNull.Value)
                                        Else

                                            cmd.Parameters("@autoTrimMode").Value = DBNull.Value
                                            cmd.Parameters("@autoTrim").Value = DBNull.Value
                                            cmd.Parameters("@autoTrimPlayRate").Value = DBNull.Value
                                        End If

                                        cmd.Parameters("@itemStatus").Value = liTiming.ItemStatus

                                        cmd.Parameters("@Reference").Value = liTiming.ItemSequence.Reference
                                        cmd.Parameters("@playingLocation").Value = 0
                                        cmd.Parameters("@playingState").Value = LogItemPlayingStateEnum.None


                                        Dim qaeItem As QaeBaseItem

                                        ' Only InProgress items held by the engine record this
                                        ' location. A started item is stored as Playing, an item
                                        ' with CueLevel 255 or more as Cueing, and any other item
                                        ' as location 0 with state None.
                                        If liTiming.ItemStatus = LogItemStatusEnum.InProgress Then
                                            qaeItem = GetQaeItem(liTiming.ItemSequence.Reference)

                                            If qaeItem IsNot Nothing Then
                                                If qaeItem.HasStarted Then
                                                    cmd.Parameters("@playingLocation").Value = database.LocationId
                                                    cmd.Parameters("@playingState").Value = LogItemPlayingStateEnum.Playing
                                                ElseIf qaeItem.CueLevel >= 255 Then
                                                    cmd.Parameters("@playingLocation").Value = database.LocationId
                                                    cmd.Parameters("@playingState").Value = LogItemPlayingStateEnum.Cueing
                                                End If
                                            End If
                                        End If

                                        ' Zero affected rows, for example when no row has that
                                        ' reference, marks the item NotSaved.
                                        If cmd.ExecuteNonQuery > 0 Then
                                            liTiming.SaveStatus = LogItemTiming.SaveStatusEnum.Saved
                                        Else

                                            liTiming.SaveStatus = LogItemTiming.SaveStatusEnum.NotSaved
                                        End If


                                    Catch ex As SqlException

                                        ReportError($"updating the timing information for '{liTiming.ItemTitle}' in the Log", ex, True)
                                    Catch ex As Exception

                                        ReportError($"updating the timing information for '{liTiming.ItemTitle}' in the Log", ex, True)
                                    End Try

                                End If

                            Next

                        End Using

                    End Using

                    'Complete the transaction on all the timing changes at once in the database, assuming that they were all flagged as NeedsUpdate
                    transScope.Complete()

                    ' The engine is updated for saved rows only, with mode None sent as no fade at
                    ' rate 1. This runs before the scope is disposed, and the commit happens at
                    ' disposal.
                    For Each li1 As LogItemTiming In itemsStillInLog
                        If li1.SaveStatus = LogItemTiming.SaveStatusEnum.Saved Then
                            If li1.AutoTrimMode <> LogItem.AutoTrimModeEnum.None Then
                                Await ChangeQaeItemAutoFadeAsync(li1.ItemSequence.Reference, li1.AutoTrimMode, li1.AutoTrim, li1.AutoTrimPlayRate)
                            Else
                                Await ChangeQaeItemAutoFadeAsync(li1.ItemSequence.Reference, LogItem.AutoTrimModeEnum.None, TimeSpan.Zero, 1)
                            End If
                        End If
                    Next

                Catch ex As Exception
                    ReportError("opening a connection to the database to update Log Item's timing information", ex, True)
                End Try
            End Using

        Catch ex As Exception
            ReportError("getting a transaction to start updating the log", ex, True)
        End Try

        'Finished all changes
        Append("Finished item updates", DebugMode.Normal, DebugIndent.None)


        Append($"Available Drop/Fade count:{allDroppableRuns.GetTotalItemCount}/{itemsStillInLogTrimmableFade.Count}, still to shave:{timeStillToShave.ToString} ({timeStillToShave.TotalSeconds} secs)", DebugMode.Normal, DebugIndent.None)
        '* now write the times if needed

        Dim currentTimings As ILog.UpdateStartTimesStructure

        ' The final recalculation writes the changed start times and refreshes the next time point
        ' for qaeState.
        currentTimings = New ILog.UpdateStartTimesStructure With {
            .StartSequenceBase = baseItemSequence.SequenceBase,
            .StartSequenceIndex = baseItemSequence.SequenceIndex,
            .CalledByQae = True,
            .UseAutoFadeInfo = True,
            .WriteTimingChanges = True,
            .BaseStartDateTimeUtc = qaeState.MainItemEndDateTimeUtc
        }


        FullLog.UpdateHourStartTimes(currentTimings, _SilentMode)

        qaeState.BaseTimeRemain = currentTimings.RetTotalItemDurationUntilNextTime
        qaeState.BaseTimeToNextStop = currentTimings.RetTotalItemDurationUntilNextStop
        qaeState.NextTimeItemSequence = currentTimings.RetNextTimeEventSequence
        qaeState.NextTimeItemDateTimeUtc = currentTimings.RetNextTimeEventDateTimeUtc
        qaeState.NextTimeItemType = currentTimings.RetNextTimeItemType

        RaiseEvent QaeStateTimingUpdated(Me, EventArgs.Empty)

        Append("Base Time remaining  : " & qaeState.BaseTimeRemain.ToString, DebugMode.Normal, DebugIndent.None)
        ' This is taken before the finish event, so timeDuringATEvent covers the event handlers
        ' and the active-item refresh.
        Dim ts As Long = sWAutotrimRunning.ElapsedMilliseconds

        RaiseEvent AutoTrimFinished(Me, ea)
        If changesMadeInTiming Then
            ' The active items are refreshed only when this run changed something.
            RequestUpdateActiveItems(True)
        End If
        sWAutotrimRunning.Stop()

        ExitMethod2(DebugMode.Normal, $"StationId:{StationId}, UpdateTiming completed, totalTimeTaken={sWAutotrimRunning.ElapsedMilliseconds}ms, autoTrimTime={sWAutotrimRunning.ElapsedMilliseconds - guaranteedTime}ms, timeDuringATEvent={sWAutotrimRunning.ElapsedMilliseconds - ts}ms")

        Return True

    End Function


End Class
