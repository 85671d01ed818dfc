' Fills a station's playout log for a span of hours and then adds adverts, tidies old data and
' announces the result. It holds a per-log semaphore for the whole run. The filling stages run in
' order: copying hours from a parent station's log, importing log files, then running the
' scheduler. The local Boolean success carries the outcome from stage to stage: a filling stage
' runs only while success is still False, and the advert stage only once it is True. A docked
' progress bar may be borrowed from the application callback; the Finally block gives it back and
' releases the semaphore. Per-stage outcomes are gathered in two dictionaries and sent as one
' telemetry event at the end.
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore5.Adverts
Imports GaldeLio.MyriadDatabaseCore5.Notifications
Imports GaldeLio.MyriadDatabaseCore5.Scheduling
Imports GaldeLio.Directory5
Imports Newtonsoft.Json

Partial Public Class AutoSchedule

    ''' <summary>
    ''' Returns AutoScheduleResult(False) with no reason when the database or params are missing, or
    ''' when another run holds the semaphore. When the scheduling stage fails, it returns that
    ''' stage's own result unchanged. Otherwise it returns the final success flag together with
    ''' failureReason.
    ''' </summary>
    Public Async Function AutoScheduleAsync(params As AutoScheduleParams) As Task(Of AutoScheduleResult)

        EnterMethod2(DebugMode.Normal, $"stationId:{StationId}")
        ' These guards run before the semaphore is taken, so their early returns have nothing to
        ' release.
        If MyriadDatabase Is Nothing Then
            ExitMethod2(DebugMode.Normal, "No database specified")
            Return New AutoScheduleResult(False)
        End If
        If params Is Nothing Then
            ExitMethod2(DebugMode.Normal, "No params specified")
            Return New AutoScheduleResult(False)
        End If

        ' The params are serialized only at Verbose level, and any serialization exception is
        ' swallowed so that debug output cannot stop the run.
        If ___BRDebug.DebugMode >= DebugMode.Verbose Then
            Try
                Append($"Params: '{JsonConvert.SerializeObject(params)}'", DebugMode.Normal, DebugIndent.None)
            Catch ex As Exception
            End Try
        End If

        ' stationTelemetry collects string outcomes keyed by stage, and stationScheduleMetrics
        ' collects category counts; both are sent together once the run finishes.
        Dim stationTelemetry As New Dictionary(Of String, String)
        stationTelemetry("reason") = params.Reason.ToString
        Dim stationScheduleMetrics As Dictionary(Of String, Double) = New Dictionary(Of String, Double)

        Dim success As Boolean = False
        Dim usedProgressActionContainer As Boolean = False
        Dim hoursScheduled As Boolean
        Dim advertsMerged As Boolean

        ' These flags choose which stages run. They start from params and settings, then are
        ' narrowed by single-hour checks, earlier stage results and the user's answers to dialogs.
        Dim doCopyFromParent As Boolean
        Dim doImport As Boolean
        Dim doScheduleHours As Boolean
        Dim doScheduleAdverts As Boolean

        Dim station As StationInfo = Nothing
        MyriadDatabase.Stations.TryGetValue(StationId, station)
        Dim parentStationId As Integer = If(station Is Nothing, Me.StationId, station.FamilyStationId)
        ' The shared playout log is the object whose semaphore and AutoScheduleActive flag keep
        ' two runs for the same station apart.
        Dim playoutLog As MyriadLog = MyriadDatabase.GetSharedPlayoutLog(StationId, params.SilentMode)

        ' Waits at most one second; if another run still holds the semaphore, this call gives up
        ' with failure instead of queuing behind it.
        If Not Await playoutLog.AutoScheduleActiveSemaphore.WaitAsync(1000) Then
            ExitMethod2(DebugMode.Normal, "Cannot get AutoSchedule Semaphore, schedule already in progress")
            Return New AutoScheduleResult(False)
        End If

        ' Set only after the semaphore is acquired and cleared in the Finally block, so the flag
        ' is True only while a run holds the semaphore.
        playoutLog.AutoScheduleActive = True
        Dim failureReason As String = Nothing

        ' The outer Try/Finally always releases the semaphore and any borrowed progress bar. The
        ' inner Try/Catch reports exceptions, so telemetry is still sent after an error.
        Try

            Try

                Dim stationSettings As StationSettings = MyriadDatabase.GetStationSettings(StationId, params.SilentMode)

                Dim firstHourDateTimeUtc As DateTime = params.FirstHourUtc
                ' Stretches the last hour to its 59th minute so the whole hour is included; for
                ' example, a LastHourUtc of 14:20 becomes 14:59 on the same date. FirstHourUtc is
                ' used as given.
                Dim lastHourDateTimeUtc As DateTime = params.LastHourUtc.Date.AddHours(params.LastHourUtc.Hour).AddMinutes(59)

                ' Copying needs a ParentStationId; when the station is not found in Stations,
                ' station is Nothing and copying is off.
                doCopyFromParent = params.TryCopyFromParent AndAlso (station?.ParentStationId IsNot Nothing)
                doImport = params.TryLogImport AndAlso stationSettings.MainLogs.IsImportEnabled AndAlso stationSettings.LogImport.Priority = StationSettings.LogImportPriorityEnum.Importing AndAlso stationSettings.MainLogs.HasFilePath
                doScheduleHours = params.TryMyriadSchedule
                ' ForceAdvertMerge can switch adverts on without TryAdvertMerge, but the station
                ' must still have advert scheduling or import enabled.
                doScheduleAdverts = (params.ForceAdvertMerge Or params.TryAdvertMerge) AndAlso stationSettings.IsAdvertScheduleOrImportEnabled

                ' With DelayAdvertLogMerge set, adverts are left to schedule-ahead runs. For
                ' example, a UserAskedToFill run that is neither forced nor emergency gets no
                ' adverts.
                If (Not params.ForceAdvertMerge AndAlso Not params.EmergencySchedule AndAlso doScheduleAdverts AndAlso stationSettings.Scheduling.DelayAdvertLogMerge) Then
                    Select Case params.Reason
                        Case AutoScheduleParams.ReasonEnum.ScheduleAhead, AutoScheduleParams.ReasonEnum.RemoteScheduleAhead
                        Case Else
                            doScheduleAdverts = False
                    End Select
                End If

                ' When no filling stage is requested, success is set at once so the advert stage
                ' can still run. A single-hour request outside enhanced mode is also treated as
                ' done if that hour already carries the HourScheduled flag.
                If doCopyFromParent OrElse doImport OrElse doScheduleHours Then
                    If IsSameHour(params.FirstHourUtc, params.LastHourUtc) AndAlso Not MyriadDatabase.DatabaseSettings.Scheduling.EnhancedMode Then
                        Dim hourStartItem As ILog.HourStartItem = playoutLog.ReadHourStartItem(params.FirstHourUtc, params.SilentMode)
                        If hourStartItem IsNot Nothing AndAlso (hourStartItem.HourFlags And LogItemFlagsEnum.HourScheduled) <> 0 Then
                            doCopyFromParent = False
                            doImport = False
                            doScheduleHours = False
                            success = True
                        End If
                    End If
                Else
                    success = True
                End If

                ' A progress bar is borrowed only when the caller gave none, the run is not silent
                ' and a callback exists. usedProgressActionContainer records the loan so Finally
                ' can return it and clear params.Progress.
                If params.Progress Is Nothing AndAlso Not params.SilentMode AndAlso params.AppCallback IsNot Nothing Then
                    usedProgressActionContainer = True
                    params.Progress = params.AppCallback.RequestDockedProgressBar(params.Sender, IAppCallback.RequestProgressBarStyleEnum.MultiLine)
                    If params.Progress IsNot Nothing Then
                        ' For a span, the caption shows the rounded hour count; for example, 10:00
                        ' to 13:59 gives 3.98, shown as "AutoSchedule 4 hours". For a single hour,
                        ' it shows the local start time instead.
                        params.Progress.MultiLineCaption = "AutoSchedule " & If(Not IsSameHour(firstHourDateTimeUtc, lastHourDateTimeUtc), Math.Round((lastHourDateTimeUtc - firstHourDateTimeUtc).TotalHours, 0), firstHourDateTimeUtc.ToLocalTime.ToString) & " hours"
                        params.Progress.ShowSuccess = True
                        params.AppCallback.DisplayDockedProgressBar(params.Sender, params.Progress)
                    End If
                End If

                ' The first item tracks the whole copy action and the second the current hour. The
                ' first may later be reused as the advert stage's progress item.
                Dim copyFromParentActionProgress As GaldeLio.Common5.ProgressItem = Nothing
                Dim copyFromParentProgress As GaldeLio.Common5.ProgressItem = Nothing

                If doCopyFromParent AndAlso station?.ParentStationId IsNot Nothing Then
                    Dim masterLog As ILog = MyriadDatabase.GetSharedPlayoutLog(station.ParentStationId, params.SilentMode)
                    If masterLog IsNot Nothing Then

                        Dim parentStation As GaldeLio.MyriadDatabaseCore5.StationInfo = Nothing
                        ' A placeholder is built when the parent is not in Stations; it supplies
                        ' the "(Unknown)" name for the dialog below.
                        If Not MyriadDatabase.Stations.TryGetValue(station.ParentStationId, parentStation) Then
                            parentStation = New GaldeLio.MyriadDatabaseCore5.StationInfo With {
                                .StationId = station.ParentStationId,
                                .StationName = "(Unknown)"
                            }
                        End If

                        If params.Progress IsNot Nothing Then
                            copyFromParentActionProgress = New Common5.ProgressItem("Copying from Parent Log")
                            params.Progress.AddAction(copyFromParentActionProgress)
                            copyFromParentProgress = New Common5.ProgressItem("")
                            params.Progress.AddAction(copyFromParentProgress)
                        End If

                        ' Collects the outcome over all hours. It stays NoWorkNeeded when every
                        ' hour already exists in this log, or when an empty parent hour in a
                        ' silent or schedule-ahead run only cancels the later stages.
                        Dim copyFromParentFlags As LogWorkResultFlags = LogWorkResultFlags.NoWorkNeeded

                        ' Steps one hour at a time up to the stretched last hour. Only hours with
                        ' no hour-start item in this log are copied; hours that already exist are
                        ' skipped.
                        Dim d As Date = firstHourDateTimeUtc
                        Do While d <= lastHourDateTimeUtc
                            If playoutLog.ReadHourStartItem(d, params.SilentMode) Is Nothing Then

                                If copyFromParentActionProgress IsNot Nothing Then
                                    With copyFromParentActionProgress
                                        .Caption = "Copying hour " & d.ToLocalTime.ToString("g")
                                        ' The percentage comes from ticks; for example, with first
                                        ' 10:00, last 13:59 and d at 12:00, it is 120/239 minutes,
                                        ' about 50.2.
                                        .Progress = (100 * (d.Ticks - firstHourDateTimeUtc.Ticks)) / (lastHourDateTimeUtc.Ticks - firstHourDateTimeUtc.Ticks)
                                    End With
                                End If

                                If copyFromParentProgress IsNot Nothing Then
                                    copyFromParentProgress.Progress = 0
                                    copyFromParentProgress.Success = ProgressItem.SuccessEnum.NotFinished
                                    copyFromParentProgress.Caption = "Reading from Parent Log"
                                End If

                                Append("Reading hour from Parent log " & d.ToLocalTime.ToString("g"), DebugMode.Normal, DebugIndent.None)
                                ' Reads every item of the parent's hour, from its hour-start index
                                ' to its last index, with full additional info.
                                Dim newItems As LogItems = masterLog.ReadItems(MyriadLog.GetSequenceWithHourStartIndex(d), MyriadLog.GetSequenceWithLastIndex(d), LogItem.AdditionalInfoEnum.Full, "", params.SilentMode)
                                ' An empty parent hour is handled by mode. Emergency runs record a
                                ' failure and keep copying. Silent and ScheduleAhead runs drop
                                ' import and scheduling without asking. Other runs ask the user
                                ' only if a later stage is still pending.
                                If newItems Is Nothing OrElse newItems.Count = 0 Then
                                    If copyFromParentProgress IsNot Nothing Then
                                        copyFromParentProgress.Success = ProgressItem.SuccessEnum.Failed
                                    End If
                                    If params.EmergencySchedule Then
                                        copyFromParentFlags = copyFromParentFlags Or LogWorkResultFlags.SomeFailed
                                    ElseIf params.SilentMode OrElse params.Reason = AutoScheduleParams.ReasonEnum.ScheduleAhead Then
                                        doImport = False
                                        doScheduleHours = False
                                    ElseIf doImport OrElse doScheduleHours Then
                                        copyFromParentFlags = copyFromParentFlags Or LogWorkResultFlags.SomeFailed

                                        ' Yes keeps import and scheduling and goes on copying. No
                                        ' drops them but still copies the remaining hours. Cancel
                                        ' drops them and stops the loop.
                                        Dim result As MessageBoxResult = MessageBoxResult.No
                                        If Not params.SilentMode Then
                                            ' The wait cursor override is turned off while the
                                            ' dialog is open and turned back on afterwards, so the
                                            ' user sees a normal pointer.
                                            If params.WaitCursor IsNot Nothing Then
                                                params.WaitCursor.DisableCursorOverride = True
                                            End If

                                            result = MessageBox.Show($"The hour {d.ToLocalTime} could not be copied from the Parent Log ('{parentStation.StationName}')" & vbNewLine & vbNewLine &
                                                                     $"Do you want to continue importing/scheduling and try using Log File Import/Myriad Schedule instead for any hours that can't be copied?",
                                                                     GetApplicationTitle, MessageBoxButton.YesNoCancel, MessageBoxImage.Question)

                                            If params.WaitCursor IsNot Nothing Then
                                                params.WaitCursor.DisableCursorOverride = False
                                            End If
                                        End If
                                        Select Case result
                                            Case MessageBoxResult.Yes

                                            Case MessageBoxResult.Cancel
                                                doImport = False
                                                doScheduleHours = False
                                                Exit Do
                                            Case MessageBoxResult.No
                                                doImport = False
                                                doScheduleHours = False
                                        End Select
                                    End If
                                Else
                                    ' Copied items are reset to an unplayed state, with Reference
                                    ' cleared, no trim, a normal play rate and the Playing status
                                    ' bit removed. They are then stamped with the local time and
                                    ' marked for saving.
                                    For Each item In newItems
                                        item.Reference = 0
                                        item.PlayedDateTime = Nothing
                                        item.PlayedLength = Nothing
                                        item.PlayedLocation = 0
                                        item.PlayingState = LogItemPlayingStateEnum.None
                                        item.AutoTrimMode = LogItem.AutoTrimModeEnum.None
                                        item.AutoTrim = Nothing
                                        item.AutoTrimPlayRate = 1
                                        item.ItemStatus = item.ItemStatus And (Not LogItemStatusEnum.Playing)
                                        item.LastModifiedDateTime = DateTime.Now
                                        item.SaveNeeded = True
                                    Next

                                    If copyFromParentProgress IsNot Nothing Then
                                        copyFromParentProgress.Caption = "Adding to Log"
                                        copyFromParentProgress.Progress = 50
                                    End If

                                    Append("Writing copy of hour from Parent log to this Log " & d.ToLocalTime.ToString("g"), DebugMode.Normal, DebugIndent.None)

                                    ' If adding an hour fails, the loop stops and the later hours
                                    ' are left uncopied.
                                    Dim addHourResult As Boolean = playoutLog.AddHour(d, newItems, True, "Copied from Parent Log", False, params.SilentMode)
                                    stationTelemetry("copyFromParentResult") = addHourResult.ToString
                                    If addHourResult Then
                                        copyFromParentFlags = copyFromParentFlags Or LogWorkResultFlags.SomeSuccess
                                        If copyFromParentProgress IsNot Nothing Then
                                            copyFromParentProgress.Progress = 100
                                            copyFromParentProgress.Success = ProgressItem.SuccessEnum.Success
                                        End If
                                    Else
                                        copyFromParentFlags = copyFromParentFlags Or LogWorkResultFlags.SomeFailed
                                        If copyFromParentProgress IsNot Nothing Then
                                            copyFromParentProgress.Success = ProgressItem.SuccessEnum.Failed
                                        End If
                                        Exit Do
                                    End If
                                End If
                            End If
                            d += TimeSpan.FromHours(1)
                        Loop

                        ' NoWorkNeeded, or any copied hour, counts as success; only an all-failed
                        ' copy leaves success False and lets import or scheduling try. A partial
                        ' copy therefore skips both later filling stages. History is written only
                        ' when some work was attempted.
                        If copyFromParentFlags = LogWorkResultFlags.NoWorkNeeded Then
                            success = True
                        Else
                            If (copyFromParentFlags And LogWorkResultFlags.SomeSuccess) <> 0 Then
                                success = True
                                hoursScheduled = True
                            Else
                                success = False
                            End If
                            playoutLog.LogActionWithDatesToHistory(GaldeLio.MyriadDatabaseCore5.SecurityLogging.ScheduledLogEventIdsEnum.LogAdded, firstHourDateTimeUtc, lastHourDateTimeUtc, "Copied from Parent Log, Reason: " & EnumFunctions.EnumDescription(params.Reason), If(success, Directory5.EventItem.DirectoryEventStatusEnum.Success, Directory5.EventItem.DirectoryEventStatusEnum.Failed))
                        End If

                        ' The action item is marked Success only when no hour failed. After a
                        ' partial copy it is left with its current state.
                        If copyFromParentActionProgress IsNot Nothing Then
                            If Not success Then
                                copyFromParentActionProgress.Success = ProgressItem.SuccessEnum.Failed
                            ElseIf (copyFromParentFlags And LogWorkResultFlags.SomeFailed) = 0 Then
                                copyFromParentActionProgress.Success = ProgressItem.SuccessEnum.Success
                                copyFromParentActionProgress.Progress = 100
                            End If
                        End If
                    End If
                End If

                ' importActionFailure lets scheduling run after a failed import even though
                ' doImport is still True.
                Dim importActionFailure As Boolean = False

                ' Import runs only when copying did not already succeed.
                If Not success AndAlso doImport Then

                    Dim importParams As New MyriadLog.ImportLogParams With {
                        .StartDateUtc = firstHourDateTimeUtc,
                        .EndDateUtc = lastHourDateTimeUtc
                    }
                    importParams.Reporting = MyriadLog.ImportLogReportingEnum.ProgressActionOnly
                    importParams.Progress = params.Progress
                    ' ScheduleAhead runs do not log individual import failures.
                    If params.Reason = AutoScheduleParams.ReasonEnum.ScheduleAhead Then importParams.LogImportFailures = False
                    Dim importFromFileResult As Boolean = Await playoutLog.ImportLogAsync(importParams)

                    stationTelemetry("importLogResult") = importFromFileResult.ToString
                    If importFromFileResult Then
                        success = True
                        hoursScheduled = True
                    Else
                        importActionFailure = True
                        failureReason = "Failed to import logs from files"
                        ' After a failed import, emergency runs keep scheduling without asking.
                        ' Silent and ScheduleAhead runs drop scheduling. Interactive runs ask the
                        ' user whether to schedule instead.
                        If Not params.EmergencySchedule Then
                            If params.SilentMode OrElse params.Reason = AutoScheduleParams.ReasonEnum.ScheduleAhead Then
                                doScheduleHours = False
                            ElseIf doScheduleHours Then
                                If params.WaitCursor IsNot Nothing Then
                                    params.WaitCursor.DisableCursorOverride = True
                                End If

                                If MessageBox.Show($"The hour(s) {firstHourDateTimeUtc.ToLocalTime.ToString("g")} to {lastHourDateTimeUtc.ToLocalTime.ToString("g")} could not be imported from the log files, do you want to schedule using Myriad Schedule instead?",
                                                  GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then
                                    doScheduleHours = False
                                End If

                                If params.WaitCursor IsNot Nothing Then
                                    params.WaitCursor.DisableCursorOverride = False
                                End If
                            End If
                        End If
                    End If

                End If

                ' Scheduling runs when nothing has succeeded yet and either import was never
                ' wanted or it was tried and failed.
                If Not success AndAlso doScheduleHours AndAlso (Not doImport OrElse importActionFailure) Then

                    ' On failure the scheduler's result is returned directly. Finally still
                    ' releases the semaphore and the progress bar, but adverts, purging, the
                    ' notification and the telemetry event are all skipped.
                    Dim scheduleResult As AutoScheduleResult = Await ScheduleHoursIntoLogAsync(params)

                    success = scheduleResult.SchedulingResult

                    If scheduleResult.SchedulingResult Then
                        hoursScheduled = True
                    Else
                        ExitMethod2(DebugMode.Normal, "failed to schedule hours " & scheduleResult.FailureReason)
                        Return scheduleResult
                    End If

                    ' A bypassed category list is recorded as count -1 with zeros. Otherwise the
                    ' total, the active count and their rounded percentage are stored; for
                    ' example, 8 categories with 6 active gives 75. The percentage is written only
                    ' when the count is above zero.
                    If params.SongCategoryScheduleOrder IsNot Nothing Then
                        If params.BypassSongScheduling Then
                            stationScheduleMetrics("SongCatsCount") = -1
                            stationScheduleMetrics("SongCatsSelectedCount") = 0
                            stationScheduleMetrics("SongCatsSelectedPercentage") = 0
                        Else
                            stationScheduleMetrics("SongCatsCount") = params.SongCategoryScheduleOrder.Count
                            stationScheduleMetrics("SongCatsSelectedCount") = params.SongCategoryScheduleOrder.Where(Function(i) i.IsActive).Count
                            If stationScheduleMetrics("SongCatsCount") > 0 Then
                                stationScheduleMetrics("SongCatsSelectedPercentage") = Math.Round(100 * (stationScheduleMetrics("SongCatsSelectedCount") / stationScheduleMetrics("SongCatsCount")), 0)
                            End If
                        End If
                    End If

                    If params.LinkCategoryScheduleOrder IsNot Nothing Then
                        If params.BypassLinkScheduling Then
                            stationScheduleMetrics("LinkCatsCount") = -1
                            stationScheduleMetrics("LinkCatsSelectedCount") = 0
                            stationScheduleMetrics("LinkCatsSelectedPercentage") = 0
                        Else
                            stationScheduleMetrics("LinkCatsCount") = params.LinkCategoryScheduleOrder.Count
                            stationScheduleMetrics("LinkCatsSelectedCount") = params.LinkCategoryScheduleOrder.Where(Function(i) i.IsActive).Count
                            If stationScheduleMetrics("LinkCatsCount") > 0 Then
                                stationScheduleMetrics("LinkCatsSelectedPercentage") = Math.Round(100 * (stationScheduleMetrics("LinkCatsSelectedCount") / stationScheduleMetrics("LinkCatsCount")), 0)
                            End If
                        End If
                    End If

                    stationTelemetry("scheduleHoursIntoLogResult") = success.ToString

                End If

                ' Adverts are added only after a successful fill, or when no fill was needed.
                If success AndAlso doScheduleAdverts Then

                    ' When ScheduleAdverts is set, adverts are placed by the AdvertScheduler.
                    ' Otherwise the advert logs are merged into the playout log.
                    If stationSettings.Scheduling.ScheduleAdverts Then

                        Append("Calling adScheduler.ScheduleAdverts", DebugMode.Normal, DebugIndent.None)
                        Dim scheduleAdvertsParams As New AdvertScheduleParams With {
                            .StationId = StationId,
                            .RequestedStartTimeUtc = firstHourDateTimeUtc,
                            .RequestedEndTimeUtc = lastHourDateTimeUtc
                        }

                        ' Outside Normal QAE mode, adverts are locked up to the end of the current
                        ' hour; for example, a current hour of 14:00 locks everything before
                        ' 14:59:59. The reason can then override this: schedule-ahead always
                        ' unlocks, and fix-errors unlocks only when forced.
                        If params.QAEState IsNot Nothing AndAlso params.QAEState.Mode <> DbCoreShared.QaeModeEnum.Normal AndAlso params.QAEState.CurrentHourDateTimeUtc > DateTime.MinValue Then
                            scheduleAdvertsParams.AdvertsLockedBeforeDateTimeUtc = params.QAEState.CurrentHourDateTimeUtc.AddHours(1).AddSeconds(-1)
                        End If

                        Select Case params.Reason
                            Case AutoScheduleParams.ReasonEnum.ScheduleAhead, AutoScheduleParams.ReasonEnum.RemoteScheduleAhead
                                scheduleAdvertsParams.AdvertsLockedBeforeDateTimeUtc = Nothing
                            Case AutoScheduleParams.ReasonEnum.UserFixErrors, AutoScheduleParams.ReasonEnum.RemoteUserFixErrors
                                If params.ForceAdvertMerge Then
                                    scheduleAdvertsParams.AdvertsLockedBeforeDateTimeUtc = Nothing
                                End If
                        End Select

                        Dim adScheduler As IAdvertScheduler = New AdvertScheduler(MyriadDatabase, scheduleAdvertsParams)
                        adScheduler.SingleProgress = params.MergeAdvertsProgress
                        adScheduler.CurrentProgress = params.MergeAdvertsProgress
                        ' With no caller-supplied advert progress item, the copy action item is
                        ' reused, or a new "Scheduling/Merging Adverts" item is created. If there
                        ' is no overall progress either, the scheduler gets Nothing. A
                        ' caller-supplied item is added to the overall progress only if it is not
                        ' already there.
                        If adScheduler.SingleProgress Is Nothing Then
                            If params.Progress IsNot Nothing AndAlso copyFromParentActionProgress Is Nothing Then
                                copyFromParentActionProgress = New Common5.ProgressItem("Scheduling/Merging Adverts")
                                params.Progress.AddAction(copyFromParentActionProgress)
                            End If
                            adScheduler.CurrentProgress = copyFromParentActionProgress
                            adScheduler.SingleProgress = copyFromParentActionProgress
                        Else
                            If params.MergeAdvertsProgress IsNot Nothing AndAlso params.Progress IsNot Nothing AndAlso Not params.Progress.Actions.Contains(params.MergeAdvertsProgress) Then
                                params.Progress.AddAction(params.MergeAdvertsProgress)
                            End If
                        End If
                        ' Advert exceptions are reported here so that advertsMerged stays False
                        ' while purging and the notification still go ahead.
                        Try
                            advertsMerged = Await adScheduler.ScheduleAdvertsAsync(params.SilentMode)
                        Catch ex As Exception
                            ReportError("scheduling adverts into the scheduled log", ex, params.SilentMode)
                        End Try

                        stationTelemetry("scheduleAdvertLogResult") = advertsMerged.ToString
                    Else
                        Append("Calling MergeAdvertLogs", DebugMode.Normal, DebugIndent.None)
                        ' The merge keeps breaks that already exist in the log and reports
                        ' progress as action items only.
                        Dim mal As New MyriadLog.MergeAdvertLogsParams(firstHourDateTimeUtc, lastHourDateTimeUtc, True, params.CurrentUser, params.Reason) With {
                            .OverWriteExistingBreaks = False,
                            .SingleProgress = params.MergeAdvertsProgress
                        }
                        Dim mergeResult As MyriadLog.MergeAdvertLogResult = Await playoutLog.MergeAdvertLogAsync(mal, MyriadLog.ImportLogReportingEnum.ProgressActionOnly, params.Progress)
                        advertsMerged = mergeResult.Success

                        stationTelemetry("mergeAdvertLogResult") = advertsMerged.ToString

                    End If

                End If

                ' Year > 1 skips purging when the first hour is DateTime.MinValue. Purging also
                ' needs a retention setting and a log whose first sequence base is above zero.
                If firstHourDateTimeUtc.Year > 1 AndAlso params.AutoPurge AndAlso stationSettings.Scheduling.RemoveLogEntriesAfterDays > 0 Then
                    Dim firstSequence As LogItemSequence = playoutLog.ReadFirstSequence()
                    If firstSequence.SequenceBase > 0 Then

                        ' The cutoff is the earlier of now minus the retention days and three
                        ' hours before the first scheduled hour, so the hours being filled stay
                        ' out of the deleted range. For example, with 7 days' retention and a
                        ' first hour 8 days ago, the cutoff is that hour minus 3 hours.
                        Dim removeHoursBefore As Date = firstHourDateTimeUtc.Subtract(TimeSpan.FromHours(3))

                        Dim useAge As Date = Date.UtcNow.Subtract(TimeSpan.FromDays(stationSettings.Scheduling.RemoveLogEntriesAfterDays))
                        If useAge >= removeHoursBefore Then useAge = removeHoursBefore

                        Dim params1 As New MyriadLog.DeleteHoursParams With {
                            .FirstHourUtc = firstSequence.SequenceBaseDateTimeUtc,
                            .LastHourUtc = useAge,
                            .Reason = MyriadLog.DeleteHoursParams.DeleteHoursReasonEnum.RemoveOldEntries,
                            .CurrentUser = params.CurrentUser
                        }
                        If params.Progress IsNot Nothing Then
                            ' The new action becomes the current one, so CurrentActionSuccess
                            ' below marks it.
                            params.Progress.AddAction("Removing old Log entries")
                        End If
                        Dim deleteResult As Boolean = Await playoutLog.DeleteHoursAsync(params1, MyriadLog.ImportLogReportingEnum.ProgressActionOnly, params.Progress)

                        stationTelemetry("autoPurgeResult") = deleteResult.ToString
                        If params.Progress IsNot Nothing Then
                            params.Progress.CurrentActionSuccess = If(deleteResult, ProgressItem.SuccessEnum.Success, ProgressItem.SuccessEnum.Failed)
                        End If
                    End If
                End If

                ' Tested-item purging is skipped in emergency runs and needs KeepTestedItemsList.
                ' The retention days are read from the playout log's own station settings, and the
                ' last progress action is passed in to report against.
                If firstHourDateTimeUtc.Year > 1 AndAlso Not params.EmergencySchedule AndAlso params.AutoPurge AndAlso stationSettings.Scheduling.KeepTestedItemsList AndAlso stationSettings.Scheduling.RemoveTestedItemsAfterDays > 0 Then
                    If params.Progress IsNot Nothing Then
                        params.Progress.AddAction("Removing old tested item information")
                    End If
                    Dim result As BooleanResult = Await MyriadDatabase.PurgeRejectedItemsAsync(playoutLog.StationId, playoutLog.StationSettings.Scheduling.RemoveTestedItemsAfterDays, params.Progress?.Actions.LastOrDefault)
                    If params.Progress IsNot Nothing Then
                        params.Progress.CurrentActionSuccess = If(result?.Result, ProgressItem.SuccessEnum.Success, ProgressItem.SuccessEnum.Failed)
                    End If
                    stationTelemetry("autoPurgeTestedItemsResult") = result?.Result.ToString
                End If

                ' A notification is raised only when hours were filled by copying, import or
                ' scheduling; adverts alone do not trigger one. Its type depends on the reason.
                If hoursScheduled Then
                    Dim notificationType As NotificationTypeEnum
                    Select Case params.Reason
                        Case AutoScheduleParams.ReasonEnum.StartingEmptyLog, AutoScheduleParams.ReasonEnum.UserAskedToFill, AutoScheduleParams.ReasonEnum.RemoteUserAskedToFill
                            notificationType = NotificationTypeEnum.ScheduleUserScheduled
                        Case AutoScheduleParams.ReasonEnum.EmergencyEndOfLog
                            notificationType = NotificationTypeEnum.ScheduleEmergencyScheduled
                        Case Else
                            notificationType = NotificationTypeEnum.ScheduleAutoScheduled
                    End Select

                    Dim notificationItems(3) As String
                    ' The four message items are the station name (or the id when the station is
                    ' unknown), the user name, and the local first and last hours.
                    notificationItems(0) = If(station IsNot Nothing, station.StationName, StationId)
                    notificationItems(1) = If(params.CurrentUser Is Nothing, "(Unknown)", params.CurrentUser.Name)
                    notificationItems(2) = firstHourDateTimeUtc.ToLocalTime.ToString
                    notificationItems(3) = lastHourDateTimeUtc.ToLocalTime.ToString
                    Dim notificationParams As GaldeLio.MyriadDatabaseCore5.Notifications.NotificationParams = GaldeLio.MyriadDatabaseCore5.Notifications.Manager.GetNotificationParams(notificationType, notificationItems)
                    ' The task is not awaited, so the run does not wait for delivery. It is
                    ' addressed to the family settings station when the station is known.
                    MyriadDatabase.NotificationManager.TriggerNotificationAsync(notificationType, If(station IsNot Nothing, station.FamilySettingsStationId, StationId), notificationParams)

                End If

            Catch ex As Exception
                ReportError("scheduling into the scheduled log", ex, params.SilentMode)
            End Try

        Finally
            ' Runs on every exit from the inner block, including the early return after a
            ' scheduling failure, so the next run can take the semaphore.
            playoutLog.AutoScheduleActive = False
            playoutLog.AutoScheduleActiveSemaphore.Release()
            If usedProgressActionContainer Then
                params.AppCallback.ReleaseDockedProgressBar(params.Sender, params.Progress)
                params.Progress = Nothing
            End If
        End Try

        ' Reached only when scheduling did not fail, so the event also covers runs that ended in a
        ' caught exception.
        stationTelemetry("success") = success.ToString
        _ObjectWatcher.TrackEvent("AutoSchedule", stationTelemetry, stationScheduleMetrics)

        ExitMethod2(DebugMode.Normal, "")

        ' failureReason is set only by a failed import and is kept even if scheduling then
        ' succeeds. For example, a failed import followed by a successful schedule returns True
        ' with "Failed to import logs from files".
        Return New AutoScheduleResult(success, failureReason)

    End Function

End Class
