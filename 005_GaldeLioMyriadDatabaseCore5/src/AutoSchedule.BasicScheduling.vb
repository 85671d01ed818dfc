' Fills a range of playout log hours from the start hour to the end hour inclusive, one hour at a
' time, using the schedule clock assigned to each local hour. Hours that already have a start item
' are skipped. A log-import clock imports a run of following import hours from log files and may
' fall back to simple scheduling. Other clocks go to a Scheduler, and the items it chooses are
' added to the log and reported as telemetry. A progress bar is created when the caller supplied
' none, and it is released before each return or rethrow. A summary history entry is written when
' any hour was attempted.
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5.Schedule
Imports GaldeLio.MyriadDatabaseCore5.Schedule.Rules

Partial Public Class AutoSchedule

    Private Async Function ScheduleHoursIntoLogBasicAsync(params As AutoScheduleParams, thisStation As StationInfo, startHourUtc As DateTime, endHourUtc As DateTime, playoutLog As ILog) As Task(Of AutoScheduleResult)
        ' EnterMethod2 is paired with an ExitMethod2 call placed before each Return below, so
        ' trace entry and exit stay balanced.
        EnterMethod2(DebugMode.Normal, "", "ScheduleHoursIntoLogBasicAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Scheduling\AutoSchedule.vb", 861)
        Const MethodName As String = "ScheduleHoursIntoLogBasicAsync"

        'Pre AutoScheduling Housekeeping
        Dim showProgressOwn As Boolean = False
        Dim progress1 = params.Progress
        ' The range must extend past one hour after the start. For example, start 10:00 and end
        ' 12:00 gives true, but start 10:00 and end 11:00 gives false even though the loop
        ' processes two hours.
        Dim isScheduleAhead As Boolean = EndHourUtc > StartHourUtc.AddHours(1)

        ' The method builds its own bar only when the caller gave none, silent mode is off and a
        ' callback exists. showProgressOwn then records that this method must release that bar on
        ' every exit.
        If progress1 Is Nothing AndAlso (params.SilentMode = False And params.AppCallback IsNot Nothing) Then
            'we will be showing our own progress bar then
            showProgressOwn = True
            progress1 = params.AppCallback.RequestDockedProgressBar(params.Sender, IAppCallback.RequestProgressBarStyleEnum.MultiLine)
            If progress1 IsNot Nothing Then
                progress1.MultiLineCaption = "Schedule - AutoAdd Hour" & If(isScheduleAhead, "s", "") 'MultiLineCaption makes it apply to just this control (if needed)
                progress1.ShowSuccess = True
                params.AppCallback.DisplayDockedProgressBar(params.Sender, progress1)
            End If
        End If

        Dim hourMainAction As ProgressItem = Nothing
        Dim itemsInitialAction As ProgressItem = Nothing
        Dim itemsMainAction As ProgressItem = Nothing

        ' Progress items exist only when there is a bar to hold them. The per-hour item is added
        ' only for a schedule-ahead range. The two item actions are handed to the scheduler as its
        ' read and choose progress.
        If progress1 IsNot Nothing Then
            If isScheduleAhead Then
                'add item to the progress GUI
                hourMainAction = New ProgressItem("Scheduling Hour")
                progress1.AddAction(hourMainAction)
            End If

            itemsInitialAction = New ProgressItem("Reading Items")
            progress1.AddAction(itemsInitialAction)

            itemsMainAction = New ProgressItem("Choosing Items")
            progress1.AddAction(itemsMainAction)
        End If

        Try
        Await MyriadDatabase.CacheAllStationAttributesAsync()
        MyriadDatabase.ScheduleStorage.ReadStationsItemCounts(playoutLog.AttributesStationId, params.SilentMode)

        ' Assignments are read once for the whole range. If the set is Nothing, every unscheduled
        ' hour takes the no-clock path below.
        Dim clockAssignments As ClockAssignmentSet = Await MyriadDatabase.ScheduleStorage.ReadClockAssignmentSetAsync(0, thisStation.FamilyStationId, params.SilentMode)
        Dim nextHourClock As Clock = Nothing
        ' This dictionary is shared across all hours and passed to ReduceClockMinimumDuration on
        ' each non-advanced hour.
        Dim originalMinimumDurations As New Dictionary(Of Clock, TimeSpan)
        Dim hoursAttempted As Boolean = False

        ' This accumulates over the loop. SchedulingResult is set True by skipped or handled
        ' hours. FailureReason keeps the latest silent no-clock message until a later hour finds a
        ' clock and clears it.
        Dim functionReturnValue As New AutoScheduleResult
        Dim hourPointer = StartHourUtc

        ' The end is inclusive: start 10:00 and end 12:00 processes 10:00, 11:00 and 12:00.
        Do While hourPointer <= EndHourUtc
            If hourMainAction IsNot Nothing Then
                hourMainAction.Caption = "Scheduling hour " & hourPointer.ToLocalTime.ToString("g")
                ' With start 10:00, end 12:00 and the pointer at 11:00, the result is 100 × 1h /
                ' 2h = 50. When start equals end, hourMainAction is Nothing, so this division is
                ' never reached with a zero span.
                hourMainAction.Progress = CDbl(100 * (hourPointer.Ticks - StartHourUtc.Ticks)) / CDbl(EndHourUtc.Ticks - StartHourUtc.Ticks)
            End If
            ' An existing hour start item counts as already scheduled, so the hour is passed over
            ' without changing the log.
            If playoutLog.ReadHourStartItem(hourPointer, params.SilentMode) IsNot Nothing Then
                'Already Scheduled, so move on
                functionReturnValue.SchedulingResult = True
                hourPointer += TimeSpan.FromHours(1)
                Continue Do
            End If

            hoursAttempted = True

            Dim hourAssignment As ClockAssignmentItem = Nothing

            If clockAssignments IsNot Nothing Then
                ' Assignments are looked up by local time, while the log itself is addressed by
                ' the UTC pointer.
                hourAssignment = clockAssignments.GetHourAssignment(hourPointer.ToLocalTime)
            End If

            If hourAssignment IsNot Nothing Then
                ' The previous hour's clock object is reused when the reference matches. Edits
                ' made to it later in the loop, such as MinimumDuration or ClockType, therefore
                ' stay on the object that later hours reuse.
                If nextHourClock IsNot Nothing Then
                    'We need to check the clock reference matches since the last used scheduled clock was read
                    'If not, need to fetch the new clock
                    If nextHourClock.ClockReference <> hourAssignment.ClockReference Then
                        nextHourClock = Nothing
                    End If
                End If

                If nextHourClock Is Nothing Then
                    'Read in + Initialise next hour clock
                    nextHourClock = Await MyriadDatabase.ScheduleStorage.ReadClockAsync(hourAssignment.ClockReference, playoutLog.AttributesStationId, True, params.SilentMode)
                End If
            Else 'No clock assignments (Myriad Schedule Clocks and Rules not used)
                nextHourClock = Nothing
            End If

            If nextHourClock Is Nothing Then
                ' There are three policies when no clock is available: an emergency run aborts the
                ' whole call, silent mode records a reason and skips the hour, and otherwise the
                ' user is prompted for clock settings.
                If params.EmergencySchedule Then
                    If showProgressOwn Then
                        params.AppCallback.ReleaseDockedProgressBar(params.Sender, progress1)
                        progress1 = Nothing
                    End If
                    ExitMethod2(DebugMode.Normal, "No Clock specified", MethodName, "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Scheduling\AutoSchedule.vb", 983)
                    Return New AutoScheduleResult(False, "No Clock specified")
                ElseIf params.SilentMode Then
                    functionReturnValue.FailureReason = "No Clock Specified for " & hourPointer.ToLocalTime.ToString("g")
                    hourPointer += TimeSpan.FromHours(1)
                    Continue Do
                Else
                    ' Item counts are refreshed before the settings prompt. The cursor override is
                    ' switched off around the dialog so the user can interact with it.
                    MyriadDatabase.ScheduleStorage.ReadStationsItemCounts(playoutLog.AttributesStationId, params.SilentMode)
                    If params.WaitCursor IsNot Nothing Then params.WaitCursor.DisableCursorOverride = True
                    Dim clockAssigned = Await DbCoreShared.PromptForClockSettingsAsync(TryCast(params.Sender, FrameworkElement), MyriadDatabase, thisStation, hourPointer)
                    If params.WaitCursor IsNot Nothing Then params.WaitCursor.DisableCursorOverride = False

                    'show settings dialog
                    If clockAssigned Is Nothing Then
                        If showProgressOwn Then
                            params.AppCallback.ReleaseDockedProgressBar(params.Sender, progress1)
                            progress1 = Nothing
                        End If
                        ExitMethod2(DebugMode.Normal, "Failed - user cancelled", MethodName, "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Scheduling\AutoSchedule.vb", 1017)
                        Return New AutoScheduleResult(False, "User cancelled")
                    Else
                        nextHourClock = clockAssigned
                    End If
                End If
            End If

            ' A clock is now guaranteed, so any earlier silent no-clock reason is cleared.
            functionReturnValue.FailureReason = Nothing
            functionReturnValue.SchedulingResult = True

            If nextHourClock.ClockType = Clock.ClockTypeEnum.LogImportClock Then

                Dim myLog As MyriadLog = TryCast(playoutLog, MyriadLog)

                Dim nextHour As DateTime = hourPointer.AddHours(1)
                Dim nextHourEnd As DateTime = nextHour.AddSeconds(-1)

                'define this hour of the day as only this hour...
                Dim pointer As DateTime = hourPointer.AddHours(1)
                Do While pointer <= EndHourUtc

                    Dim pointerAssignment = clockAssignments?.GetHourAssignment(pointer.ToLocalTime)
                    If pointerAssignment Is Nothing Then
                        'not assigned.
                        Exit Do
                    Else
                        If pointerAssignment.ClockInfo.ClockReference <> nextHourClock.ClockReference Then
                            Dim nextPointerClock = Await MyriadDatabase.ScheduleStorage.ReadClockAsync(pointerAssignment.ClockInfo.ClockReference, playoutLog.AttributesStationId, True, params.SilentMode)
                            'If changing to an existing different mode of clock, don't import log.
                            If nextPointerClock IsNot Nothing Then
                                If nextPointerClock.ClockType <> Clock.ClockTypeEnum.LogImportClock Then
                                    Exit Do
                                End If
                            Else
                                Exit Do
                            End If
                        End If
                    End If

                    nextHour = pointer.AddHours(1)
                    nextHourEnd = nextHour.AddSeconds(-1)

                    pointer = pointer.AddHours(1)
                Loop

                ' The import covers the whole run from hourPointer to one second before the hour
                ' after the last included hour, and reports into the same progress bar.
                Dim importParams As New MyriadLog.ImportLogParams() With {
                                                                        .StartDateUtc = hourPointer,
                                                                        .EndDateUtc = nextHourEnd,
                                                                        .Reporting = MyriadLog.ImportLogReportingEnum.ProgressActionOnly,
                                                                        .Progress = progress1
                                                                    }
                ' Import failures are not logged for schedule-ahead runs.
                If params.Reason = AutoScheduleParams.ReasonEnum.ScheduleAhead Then
                    importParams.LogImportFailures = False
                End If
                Dim success As Boolean = Await myLog.ImportLogAsync(importParams)

                ' After a successful import the event is reported and the pointer advances by one
                ' hour only. Any later hours in the run are then checked again by the hour start
                ' item test.
                If success Then
                    'Report Successful Import 
                    Dim reportDictNumbers As New Dictionary(Of String, Double)
                    Dim reportDictText As New Dictionary(Of String, String)

                    reportDictText("ClockType") = nextHourClock.ClockType.ToString
                    reportDictText("HourMode") = nextHourClock.HourMode.ToString

                    _ObjectWatcher.TrackEvent("ScheduleImportedHour", reportDictText, reportDictNumbers)
                    hourPointer += TimeSpan.FromHours(1)
                    Continue Do
                End If

                ' Switching the clock to SimpleClock makes the emergency hour fall through to
                ' normal item choosing below.
                If params.EmergencySchedule Then
                    nextHourClock.ClockType = Clock.ClockTypeEnum.SimpleClock

                ElseIf params.SilentMode = True Or params.Reason = AutoScheduleParams.ReasonEnum.ScheduleAhead Then
                    'We're not going to be prompted, so ....
                    hourPointer += TimeSpan.FromHours(1)
                    Continue Do
                Else

                    If params.WaitCursor IsNot Nothing Then params.WaitCursor.DisableCursorOverride = True
                    ' Answering No skips the hour. Answering Yes converts the clock to SimpleClock
                    ' and tags its name, and that name appears in the log description written by
                    ' AddHour.
                    If MessageBox.Show(String.Format("The hour {0} could not be imported from the log files, do you want to schedule using Myriad Schedule instead?", hourPointer.ToLocalTime.ToString("g")), GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then
                        If params.WaitCursor IsNot Nothing Then params.WaitCursor.DisableCursorOverride = False
                        hourPointer += TimeSpan.FromHours(1)
                        Continue Do
                    Else
                        If params.WaitCursor IsNot Nothing Then params.WaitCursor.DisableCursorOverride = False
                        nextHourClock.ClockType = Clock.ClockTypeEnum.SimpleClock
                        nextHourClock.ClockName &= " (Auto-schedule fallback)"
                    End If
                End If
            End If

            ' The new value is max(1 hour − existing contents, 0). For example, 20 minutes of
            ' existing content gives 40 minutes, and 70 minutes gives zero.
            If nextHourClock.ClockType = Clock.ClockTypeEnum.AdvancedClock Then
                'for multi-hour adv. clocks, constrain the min length to be no less than one hour,
                'since we're only scheduling one hour.
                nextHourClock.Settings.MinimumDuration = Max(TimeSpan.FromHours(1) - params.ExistingHourContentsDuration, TimeSpan.Zero)
            Else
                ' Other clock types are adjusted by the helper, which is given the shared
                ' dictionary of original durations.
                ReduceClockMinimumDuration(nextHourClock, params.ExistingHourContentsDuration, originalMinimumDurations)
            End If

            ' Any exception inside this block is written to the log history for this hour and
            ' reported. The loop then carries on with the next hour.
            Try
                ' A new Scheduler is created and loaded from storage for each hour.
                Dim scheduler As New Scheduler(MyriadDatabase.ScheduleStorage, thisStation.StationId)
                Await scheduler.LoadFromDatabaseAsync(False, params.SilentMode)

                Dim choosingTask As Task(Of LogItems) = scheduler.ChooseItemsBasicAsync(New Scheduler.ChooseItemsParams With {
                                    .Clock = nextHourClock,
                                    .DestinationDateTimeUtc = hourPointer,
                                    .DateTimeUtcToSeparateFrom = hourPointer,
                                    .StationId = thisStation.StationId,
                                    .AttributesStationId = playoutLog.AttributesStationId,
                                    .ExpectedUse = Scheduler.ChooseItemsParams.ExpectedUseEnum.Log,
                                    .ReadItemsProgress = itemsInitialAction,
                                    .ChooseItemsProgress = itemsMainAction,
                                    .ReturnRejectedItems = playoutLog.StationSettings.Scheduling.KeepTestedItemsList,
                                    .SilentMode = params.SilentMode})

                Dim chosen As LogItems = Await choosingTask
                ' A Nothing or empty result adds nothing to the log. The hour still counts as
                ' handled because SchedulingResult was already set True.
                If chosen IsNot Nothing AndAlso chosen.Count > 0 Then

                    ' If AddHour fails, the whole call returns at once. The remaining hours are
                    ' not attempted and no summary history entry is written.
                    If playoutLog.AddHour(hourPointer, chosen, True, $"Schedule:{nextHourClock.ClockName}", False, False) = True Then
                        'Report Successful Scheduling - under the right hour mode. (But don't report fallbacks)
                        Dim reportDictNumbers As New Dictionary(Of String, Double)
                        Dim reportDictText As New Dictionary(Of String, String)

                        reportDictText("ClockType") = nextHourClock.ClockType.ToString
                        reportDictText("HourMode") = nextHourClock.HourMode.ToString

                        ' Chosen items are grouped by item type. For example, 12 Music items and 3
                        ' Advertising items become number entries keyed by each type name, with
                        ' values 12 and 3.
                        Dim itemSummary = From i As LogItem In chosen Group By iType = i.ItemType Into Group Select itemType = iType, itemCount = Group.Count

                        For Each i In itemSummary
                            reportDictNumbers(i.itemType.ToString) = i.itemCount
                        Next

                        Dim stationRules = Await scheduler.GetActiveStationRulesAsync(nextHourClock)
                        If stationRules?.Settings IsNot Nothing Then

                            For Each medium In {MyriadMediaEngineCore5.MyriadItemTypes.Music, MyriadMediaEngineCore5.MyriadItemTypes.Advertising}

                                Dim categoryRuleSets As Dictionary(Of Integer, RuleSet)

                                For Each at In Schedule.Storage.GetAvailableAttributeTypes(scheduler.IsSchedulePlusEnabled, False)

                                    ' Only criteria with a weighting above zero are counted. For
                                    ' example, 8 weighted criteria of which 2 have
                                    ' prevent-follow-by entries give 25 percent, and no weighted
                                    ' criteria give 0.
                                    Dim withPreventFollowBy = (From c In stationRules.Settings.GetAttributeTypeCriteria(medium, at).Values Where c.Weighting > 0).ToList
                                    Dim preventFollowByCount As Integer = (From c In withPreventFollowBy Where c.PreventFollowBy IsNot Nothing AndAlso c.PreventFollowBy.Any).Count
                                    'to make meaningful, report as a percentage of those with a weighting > 0
                                    reportDictNumbers($"{medium.ToString}{at.ToString}WithPreventFollowsPercent") = Math.Round(If(withPreventFollowBy.Count = 0, 0, 100 * preventFollowByCount / withPreventFollowBy.Count), 0)
                                Next

                                ' Music reads the song category rule sets and Advertising reads
                                ' the link category rule sets. Each reports the percentage that
                                ' override the default rules, or 0 when there are none.
                                categoryRuleSets = If(medium = MyriadMediaEngineCore5.MyriadItemTypes.Music, stationRules.SongCategoriesRuleSet, stationRules.LinkCategoriesRuleSet)
                                If categoryRuleSets IsNot Nothing Then
                                    reportDictNumbers($"{medium.ToString}CategoriesWithRuleOverridePercent") = Math.Round(If(categoryRuleSets.Values.Count = 0, 0, 100 * categoryRuleSets.Values.Where(Function(c) c.OverrideDefaultRules).Count / categoryRuleSets.Values.Count), 0)
                                End If
                            Next
                        End If

                        'Report Successful Scheduling (without number of fallbacks for now)
                        _ObjectWatcher.TrackEvent("ScheduledHour", reportDictText, reportDictNumbers)
                        functionReturnValue.SchedulingResult = True
                    Else
                        If showProgressOwn Then
                            params.AppCallback.ReleaseDockedProgressBar(params.Sender, progress1)
                            progress1 = Nothing
                        End If
                        ExitMethod2(DebugMode.Normal, "Failed - couldn't add hour to Log", MethodName, "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Scheduling\AutoSchedule.vb", 1233)
                        Return New AutoScheduleResult(False, "Failed to add the hour to the Scheduled Log")
                    End If
                End If
            Catch ex As Exception
                ' The failed hour's history entry uses the same time for start and end, and
                ' includes the exception message.
                playoutLog.LogActionWithDatesToHistory(SecurityLogging.ScheduledLogEventIdsEnum.LogAdded, hourPointer, hourPointer, $"Schedule:{nextHourClock.ClockName} - {ex.Message}", Directory5.EventItem.DirectoryEventStatusEnum.Failed)
                ReportError($"Filling {hourPointer.ToLocalTime} in the log ", ex, params.SilentMode)
            End Try

            hourPointer += TimeSpan.FromHours(1)
        Loop

        ' The per-hour progress item is left at 100 percent with a success state after the loop,
        ' whatever happened to individual hours.
        If hourMainAction IsNot Nothing Then
            'Ensure this state persists in any case, even if we no longer use advanced scheduling with new hour modes etc
            'Doing this makes sure the control is not removed, but instead persists on the gui.
            With hourMainAction
                .Caption = "Scheduling complete."
                .Progress = 100
                .Success = ProgressItem.SuccessEnum.Success
            End With
        End If

        ' One history entry spans the full requested range. Its status follows the final
        ' SchedulingResult.
        If hoursAttempted Then
            playoutLog.LogActionWithDatesToHistory(SecurityLogging.ScheduledLogEventIdsEnum.LogAdded, StartHourUtc, EndHourUtc, "Scheduled by Myriad Schedule, Reason: " & EnumFunctions.EnumDescription(params.Reason),
                If(functionReturnValue.SchedulingResult, Directory5.EventItem.DirectoryEventStatusEnum.Success, Directory5.EventItem.DirectoryEventStatusEnum.Failed))
        End If

        ' Releasing the bar and setting it to Nothing means a later exception filter cannot
        ' release it a second time.
        If showProgressOwn Then
            params.AppCallback.ReleaseDockedProgressBar(params.Sender, progress1)
            progress1 = Nothing
        End If

        ExitMethod2(DebugMode.Normal, "Returning " & functionReturnValue.ToString, MethodName, "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Scheduling\AutoSchedule.vb", 1277)
        Return functionReturnValue
        Catch ex As Exception When showProgressOwn AndAlso progress1 IsNot Nothing
            params.AppCallback.ReleaseDockedProgressBar(params.Sender, progress1)
            progress1 = Nothing
            Throw
        End Try
    End Function

End Class
