' Merges scheduled advert log files into one station's log, one UTC hour at a time, over a
' requested range. It can first remove existing adverts. For each hour it reads the log's advert
' placeholders and advert breaks, and it loads the advert files that the station settings list for
' that local hour. Placeholder adverts are replaced with matching file items, and cued breaks get
' a split-break length. The database changes for an hour are committed in one transaction, after
' which the item times are recalculated and the hour is flagged as merged. Counts go into a
' MergeAdvertLogResult, and the run ends by raising a change event, writing history and triggering
' a notification.
Imports System.ComponentModel
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.Directory5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadCore5.Splits
Imports GaldeLio.MyriadMediaEngineCore5

Partial Public Class MyriadLog
    Implements ILog, INotifyPropertyChanged

    ''' <summary>
    ''' The return value tells the caller what happened. Nothing means the database work or the
    ''' removal of adverts failed. A result whose Success is False means the user cancelled or a
    ''' replacement failed part way, and any hours committed before that stay saved. Otherwise the
    ''' counts cover the whole range.
    ''' </summary>
    Public Async Function MergeAdvertLogAsync(ByVal params As MergeAdvertLogsParams,
                                                                      ByVal reporting As ImportLogReportingEnum,
                                                                      ByVal progress As ProgressClass) As Task(Of MergeAdvertLogResult)


        'if overwrite existing breaks we need to remove all existing adverts first...
        'then we need to loop through all the logs 

        '1. check all the logs available for the supplied time and look in each log for Advert Breaks - not breaks with items in them but Advert break items...
        '2. see if items can be found to fill those breaks and consider for insertion of up to 1 hour of items. 
        '3. if items are found that break is filled, then the effect can be shortened if necessary and used in the list (on air) and greyed out scheduled breaks will be removed acording to play time.

        Dim result As New MergeAdvertLogResult
        ' Without parameters there is no range to work on, so an empty default result is returned.
        If params Is Nothing Then
            System.Diagnostics.Debug.Print("no params supplied")
            Return result
        End If
        System.Diagnostics.Debug.Print($"stationId:{StationId},startDateUtc {params.FirstHourUtc}, endDateUtc {params.LastHourUtc}")

        Dim substituteParams = params

        ' The first hour is rounded down to the start of its hour and the last hour is pushed to
        ' hh:59:59. For example, 06:25 becomes 06:00 and 08:10 becomes 08:59:59, so whole hours
        ' are processed.
        substituteParams.FirstHourUtc = substituteParams.FirstHourUtc.Date.AddHours(substituteParams.FirstHourUtc.Hour)
        substituteParams.LastHourUtc = substituteParams.LastHourUtc.Date + New TimeSpan(substituteParams.LastHourUtc.Hour, 59, 59)

        ' This is True when the Messageboxes flag is absent. It is passed to every call below so
        ' that those calls report quietly instead of showing dialogs.
        Dim noMessages As Boolean = ((reporting And ImportLogReportingEnum.Messageboxes) = 0)

        ' This holds the running counts. The cancel and failure returns below send it back before
        ' Success is set, so those results read as unsuccessful.
        Dim newSuccess As New MergeAdvertLogResult

        Try
            'reading data
            Using sqlConnection = Await _MyriadDatabase.GetNewDbConnectionAsync(False)

                ' With overwrite set, every advert in the rounded range is removed before merging.
                ' If that removal fails, a history entry is written and Nothing is returned, so no
                ' partial merge happens on top of old adverts.
                If substituteParams.OverWriteExistingBreaks Then
                    progress?.AddAction("Remove current adverts")
                    'ok, first we delete everything...
                    Dim removeResult = Await RemoveAdvertsAsync(New RemoveAdvertsParams(substituteParams.FirstHourUtc, substituteParams.LastHourUtc, False, substituteParams.CurrentUser), progress?.Actions?.LastOrDefault(), noMessages)
                    If Not removeResult.Success Then
                        LogActionWithDatesToHistory(SecurityLogging.ScheduledLogEventIdsEnum.LogAdvertsMerged, substituteParams.FirstHourUtc, substituteParams.LastHourUtc, "Failed to remove any previous adverts", EventItem.DirectoryEventStatusEnum.FailureOrError)
                        Return Nothing 'failed to remove all advert breaks
                    Else
                        'we were successful...
                        If progress IsNot Nothing Then
                            progress.CurrentActionCaption = "Removed current adverts."
                            progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success
                        End If
                    End If
                End If

                Dim progressStep1 As ProgressItem = Nothing
                ' The overall progress item is only added when the last hour's sequence base is
                ' greater than the first hour's, meaning the range reaches past one sequence base.
                If progress IsNot Nothing AndAlso LogItemSequence.GetSequenceBaseFromUtcDateTime(substituteParams.LastHourUtc) > LogItemSequence.GetSequenceBaseFromUtcDateTime(substituteParams.FirstHourUtc) Then
                    progressStep1 = New ProgressItem($"Merging adverts (Log ID:{_StationId})")
                    progress.AddAction(progressStep1)
                End If
                Dim progressStep2 As ProgressItem = Nothing
                ' This starts as an empty string. VB string comparison treats Nothing and "" as
                ' equal, so an hour with no listed files never triggers a reload at the check
                ' below.
                Dim lastLogFileName As String = ""

                Dim scheduledLogFiles As List(Of ScheduledLogFile) = Nothing 'these will remain open until the end and will be saved together.
                ' mergeAdverts records whether any break was actually filled, and it drives the
                ' change event and the notification. cleanupAdvertBreaks records whether any
                ' candidate break was met at all, and it drives the last-sent stamp and the
                ' success history entry.
                Dim mergeAdverts As Boolean = False
                Dim cleanupAdvertBreaks As Boolean = False

                Dim currentHour = substituteParams.FirstHourUtc.ToUniversalTime
                ' Because the last hour ends at hh:59:59, adding one hour at a time includes the
                ' final hour and then stops.
                While currentHour <= substituteParams.LastHourUtc
                    System.Diagnostics.Debug.Print($"CurrentHour '{currentHour}'")

                    ' i1MultiProgress is the share of the range already done. Because the rounding
                    ' makes the span at least 59:59, the divisor is never zero. For 06:00 to
                    ' 08:59:59 at 07:00, it is 100 × 3600 / 10799 ≈ 33.3.
                    Dim i1MultiProgress As Double = 100 _
                    * (currentHour.Ticks - substituteParams.FirstHourUtc.Ticks) _
                    / (substituteParams.LastHourUtc.Ticks - substituteParams.FirstHourUtc.Ticks)

                    ' i2MultiProgress is the share of the whole range that one hour takes, about
                    ' 33.3 in the example above. It is used to move the single progress value
                    ' smoothly within the current hour.
                    Dim i2MultiProgress As Double = 100 _
                    * TimeSpan.FromHours(1).Ticks _
                    / (substituteParams.LastHourUtc.Ticks - substituteParams.FirstHourUtc.Ticks)

                    If substituteParams.SingleProgress IsNot Nothing Then substituteParams.SingleProgress.Progress = i1MultiProgress

                    Dim analysisSaved As Boolean = False
                    If progressStep1 IsNot Nothing Then
                        ' The span is clamped to at least one hour. A one-hour range therefore
                        ' shows 0 at its only hour rather than dividing by a fraction.
                        progressStep1.Progress = 100 * ((currentHour - substituteParams.FirstHourUtc).TotalHours / ModGeneral.Max((substituteParams.LastHourUtc - substituteParams.FirstHourUtc).TotalHours, 1))
                    End If
                    Dim logHourStart = GetSequenceWithHourStartIndex(currentHour)

                    ' A missing hour start item means the hour is not in the log. That hour is
                    ' skipped, after asking the user first if message boxes are enabled.
                    Dim doHourExist = ReadHourStartItem(currentHour, noMessages)
                    If doHourExist Is Nothing Then
                        If progressStep2 IsNot Nothing Then progressStep2.Success = ProgressItem.SuccessEnum.Failure
                        System.Diagnostics.Debug.Print($"Hour not found in log '{currentHour}'")
                        If (reporting And ImportLogReportingEnum.Messageboxes) <> 0 Then
                            If progressStep2 IsNot Nothing Then progressStep2.Success = ProgressItem.SuccessEnum.Failure
                            'we need to correct that here than prevents any analysis. If a whole day fails, then we can ask here if continue???
                            If Not (IsSameHour(currentHour, substituteParams.FirstHourUtc) And IsSameHour(currentHour, substituteParams.LastHourUtc)) Then
                                If MessageBox.Show($"The hour {currentHour.ToLocalTime.ToString("g")} could not be found in the Log, do you want to continue merging advert logs?", GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
                                    If progressStep1 IsNot Nothing Then
                                        progressStep1.Success = ProgressItem.SuccessEnum.Failure
                                    End If
                                    LogActionWithDatesToHistory(SecurityLogging.ScheduledLogEventIdsEnum.LogAdvertsMerged, substituteParams.FirstHourUtc, substituteParams.LastHourUtc, $"User cancelled when {currentHour} (UTC) hour was not found in log", EventItem.DirectoryEventStatusEnum.FailureOrError)
                                    Return newSuccess 'report the user pressed cancel ...need a new status here.
                                End If
                            End If
                        End If
                        'then we carry on??? 
                        currentHour = currentHour.AddHours(1)
                        Continue While
                    End If

                    Dim captionString As String = $"Reading Advert Breaks for {currentHour.ToLocalTime.ToString("g")}"
                    If progress IsNot Nothing Then
                        ' One per-hour progress item is created and then reused for every later
                        ' hour. Its state is reset here so that a failure from the previous hour
                        ' does not carry over.
                        If progressStep2 Is Nothing Then
                            progressStep2 = New ProgressItem(captionString)
                            progress.AddAction(progressStep2)
                        Else
                            progressStep2.Success = 0
                            progressStep2.Caption = captionString
                            progressStep2.Progress = 0
                        End If
                    End If


                    Dim whereAdverts As String = $"(ItemType={MyriadItemTypes.Advert.ToInvariantString} OR ItemType={MyriadItemTypes.AdvertBreak.ToInvariantString}) "
                    ' Both advert items and advert break items are read from the hour start
                    ' sequence to the hour's last sequence. If there are none, the hour is flagged
                    ' as merged straight away, since there is nothing to fill.
                    Dim existingAdvertBreaks As LogItems = ReadItems(GetSequenceWithHourStartIndex(currentHour), GetSequenceWithLastIndex(currentHour), LogItem.AdditionalInfoEnum.None, whereAdverts, noMessages)
                    If existingAdvertBreaks Is Nothing OrElse existingAdvertBreaks.Count = 0 Then
                        SetHourEditFlags(logHourStart.SequenceBase, LogItemFlagsEnum.HourAdvertsMerged)
                        If progressStep2 IsNot Nothing Then
                            progressStep2.Caption = $"No Adverts breaks in {currentHour.ToLocalTime.ToString("g")}"
                            progressStep2.Success = ProgressItem.SuccessEnum.Success
                            progressStep2.Progress = 100
                        End If
                        currentHour = currentHour.AddHours(1)
                        Continue While 'no breaks found for this hour
                    End If

                    'ok, we have some data analysed we can then populate some adverts...
                    'at this point we have the advert breaks.
                    'now we look for adverts that belong in this hour.
                    'the filename should exist but only the first file will contain anything with the appropriate Reference DateTimes.
                    'we need to know how many files are valid in the list....
                    Dim lastHourADvertLogFiles As List(Of String) = StationSettings.AdvertLogs.GetFilenames(currentHour.ToLocalTime())
                    If lastHourADvertLogFiles Is Nothing Then lastHourADvertLogFiles = New List(Of String)
                    ' The slot list is sized once, from the first hour that gets this far. Later
                    ' hours reuse those slots, and the loaded files stay in them until they are
                    ' replaced.
                    If scheduledLogFiles Is Nothing Then
                        'ok, we need to load some files 
                        scheduledLogFiles = New List(Of ScheduledLogFile)
                        For i = 0 To lastHourADvertLogFiles.Count - 1
                            scheduledLogFiles.Add(Nothing)
                        Next
                    Else
                    End If

                    'if the first in the list has not changed do not update
                    If lastHourADvertLogFiles.FirstOrDefault <> lastLogFileName Then 'capture this if the file needs to be updated according to the subsequent filename save the next filename in this one.
                        lastLogFileName = lastHourADvertLogFiles.FirstOrDefault
                        For index = 0 To lastHourADvertLogFiles.Count - 1
                            If progressStep2 IsNot Nothing Then
                                progressStep2.Caption = $"Loading log file '{System.IO.Path.GetFileName(lastHourADvertLogFiles(index))}'"
                            End If
                            scheduledLogFiles(index) = New ScheduledLogFile(_MyriadDatabase, _StationId, StationSettings.AdvertLogs.MediaFieldIsExternalReference, progress)
                            ' A file that fails to load leaves its slot as Nothing. Every later
                            ' search filters those slots out.
                            If Await scheduledLogFiles(index).LoadFileAsync(lastHourADvertLogFiles(index), currentHour.ToLocalTime, noMessages, ScheduledLogFile.LoadPeriodEnum.All, -1.0F) Then
                                ' Items whose reference date equals the default Date (Nothing)
                                ' carry only a time of day. They get the current hour's local date
                                ' added to that time and are converted to UTC, so they can match
                                ' log times exactly.
                                For Each item In (scheduledLogFiles(index).LogItems.Where(Function(i) i.ReferenceDateTimeUtc.Date <= Nothing)).ToList
                                    item.ReferenceDateTimeUtc = (currentHour.ToLocalTime.Date + item.ReferenceDateTimeUtc.TimeOfDay).ToUniversalTime()
                                Next
                            Else
                                'don't add it
                                scheduledLogFiles(index) = Nothing
                            End If
                        Next
                    End If

                    If progressStep2 IsNot Nothing Then
                        progressStep2.Caption = captionString
                    End If


                    ' Merging only happens when at least one loaded file has items. Otherwise the
                    ' hour is neither changed nor flagged as merged, so it can be picked up by a
                    ' later run.
                    If scheduledLogFiles IsNot Nothing AndAlso scheduledLogFiles.Any(Function(f) f IsNot Nothing AndAlso f.LogItems.Count > 0) Then
                        Try
                            ' All replacements for one hour share this transaction. Either all of
                            ' the hour's placeholders are saved or the rollback below undoes them.
                            Using transaction = sqlConnection.BeginTransaction(System.Data.IsolationLevel.ReadUncommitted)
                                If progressStep2 IsNot Nothing Then
                                    progressStep2.Caption = captionString
                                    progressStep2.Progress = 10
                                End If

                                If progressStep2 IsNot Nothing Then
                                    progressStep2.Caption = $"Merging Adverts for {currentHour.ToLocalTime.ToString("g")}"
                                    progressStep2.Progress = 10
                                End If

                                'look for each item in the other daily logs.
                                For index = 1 To existingAdvertBreaks.Count
                                    ' The fraction runs index / (count + 1), so for three items it
                                    ' is 0.25, 0.5 and 0.75. The bar only reaches 100 once the
                                    ' loop ends.
                                    Dim progressPercent As Double = index / (existingAdvertBreaks.Count + 1)
                                    If progressStep2 IsNot Nothing Then progressStep2.Progress = 10 + 90 * progressPercent
                                    If substituteParams.SingleProgress IsNot Nothing Then substituteParams.SingleProgress.Progress = i1MultiProgress + i2MultiProgress * (0.1 + 0.9 * progressPercent)

                                    Dim advertBreakFromLog As LogItem = existingAdvertBreaks.Item(index - 1)
                                    Select Case advertBreakFromLog.ItemType

                                        Case MyriadItemTypes.Advert
                                            'does this one exist in the file logs...
                                            If advertBreakFromLog.ItemStatus <> LogItemStatusEnum.Bad Then Continue For

                                            newSuccess.TotalBreaksFound += 1

                                            If progressStep2 IsNot Nothing Then
                                                progressStep2.Caption = $"Merging Adverts for {advertBreakFromLog.ReferenceDateTimeUtc.ToLocalTime.ToString("g")}"
                                            End If

                                            Dim foundAdvert As New LogItems

                                            'find the media in each file...
                                            For Each logFile In scheduledLogFiles.Where(Function(f) f IsNot Nothing)
                                                ' Candidates must have exactly the same UTC
                                                ' reference time and the same item type. The matches
                                                ' from each loaded file are added in file-slot
                                                ' order.
                                                foundAdvert.AddItems(logFile.LogItems.Where(Function(f) f.ReferenceDateTimeUtc = advertBreakFromLog.ReferenceDateTimeUtc And f.ItemType = advertBreakFromLog.ItemType).Select(Function(a) a).ToList)
                                            Next

                                            If foundAdvert.Count > 0 Then
                                                'now sort out some times.
                                                foundAdvert.ToList.ForEach(Sub(a) a.ReferenceDateTimeUtc = advertBreakFromLog.ReferenceDateTimeUtc)
                                                ' The last inserted advert takes the placeholder's
                                                ' chain type, so whatever followed the placeholder
                                                ' stays chained in the same way.
                                                foundAdvert.Last.ChainType = advertBreakFromLog.ChainType

                                                'get the item sequence and fix that...
                                                If Not PrvReplaceItemWithItems(advertBreakFromLog.ItemSequence, foundAdvert, sqlConnection, transaction, noMessages) Then
                                                    'failed to update the database.
                                                    transaction.Rollback()
                                                    'and then we report an error....
                                                    If progressStep2 IsNot Nothing Then progressStep2.Success = ProgressItem.SuccessEnum.Failure
                                                    ' When a replacement fails, the current hour's
                                                    ' transaction is rolled back and the run stops.
                                                    ' Hours committed in earlier iterations stay saved.
                                                    LogActionWithDatesToHistory(SecurityLogging.ScheduledLogEventIdsEnum.LogAdvertsMerged, substituteParams.FirstHourUtc, substituteParams.LastHourUtc, $"failed to merged adverts for  {currentHour} (UTC)", EventItem.DirectoryEventStatusEnum.FailureOrError)
                                                    Return newSuccess
                                                End If

                                                newSuccess.TotalAdvertsMerged += foundAdvert.Count
                                                newSuccess.TotalBreaksFilled += 1
                                                mergeAdverts = True
                                                analysisSaved = True
                                            End If
                                            cleanupAdvertBreaks = True

                                        Case MyriadItemTypes.AdvertBreak

                                            ' Only breaks that have not played and are still cued
                                            ' are filled. Breaks that have played or are in any
                                            ' other state are not counted.
                                            If Not advertBreakFromLog.HasPlayed AndAlso advertBreakFromLog.PlayingState = LogItemPlayingStateEnum.Cued Then

                                                newSuccess.TotalBreaksFound += 1

                                                If progressStep2 IsNot Nothing Then
                                                    progressStep2.Caption = $"Merging Adverts for {advertBreakFromLog.ReferenceDateTimeUtc.ToLocalTime.ToString("g")}"
                                                End If

                                                Dim foundAdverts As New LogItems

                                                'find the media in each file...
                                                For Each logFile In scheduledLogFiles.Where(Function(f) f IsNot Nothing)
                                                    foundAdverts.AddItems(logFile.LogItems.Where(Function(f) f.ReferenceDateTimeUtc = advertBreakFromLog.ReferenceDateTimeUtc And f.ItemType = MyriadItemTypes.Advert).Select(Function(a) a).ToList)
                                                Next
                                                ' The break length is the sum of the matching
                                                ' adverts' lengths, with any negative length counted
                                                ' as zero. For example, 30 s, 20 s and -1 s give 50
                                                ' s.
                                                Dim totalBreakLength As TimeSpan = TimeSpan.FromSeconds(foundAdverts.Select(Function(a) ModGeneral.Max(a.ReferenceLength.TotalSeconds, 0)).Sum)

                                                Dim advertSplitBreak As New SplitBreak(advertBreakFromLog.ReferenceDateTimeUtc, totalBreakLength)
                                                ' The break is only counted as filled when the
                                                ' split-break length is written successfully. In
                                                ' that case the found adverts are counted as merged,
                                                ' but they are not inserted as items.
                                                If WriteSplitBreakLength(advertSplitBreak, noMessages) Then
                                                    newSuccess.TotalAdvertsMerged += foundAdverts.Count
                                                    newSuccess.TotalBreaksFilled += 1
                                                    mergeAdverts = True
                                                    analysisSaved = True
                                                End If

                                                ' This is set whenever a candidate break was
                                                ' handled, even if nothing was found to fill it.
                                                cleanupAdvertBreaks = True
                                            End If

                                    End Select
                                Next index

                                If progressStep2 IsNot Nothing Then
                                    progressStep2.Caption = $"Merged Adverts for {currentHour.ToLocalTime.ToString("g")}"
                                    progressStep2.Success = ProgressItem.SuccessEnum.Success
                                    progressStep2.Progress = 100
                                End If

                                transaction.Commit()
                                ' The isolation level is reset after the commit, so later use of
                                ' this connection does not keep reading uncommitted data.
                                DatabaseFn.ResetIsolationLevel(sqlConnection)
                            End Using
                            ' Item times are only recalculated from the hour start when something
                            ' in this hour was saved.
                            If analysisSaved Then
                                Me.ItemEditedUpdateTimes(logHourStart, Nothing, substituteParams.ForceUpdateTimes, False, noMessages)
                            End If

                            Me.SetHourEditFlags(logHourStart.SequenceBase, LogItemFlagsEnum.HourAdvertsMerged)
                        Catch ex As Exception
                            ' Any error inside one hour is reported and the loop moves on to the
                            ' next hour. That hour is not flagged as merged.
                            ReportError($"starting a new transaction to merge the adverts for '{currentHour.ToLocalTime.ToString("g")}'", ex, noMessages)
                        End Try
                    End If
                    currentHour = currentHour.AddHours(1)
                End While

                If mergeAdverts Then
                    ' One change event covers the whole rounded range, rather than one event per
                    ' hour.
                    RaiseEvent HoursChangedEvent(Me, substituteParams.FirstHourUtc, substituteParams.LastHourUtc, ILog.HoursChangeTypeEnum.AdvertsMerged)
                End If

                ' Success is set even if some hours were skipped or failed inside their own error
                ' handler.
                newSuccess.Success = True
                If progressStep2 IsNot Nothing Then
                    progressStep2.Caption = newSuccess.GetResultsString
                    progressStep2.Success = ProgressItem.SuccessEnum.Success
                    progressStep2.Progress = 100
                End If
                If cleanupAdvertBreaks Then
                    'if we got so far then we set the file time...
                    StationSettings.AdvertLogs.SetLogsLastSent(Now, Environment.UserName)
                    LogActionWithDatesToHistory(SecurityLogging.ScheduledLogEventIdsEnum.LogAdvertsMerged, substituteParams.FirstHourUtc, substituteParams.LastHourUtc, "", EventItem.DirectoryEventStatusEnum.Success)
                End If
                If mergeAdverts Then
                    'send notifications..
                    Dim notificationType As GaldeLio.MyriadDatabaseCore5.Notifications.NotificationTypeEnum
                    ' The notification type depends on the caller's reason. Emergency end-of-log
                    ' runs, testing or manual runs, and every other reason each get their own
                    ' type.
                    Select Case params.Reason
                        Case AutoSchedule.AutoScheduleParams.ReasonEnum.EmergencyEndOfLog
                            notificationType = Notifications.NotificationTypeEnum.ScheduleEmergencyScheduledAdverts
                        Case AutoSchedule.AutoScheduleParams.ReasonEnum.TestingAutoSchedule, AutoSchedule.AutoScheduleParams.ReasonEnum.ManualAutoSchedule
                            notificationType = Notifications.NotificationTypeEnum.ScheduleUserScheduledAdverts
                        Case Else
                            notificationType = Notifications.NotificationTypeEnum.ScheduleAutoScheduledAdverts
                    End Select
                    ' The station name is used when station info exists, otherwise the station ID.
                    ' A missing user is shown as "(Unknown)", and the range is sent as local time
                    ' strings.
                    Dim notificationParams = Notifications.Manager.GetNotificationParams(notificationType, If(StationInfo IsNot Nothing, StationInfo.StationName, StationId), If(substituteParams.CurrentUser Is Nothing, "(Unknown)", substituteParams.CurrentUser.Name), substituteParams.FirstHourUtc.ToLocalTime.ToString, substituteParams.LastHourUtc.ToLocalTime.ToString)
                    ' The notification is only sent when station info is available, because it
                    ' needs the family station ID.
                    If StationInfo IsNot Nothing Then DirectCast(MyriadDatabase, MyriadDatabase).NotificationManager.TriggerNotificationAsync(notificationType, CStr(StationInfo.FamilySettingsStationId), notificationParams)

                End If

                If progressStep1 IsNot Nothing Then
                    progressStep1.Caption = "Merge Adverts - Finished"
                    progressStep1.Success = ProgressItem.SuccessEnum.Success
                    progressStep1.Progress = 100
                End If


                Return newSuccess
            End Using

        Catch ex As Exception
            If progress IsNot Nothing Then progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Failure
            LogActionWithDatesToHistory(SecurityLogging.ScheduledLogEventIdsEnum.LogAdvertsMerged, substituteParams.FirstHourUtc, substituteParams.LastHourUtc, "Could not get a connection to the database " & ex.Message, EventItem.DirectoryEventStatusEnum.FailureOrError)

            ReportError("opening a connection to the database to start merging adverts '{0}'", ex, noMessages)
            Return Nothing
        End Try
    End Function


End Class
