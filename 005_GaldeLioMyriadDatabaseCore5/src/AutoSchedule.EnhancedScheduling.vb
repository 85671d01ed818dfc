' Fills a range of hours in a playout log in two passes and then saves the result. The first pass
' walks each hour, reads whatever the log already holds, and picks a clock from the station's
' assignment set, from stored answers or by asking the user. It then either imports log files for
' runs of import clocks or builds a new hour from a clock template. The second pass walks every
' hour again once per item type and active category, shifting decks where configured and
' scheduling each bad slot from the category's deck. Items, deck positions and hour timings are
' then written, the decks are squashed, and a history entry and an hours-changed event close the
' run.
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadDatabaseCore5.Media
Imports GaldeLio.MyriadDatabaseCore5.Scheduling

Partial Public Class AutoSchedule

#Region "Enhancedscheduling"

	''' <summary>
	''' Schedules every hour from startHourUtc to endHourUtc inclusive, all in whole UTC hours, into
	''' playoutLog. It returns a failure result at once when the clock assignment set is missing,
	''' when an emergency run has no clock, when the user cancels the clock prompt, or when a new
	''' hour cannot be added to the log. Otherwise it returns the accumulated result, whose
	''' FailureReason comes from skipped hours.
	''' </summary>
	Private Async Function ScheduleHoursIntoLogEnhancedAsync(ByVal params As AutoScheduleParams, ByVal thisStation As StationInfo, ByVal startHourUtc As DateTime, ByVal endHourUtc As DateTime, ByVal playoutLog As MyriadLog) As Task(Of AutoScheduleResult)

		EnterMethod2(DebugMode.Normal, "")

		' True only when the range covers three or more hour starts: 10:00 to 12:00 gives true,
		' while 10:00 to 11:00 gives false because 12:00 > 11:00 + 1h but 11:00 is not. It
		' pluralises the caption and decides whether the hour-template progress row is shown.
		Dim autoAddOnlyOneHour = endHourUtc > startHourUtc.AddHours(1)

		Dim progress = params.Progress
		' Records that this method asked for the docked bar, so every return path below knows it
		' must release the bar again.
		Dim showDockedProgressBar As Boolean = False
		' A docked multi-line bar is requested only when the caller passed no progress object, the
		' run is not silent, and there is an application callback to host it.
		If progress Is Nothing AndAlso Not params.SilentMode AndAlso params.AppCallback IsNot Nothing Then
			showDockedProgressBar = True
			progress = params.AppCallback.RequestDockedProgressBar(params.Sender, IAppCallback.RequestProgressBarStyleEnum.MultiLine)
			If progress IsNot Nothing Then
				progress.MultiLineCaption = "Schedule - AutoAdd Hour" & If(autoAddOnlyOneHour, "s", "")
				progress.ShowSuccess = True
				params.AppCallback.DisplayDockedProgressBar(params.Sender, progress)
			End If
		End If

		' The SchedulePlus enabler together with the database EnhancedMode setting decides whether
		' deck shifts are read; when either is off, deckShiftsList stays Nothing and no shuffles
		' or kicks happen later.
		Dim thisStationEnablerCodeInfo = Await MyriadDatabase.ReadStationEnablerCodeAsync(thisStation.FamilyStationId, , , params.SilentMode)
		Dim schedulePlusEnabled = thisStationEnablerCodeInfo IsNot Nothing AndAlso thisStationEnablerCodeInfo.SchedulePlus
		Dim deckShiftsList As List(Of CategoryDeckShifts) = Nothing
		If MyriadDatabase.DatabaseSettings.Scheduling.EnhancedMode AndAlso schedulePlusEnabled Then
			deckShiftsList = Await MyriadDatabase.ScheduleStorage.ReadDeckShiftsAsync(thisStation.StationId, Nothing, Nothing, Nothing, params.SilentMode)
		End If

		' The attributes station id is derived from the family station, so related stations read
		' the same category definitions.
		Dim stationAttributesId = MyriadDatabase.GetStationAttributesId(thisStation.FamilyStationId)

		' Station attributes are cached before the category read below and before the schedulers
		' use them.
		Await MyriadDatabase.CacheAllStationAttributesAsync()

		Dim itemCounts = MyriadDatabase.ScheduleStorage.ReadStationsItemCounts(playoutLog.AttributesStationId, params.SilentMode)

		' When the caller supplies only one of the two orders, only the missing one is filled. The
		' default is every audio or link category attribute in ascending attribute number.
		If params.SongCategoryScheduleOrder Is Nothing OrElse params.LinkCategoryScheduleOrder Is Nothing Then
			Dim attributes = Await MyriadDatabase.ReadStationAttributesAsync(stationAttributesId, MediaItemTypes.All, AttributeTypeInfo.AttributesTypeEnum.Category, params.SilentMode)
			If attributes IsNot Nothing Then
				If params.SongCategoryScheduleOrder Is Nothing Then params.SongCategoryScheduleOrder = (From a In attributes Where a.ItemType = MyriadItemTypes.Audio Order By a.AttributeNumber Select New ScheduleLogParams.CategoryDisplayTask(a, True)).ToList
				If params.LinkCategoryScheduleOrder Is Nothing Then params.LinkCategoryScheduleOrder = (From a In attributes Where a.ItemType = MyriadItemTypes.Link Order By a.AttributeNumber Select New ScheduleLogParams.CategoryDisplayTask(a, True)).ToList
			End If
		End If

		Dim createHoursProgressItem As ProgressItem = Nothing
		Dim readItemsProgressItem As ProgressItem = Nothing
		Dim chooseItemsProgressItem As ProgressItem = Nothing

		' createHoursProgressItem exists only for multi-hour runs. The read and choose rows exist
		' only when at least one of song or link scheduling is not bypassed, so every later update
		' checks each row for Nothing.
		If progress IsNot Nothing Then
			If autoAddOnlyOneHour Then
				createHoursProgressItem = New ProgressItem("Creating hour templates")
				progress.AddAction(createHoursProgressItem)
			End If
			If Not params.BypassLinkScheduling OrElse Not params.BypassSongScheduling Then
				readItemsProgressItem = New ProgressItem("")
				progress.AddAction(readItemsProgressItem)
				chooseItemsProgressItem = New ProgressItem("")
				progress.AddAction(chooseItemsProgressItem)
			End If
		End If

		' One Random instance is shared by every deck read in the second pass.
		Dim rnd As New Random

		'get the clock assignment set for the destination station - or if Inheriting then get it from the root station
		'*** NOTE that if the root station Is a family station And its set as "use family clock assignment set" then the assignments themselves will be unique (ie the destination station's ID) ONCE THE FILES HAVE BEEN REPLACED ***
		Dim clockAssignmentSet = Await MyriadDatabase.ScheduleStorage.ReadClockAssignmentSetAsync(0, thisStation.FamilyStationId, params.SilentMode)
		' Without an assignment set no hour can get a clock. The user is warned unless the run is
		' silent, with the wait cursor override turned off so the dialog is usable, and the method
		' ends before any hour is touched.
		If clockAssignmentSet Is Nothing Then
			If Not params.SilentMode Then
				If params.WaitCursor IsNot Nothing Then params.WaitCursor.DisableCursorOverride = True
				MessageBox.Show("The Clock Assignment set could not be found, so scheduling could not continue", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
				If params.WaitCursor IsNot Nothing Then params.WaitCursor.DisableCursorOverride = False
			End If
			If showDockedProgressBar Then
				params.AppCallback.ReleaseDockedProgressBar(params.Sender, progress)
				progress = Nothing
			End If
			ExitMethod2(DebugMode.Normal, "Clock Assignment Set missing")
			Return New AutoScheduleResult With {.FailureReason = "Clock Assignment Set could not be found", .SchedulingResult = False}
		End If

		' Set for each hour visited. It therefore controls whether the closing history entry is
		' written, which happens as soon as the first pass reaches at least one hour.
		Dim promptedForClock As Boolean = False

		Dim overallResult As New AutoScheduleResult
		' Keyed by the hour's UTC start. The second pass and the final save look hours up here, so
		' each hour is added before any Continue can skip it.
		Dim schedulingHoursDictionary As New Dictionary(Of Date, SchedulingHour)
		' Caches clocks by the assignment's ClockInfo reference so the same clock object is reused
		' across hours. Changes made to it later, such as type or minimum duration, are therefore
		' seen by later hours that hit the same entry.
		Dim clockLookup As New Dictionary(Of Integer, Schedule.Clock)
		' Holds each clock's first-seen MinimumDuration so repeated hours reduce from the original
		' value, not from an already reduced one.
		Dim originalMinimumDurations As New Dictionary(Of Schedule.Clock, TimeSpan)

		Dim hourDateUtc = startHourUtc
		While hourDateUtc <= endHourUtc

			' Fraction of the range done, from 0 to 1, with a divisor of at least one hour so a
			' single-hour range gives 0 instead of dividing by zero. For example, from 10:00 to
			' 13:00, the 11:00 hour gives 1h/3h, which is about 0.33.
			Dim contentsPercentComplete = (hourDateUtc.Ticks - startHourUtc.Ticks) / Math.Max(endHourUtc.Ticks - startHourUtc.Ticks, TimeSpan.FromHours(1).Ticks)

			If params.CreateScheduleTemplateProgress IsNot Nothing Then
				params.CreateScheduleTemplateProgress.Progress = 100 * contentsPercentComplete
			End If

			If createHoursProgressItem IsNot Nothing Then
				createHoursProgressItem.Caption = "Creating/reading hour " & hourDateUtc.ToLocalTime.ToString("g")
				' The hour-template phase occupies the first 10 percent of this row; later phases
				' jump it to 10, 80, 90 and 100.
				createHoursProgressItem.Progress = 0 + 10 * contentsPercentComplete
			End If

			' The read and choose rows are reset for each hour because the template scheduler
			' below reports into them.
			If readItemsProgressItem IsNot Nothing Then
				readItemsProgressItem.Caption = ""
				readItemsProgressItem.Progress = 0
				readItemsProgressItem.Success = ProgressItem.SuccessEnum.NotFinished
			End If

			If chooseItemsProgressItem IsNot Nothing Then
				chooseItemsProgressItem.Caption = ""
				chooseItemsProgressItem.Progress = 0
				chooseItemsProgressItem.Success = ProgressItem.SuccessEnum.NotFinished
			End If

			Dim schedulingHour As New SchedulingHour With {.HourDateTimeUtc = hourDateUtc}

			schedulingHoursDictionary.Add(hourDateUtc, schedulingHour)

			' Reads everything from the hour's start sequence to its last sequence with full
			' additional info. An empty or Nothing result marks the hour as new, which means a
			' template will be built for it.
			Dim logHourItems = playoutLog.ReadItems(MyriadLog.GetSequenceWithHourStartIndex(hourDateUtc), MyriadLog.GetSequenceWithLastIndex(hourDateUtc), LogItem.AdditionalInfoEnum.Full, Nothing, params.SilentMode)
			If logHourItems IsNot Nothing AndAlso logHourItems.Count > 0 Then
				Dim hourItem = logHourItems.FirstOrDefault(Function(i) i.ItemType = MyriadItemTypes.HourStart)
				' An hour start without the HourScheduled flag, or any media item other than an
				' Hour marker with Bad status, marks existing content as needing work.
				If hourItem IsNot Nothing AndAlso (New ILog.HourStartItem(hourItem).HourFlags And LogItemFlagsEnum.HourScheduled) = 0 Then
					schedulingHour.NeedsWork = True
				End If
				If logHourItems.Any(Function(i) MediaEngCoreShared.IsMyriadTypeMediaItem(i.ItemType) AndAlso i.ItemType <> MyriadItemTypes.Hour AndAlso i.ItemStatus = LogItemStatusEnum.Bad) Then
					schedulingHour.NeedsWork = True
				End If
				schedulingHour.IsNew = False
				schedulingHour.LogItems = logHourItems
			Else
				schedulingHour.IsNew = True
			End If

			' After the checks above, every hour is flagged as needing work. The second pass
			' therefore visits each hour that ends up with log items.
			schedulingHour.NeedsWork = True

			promptedForClock = True

			'get the clock info. 
			Dim clockAssignment = clockAssignmentSet.GetHourAssignment(hourDateUtc.ToLocalTime)

			Dim templateClock As Schedule.Clock = Nothing

			'this will be nothing if there is nothing assigned to this hour - or until we set the clock explicitly 
			If clockAssignment IsNot Nothing Then

				' The cache is keyed by ClockInfo.ClockReference. A miss reads the clock from the
				' database, and the result is only cached when the read succeeded.
				clockLookup.TryGetValue(clockAssignment.ClockInfo.ClockReference, templateClock)
				If templateClock Is Nothing Then
					templateClock = Await MyriadDatabase.ScheduleStorage.ReadClockAsync(clockAssignment.ClockInfo.ClockReference, playoutLog.AttributesStationId, True, params.SilentMode)
					If templateClock IsNot Nothing Then clockLookup.Add(clockAssignment.ClockInfo.ClockReference, templateClock)
				End If

				'in case We're asking for the clock in future
				If templateClock IsNot Nothing AndAlso templateClock.ClockReference <> clockAssignment.ClockReference Then
					templateClock = Nothing
				End If

				If templateClock Is Nothing Then templateClock = Await MyriadDatabase.ScheduleStorage.ReadClockAsync(clockAssignment.ClockReference, playoutLog.AttributesStationId, True, params.SilentMode)

			End If

			' Stored answers are keyed by the hour's UTC start. They are consulted only when the
			' assignment set gave no usable clock.
			If templateClock Is Nothing AndAlso params.AskForClockForHoursAnswers IsNot Nothing Then
				Dim clockReference As Integer = 0
				If params.AskForClockForHoursAnswers.TryGetValue(hourDateUtc, clockReference) Then
					'we got a specific hour answer for the clock
					templateClock = Await MyriadDatabase.ScheduleStorage.ReadClockAsync(clockReference, playoutLog.AttributesStationId, True, params.SilentMode)
				End If
			End If

			' Handling when no clock was found: an emergency run aborts the whole call, a silent
			' run records the reason and moves to the next hour, and an interactive run prompts
			' the user.
			If templateClock Is Nothing Then
				If params.EmergencySchedule Then

					If showDockedProgressBar Then
						params.AppCallback.ReleaseDockedProgressBar(params.Sender, progress)
						progress = Nothing
					End If
					ExitMethod2(DebugMode.Normal, "No Clock specified")
					Return New AutoScheduleResult(False, "No Clock specified")

				ElseIf params.SilentMode Then
					overallResult.FailureReason = "No Clock Specified for " & hourDateUtc.ToLocalTime.ToString("g")
					' The skipped hour stays in schedulingHoursDictionary with its Clock unset. If
					' it had existing log items it is still visited by the second pass.
					hourDateUtc += TimeSpan.FromHours(1)
					Continue While
				Else

					MyriadDatabase.ScheduleStorage.ReadStationsItemCounts(playoutLog.AttributesStationId, params.SilentMode)

					If params.WaitCursor IsNot Nothing Then params.WaitCursor.DisableCursorOverride = True
					Dim sender As FrameworkElement = TryCast(params.Sender, FrameworkElement)
					Try
						' A Nothing result means the user cancelled, which ends the whole run. An
						' exception is reported and also ends the run, and the Finally block
						' restores the wait cursor on every path.
						Dim askClockResult = Await DbCoreShared.PromptForClockSettingsAsync(sender, MyriadDatabase, thisStation, hourDateUtc)
						If askClockResult Is Nothing Then
							If showDockedProgressBar Then
								params.AppCallback.ReleaseDockedProgressBar(params.Sender, progress)
								progress = Nothing
							End If
							ExitMethod2(DebugMode.Normal, "Failed - user cancelled")
							Return New AutoScheduleResult(False, "User cancelled")
						End If
						templateClock = askClockResult
					Catch ex As Exception
						ReportError($"Choosing the clock for {hourDateUtc.ToLocalTime} ", ex, params.SilentMode)
						If showDockedProgressBar Then
							params.AppCallback.ReleaseDockedProgressBar(params.Sender, progress)
							progress = Nothing
						End If
						ExitMethod2(DebugMode.Normal, "Failed - no clock chosen")
						Return New AutoScheduleResult(False, "No Clock specified")
					Finally
						If params.WaitCursor IsNot Nothing Then params.WaitCursor.DisableCursorOverride = False
					End Try
				End If

			End If

			' Reaching a clock clears any failure recorded by an earlier skipped hour, so the
			' overall result reflects the state after the most recent hour that obtained a clock.
			overallResult.FailureReason = Nothing
			overallResult.SchedulingResult = True

			Append2(5, $"ClockType: {templateClock.ClockType}")

			' A stored year answer greater than zero wins. Otherwise, interactive non-emergency
			' runs ask for a year, which must be numeric, at most four characters and above 1900,
			' for example 1987. A failed or cancelled prompt leaves SelectedAskedYear unchanged.
			If templateClock.HasAskYear Then
				Dim itemAskedYear As Integer = 0
				If params.AskForClockYearAnswers IsNot Nothing Then
					If params.AskForClockYearAnswers.TryGetValue(hourDateUtc, itemAskedYear) Then
						If itemAskedYear > 0 Then schedulingHour.SelectedAskedYear = itemAskedYear
					End If
				End If
				If itemAskedYear = 0 AndAlso Not params.EmergencySchedule AndAlso Not params.SilentMode AndAlso templateClock.HasAskYear Then

					Dim inputYear As String = ""
					If params.WaitCursor IsNot Nothing Then params.WaitCursor.DisableCursorOverride = True
					Try
						Dim sender As FrameworkElement = TryCast(params.Sender, FrameworkElement)
						If GoodInputbox.Show(sender, $"One or more items in the {hourDateUtc.ToLocalTime:g} hour are set to 'Ask' - what Year do you want to use?", inputYear, "", "Select Year", New GoodInputBoxParams(GoodInputBoxParams.ValidCharsEnum.Numbers, 4)) AndAlso Val(inputYear) > 1900 Then
							schedulingHour.SelectedAskedYear = CShort(Val(inputYear))
						End If
					Catch ex As Exception
					End Try
					If params.WaitCursor IsNot Nothing Then params.WaitCursor.DisableCursorOverride = False

				End If

			End If

			'if the existing log hour is importing clocked items then overwrite it with import from the log files 
			If schedulingHour.LogItems Is Nothing AndAlso templateClock.ClockType = Schedule.Clock.ClockTypeEnum.LogImportClock Then

				'in this case, This (previous) clock was a log import, but This (new) clock (this hour) Is a log import so do different hours until the next import...

				Dim hourDateTimeUtc As Date
				' For a new hour on a log-import clock, the import range starts at this hour. It
				' runs to one second before the next hour that uses neither the same clock nor
				' another import clock.
				hourDateTimeUtc = hourDateUtc.AddHours(1)
				Dim hourImportEndUtc As Date = hourDateTimeUtc.AddSeconds(-1)
				Dim hourDateUtc2 As Date = hourDateUtc.AddHours(1)

				' Looks ahead through later hours in the range. Same-reference hours reuse this
				' clock without a database read, and other import clocks join the run. For
				' example, with imports at 10:00 and 11:00 and a simple clock at 12:00, the range
				' ends at 11:59:59.
				While hourDateUtc2 <= endHourUtc

					Dim aFutureClockAssignment = clockAssignmentSet.GetHourAssignment(hourDateUtc2.ToLocalTime)

					If aFutureClockAssignment Is Nothing Then Exit While

					If aFutureClockAssignment.ClockInfo.ClockReference = templateClock.ClockReference Then
						'we already read it so don't hit MyriadDatabase again
						hourDateTimeUtc = hourDateUtc2.AddHours(1)
						hourImportEndUtc = hourDateTimeUtc.AddSeconds(-1)
						hourDateUtc2 = hourDateUtc2.AddHours(1)
						Continue While
					Else
						'In case We're asking for the clock in future
						Dim aFutureClock = Await MyriadDatabase.ScheduleStorage.ReadClockAsync(aFutureClockAssignment.ClockInfo.ClockReference, playoutLog.AttributesStationId, True, params.SilentMode)
						If aFutureClock IsNot Nothing AndAlso aFutureClock.ClockType = Schedule.Clock.ClockTypeEnum.LogImportClock Then
							'we'll treat it as another in the group of import hours so just continue
							hourDateTimeUtc = hourDateUtc2.AddHours(1)
							hourImportEndUtc = hourDateTimeUtc.AddSeconds(-1)
							hourDateUtc2 = hourDateUtc2.AddHours(1)
							Continue While
						End If
					End If
					Exit While
				End While

				' The import reports only through the caller's progress object. Schedule-ahead
				' runs switch off failure logging.
				Dim importParams As New MyriadLog.ImportLogParams With {.StartDateUtc = hourDateUtc, .EndDateUtc = hourImportEndUtc}
				importParams.Reporting = MyriadLog.ImportLogReportingEnum.ProgressActionOnly
				importParams.Progress = params.Progress
				If params.Reason = AutoScheduleParams.ReasonEnum.ScheduleAhead Then
					importParams.LogImportFailures = False
				End If

				' A successful import counts as this hour's result. The hour keeps no Clock or
				' LogItems here, so the second pass does not touch it.
				If Await playoutLog.ImportLogAsync(importParams) Then

					Dim reportDictText As New Dictionary(Of String, String)
					Dim reportDictNumbers As New Dictionary(Of String, Double)
					reportDictText.Add("ClockType", templateClock.ClockType.ToString)
					reportDictText.Add("HourMode", templateClock.HourMode.ToString)
					_ObjectWatcher.TrackEvent("ScheduleImportedHour", reportDictText, reportDictNumbers)

					hourDateUtc += TimeSpan.FromHours(1)
					Continue While
				Else

					' When the import fails, an emergency run silently turns the clock into a
					' simple clock and builds the hour. Silent and schedule-ahead runs skip the
					' hour, and interactive runs ask whether to build it from the schedule
					' instead.
					If params.EmergencySchedule Then

						templateClock.ClockType = Schedule.Clock.ClockTypeEnum.SimpleClock

					ElseIf params.SilentMode OrElse params.Reason = AutoScheduleParams.ReasonEnum.ScheduleAhead Then

						hourDateUtc += TimeSpan.FromHours(1)
						Continue While

					Else

						If params.WaitCursor IsNot Nothing Then params.WaitCursor.DisableCursorOverride = True

						If MessageBox.Show($"The hour {hourDateUtc.ToLocalTime:g} could not be imported from the log files, do you want to schedule using Myriad Schedule instead?", GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then
							If params.WaitCursor IsNot Nothing Then params.WaitCursor.DisableCursorOverride = False
							hourDateUtc += TimeSpan.FromHours(1)
							Continue While
						End If

						If params.WaitCursor IsNot Nothing Then params.WaitCursor.DisableCursorOverride = False

						' The type and name change is made on the clock object itself, which may
						' be the instance held in clockLookup.
						templateClock.ClockType = Schedule.Clock.ClockTypeEnum.SimpleClock

						With templateClock
							.ClockName &= " (Auto-schedule fallback)"
						End With
					End If


				End If
			End If

			' The clock is kept on the hour so the second pass can fetch the matching rules for
			' it.
			schedulingHour.Clock = templateClock

			' An advanced clock gets a fresh minimum of one hour minus what the hour already
			' holds, for example 45 minutes when 15 minutes exist, floored at zero. Other clock
			' types reduce from their remembered original minimum.
			If templateClock.ClockType = Schedule.Clock.ClockTypeEnum.AdvancedClock Then
				'reduce the TotalMinutesDuration by the original contents duration so that we don't exceed an hour overall
				templateClock.Settings.MinimumDuration = Max(TimeSpan.FromHours(1) - params.ExistingHourContentsDuration, TimeSpan.Zero)
			Else
				ReduceClockMinimumDuration(templateClock, params.ExistingHourContentsDuration, originalMinimumDurations)
			End If

			' Only hours without existing log items get a template. Existing hours keep their
			' items and are only filled in the second pass.
			If schedulingHour.IsNew Then

				Try

					' A new scheduler is created and loaded for each new hour, independent of the
					' one used later for category scheduling.
					Dim scheduler = New Schedule.Scheduler(MyriadDatabase.ScheduleStorage, thisStation.StationId)
					Await scheduler.LoadFromDatabaseAsync(, params.SilentMode)

					' Simple clocks are converted into advanced clocks in place, so the
					' ScheduleCopyAsync branch below handles both types.
					If templateClock.ClockType = Schedule.Clock.ClockTypeEnum.SimpleClock Then templateClock.ConvertToAdvancedClock(MyriadDatabase)

					If templateClock.ClockType = Schedule.Clock.ClockTypeEnum.AdvancedClock Then

						Dim chooseItemsParam As New Schedule.Scheduler.ChooseItemsParams With
							{.Clock = templateClock,
							.SelectedAskedYear = schedulingHour.SelectedAskedYear,
							.DestinationDateTimeUtc = hourDateUtc,
							.DateTimeUtcToSeparateFrom = hourDateUtc,
							.StationId = thisStation.StationId,
							.AttributesStationId = playoutLog.AttributesStationId,
							.ExpectedUse = Schedule.Scheduler.ChooseItemsParams.ExpectedUseEnum.Log,
							.ReadItemsProgress = readItemsProgressItem,
							.ChooseItemsProgress = chooseItemsProgressItem,
							.ReturnRejectedItems = playoutLog.StationSettings.Scheduling.KeepTestedItemsList,
							.SilentMode = params.SilentMode}

						' ScheduleCopyAsync produces the hour's template items. A Nothing result
						' clears IsNew and NeedsWork, so the hour is neither added to the log nor
						' visited again.
						Dim hourLogItems = Await scheduler.ScheduleCopyAsync(chooseItemsParam, schedulePlusEnabled)
						schedulingHour.LogItems = hourLogItems

						If schedulingHour.LogItems Is Nothing Then
							'shouldn't happen!!!
							schedulingHour.IsNew = False
							schedulingHour.NeedsWork = False
						End If

					End If

					If schedulingHour.LogItems IsNot Nothing AndAlso schedulingHour.LogItems.Count > 0 Then

						' Adding the hour puts the template items into the log. On success the
						' hour stays flagged for the category pass; on failure the whole run stops
						' after releasing the progress bar.
						If playoutLog.AddHour(hourDateUtc, schedulingHour.LogItems, True, $"Schedule:{templateClock.ClockName}", False, params.SilentMode) Then

							schedulingHour.NeedsWork = True
							schedulingHour.IsNew = False

							Dim reportDictText As New Dictionary(Of String, String)
							Dim reportDictNumbers As New Dictionary(Of String, Double)
							reportDictText.Add("ClockType", templateClock.ClockType.ToString)
							reportDictText.Add("HourMode", templateClock.HourMode.ToString)

							' Counts the new hour's items per item type for the telemetry event.
							' For example, 12 Audio and 3 Link items become the numbers Audio=12
							' and Link=3.
							Dim countCounts = schedulingHour.LogItems.GroupBy(Function(i) i.ItemType, Function(a) a, Function(iType, a) New With {.iType = iType, .Group = a}).Select(Function(a) New With {.itemType = a.iType, .itemCount = a.Group.Count})

							For Each countItem In countCounts
								reportDictNumbers(countItem.itemType.ToString) = countItem.itemCount
							Next

							Dim activeRules = Await scheduler.GetActiveStationRulesAsync(templateClock)

							If activeRules?.Settings IsNot Nothing Then

								For Each itemType In {MyriadItemTypes.Audio, MyriadItemTypes.Link}

									For Each attributeType In Schedule.Storage.GetAvailableAttributeTypes(schedulePlusEnabled, False)

										Dim itemsWithPrevents = (From c In activeRules.Settings.GetAttributeTypeCriteria(itemType, attributeType).Values Where c.Weighting > 0 Select c)

										Dim hasPreventFollows = From c In itemsWithPrevents Where c.PreventFollowBy IsNot Nothing AndAlso c.PreventFollowBy.Any

										' Percentage of weighted criteria for this item and
										' attribute type that have any prevent-follow entry,
										' rounded, and 0 when no criteria are weighted. For
										' example, 1 of 4 gives 25.
										reportDictNumbers($"{itemType.ToString}{attributeType.ToString}WithPreventFollowsPercent") = Math.Round(If(itemsWithPrevents.ToList.Count = 0, 0, (100 * itemsWithPrevents.Count(Function(c) hasPreventFollows.Contains(c))) / itemsWithPrevents.ToList.Count), 0)

									Next

									Dim ruleSets = If(itemType = MyriadItemTypes.Audio, activeRules.SongCategoriesRuleSet, activeRules.LinkCategoriesRuleSet)

									' Percentage of category rule sets that override the default
									' rules, rounded, and 0 when there are none.
									If ruleSets IsNot Nothing Then reportDictNumbers($"{itemType.ToString}CategoriesWithRuleOverridePercent") = Math.Round(If(ruleSets.Values.Count = 0, 0, 100 * ruleSets.Values.Where(Function(c) c.OverrideDefaultRules).Count / ruleSets.Values.Count), 0)

								Next

							End If

							_ObjectWatcher.TrackEvent("ScheduledHourEnhanced", reportDictText, reportDictNumbers)

						Else

							If showDockedProgressBar Then
								params.AppCallback.ReleaseDockedProgressBar(params.Sender, progress)
								progress = Nothing
							End If
							ExitMethod2(DebugMode.Normal, "Failed - couldn't add hour to Log")
							Return New AutoScheduleResult(False, "Failed to add the hour to the Scheduled Log")

						End If

					End If

				Catch ex As Exception

					' A failure in building a template hour is recorded in the log history and
					' reported, and the loop carries on with the next hour.
					playoutLog.LogActionWithDatesToHistory(SecurityLogging.ScheduledLogEventIdsEnum.LogAdded, hourDateUtc, hourDateUtc, $"Creating Schedule Template:{templateClock.ClockName} - {ex.Message}", Directory5.EventItem.DirectoryEventStatusEnum.Failed)
					ReportError($"Filling {hourDateUtc.ToLocalTime} in the log ", ex, params.SilentMode)

				End Try

			End If

			hourDateUtc += TimeSpan.FromHours(1)

		End While


		If params.CreateScheduleTemplateProgress IsNot Nothing Then
			params.CreateScheduleTemplateProgress.Progress = 100
			params.CreateScheduleTemplateProgress.Success = ProgressItem.SuccessEnum.Success
		End If

		' With both bypass flags set this list is empty, so the category loop and the deck squash
		' do nothing, but saving and timing still run.
		Dim itemTypesToSchedule As New List(Of MyriadItemTypes)
		If Not params.BypassSongScheduling Then itemTypesToSchedule.Add(MyriadItemTypes.Audio)
		If Not params.BypassLinkScheduling Then itemTypesToSchedule.Add(MyriadItemTypes.Link)

		If createHoursProgressItem IsNot Nothing Then
			createHoursProgressItem.Caption = "Scheduling Items"
			createHoursProgressItem.Progress = 10
		End If

		' A single scheduler serves the whole category pass. Its adjacency counts, histories and
		' caches are reset per category and per hour start below.
		Dim schedulingScheduler As New Schedule.Scheduler(MyriadDatabase.ScheduleStorage, thisStation.StationId)
		Await schedulingScheduler.LoadFromDatabaseAsync(, params.SilentMode)

itemTypesLoop:

		For Each itemType In itemTypesToSchedule

			Append($"Scheduling  {itemType}s", DebugMode.Normal, DebugIndent.None)

			Dim categorySetToSchedule = If(itemType = MyriadItemTypes.Audio, params.SongCategoryScheduleOrder, params.LinkCategoryScheduleOrder)

			' Only active categories are scheduled, in the order the caller or the defaults gave,
			' so earlier categories fill their slots before later ones.
			Dim options = (From c In categorySetToSchedule Where c.IsActive).ToList

			If createHoursProgressItem IsNot Nothing Then
				createHoursProgressItem.Caption = $"Scheduling {EnumDescription(itemType)}s"
			End If

			If readItemsProgressItem IsNot Nothing Then
				readItemsProgressItem.Caption = $"Scheduling {EnumDescription(itemType)}s"
				readItemsProgressItem.Progress = 100 * (itemTypesToSchedule.IndexOf(itemType) / itemTypesToSchedule.Count)
				readItemsProgressItem.Success = ProgressItem.SuccessEnum.NotFinished
			End If

			If chooseItemsProgressItem IsNot Nothing Then
				chooseItemsProgressItem.Caption = $"Checking {EnumDescription(itemType)} decks"
				chooseItemsProgressItem.Progress = 0
				chooseItemsProgressItem.Success = ProgressItem.SuccessEnum.NotFinished
			End If

			' The item type's decks are checked and rebuilt if needed before any category deck is
			' read.
			Await MyriadDatabase.ScheduleStorage.CheckAndRebuildDeckIfNeeded(thisStation.StationId, itemType, params.SilentMode)

			If chooseItemsProgressItem IsNot Nothing Then
				chooseItemsProgressItem.Caption = $"Checking {EnumDescription(itemType)} decks"
				chooseItemsProgressItem.Progress = 100
				chooseItemsProgressItem.Success = ProgressItem.SuccessEnum.Success
			End If

			For Each scheduleCategory In options

				Dim categoryNumber = scheduleCategory.StationAttribute.AttributeNumber

				Append2(5, $"{itemType} Category: {categoryNumber}")

				If readItemsProgressItem IsNot Nothing Then
					readItemsProgressItem.Caption = $"'{scheduleCategory.StationAttribute.Description}'"
					readItemsProgressItem.Progress = 100 * ((((itemTypesToSchedule.IndexOf(itemType)) / itemTypesToSchedule.Count) + 1) * (options.IndexOf(scheduleCategory) / options.Count))
					readItemsProgressItem.Success = ProgressItem.SuccessEnum.NotFinished
				End If

				If chooseItemsProgressItem IsNot Nothing Then
					chooseItemsProgressItem.Caption = $"Choosing items"
					chooseItemsProgressItem.Progress = 0
					chooseItemsProgressItem.Success = ProgressItem.SuccessEnum.NotFinished
				End If

				'now read the items locally
				'read here - new system - through singleton pool object

				Dim deckItems = Await schedulingScheduler.ReadDeckItemsAsync(itemType, categoryNumber, thisStation.StationId,, rnd, params.SilentMode)

				' Shuffle settings for this exact category win. Otherwise the entry with category
				' number 0 applies to all categories, and with no deck shifts list there is no
				' shuffle.
				Dim categoryDeckShifts = If(deckShiftsList Is Nothing, Nothing, deckShiftsList.FirstOrDefault(Function(s) s.ShiftType = Media.ShiftTypeEnum.Shuffle AndAlso s.CategoryNumber = categoryNumber))
				'if there are no specific DeckShifts for this attribute then use those with "all" set
				If categoryDeckShifts Is Nothing Then
					categoryDeckShifts = If(deckShiftsList Is Nothing, Nothing, deckShiftsList.FirstOrDefault(Function(s) s.ShiftType = Media.ShiftTypeEnum.Shuffle AndAlso s.CategoryNumber = 0))
				End If

				Dim categoryDeckShiftsKicks As CategoryDeckShifts = Nothing

				If deckShiftsList IsNot Nothing Then
					' Kick settings follow the same rule: the exact category first, then category
					' 0.
					categoryDeckShiftsKicks = deckShiftsList.FirstOrDefault(Function(s) s.ShiftType = Media.ShiftTypeEnum.Kick AndAlso s.CategoryNumber = categoryNumber)
					'if there are no specific DeckShifts for this attribute then use those with "all" set
					If categoryDeckShiftsKicks Is Nothing Then
						categoryDeckShiftsKicks = deckShiftsList.FirstOrDefault(Function(s) s.ShiftType = Media.ShiftTypeEnum.Kick AndAlso s.CategoryNumber = 0)
					End If
				End If

				' Each category walks the whole hour range again from the start.
				hourDateUtc = startHourUtc

				' Clearing the adjacency counts, caches and rules keeps one category's choices
				' from constraining the next.
				schedulingScheduler.ResetAdjacentItemCounts()
				schedulingScheduler.ClearCachesAndRules()

				' Collects the log items changed while scheduling this category. They are written
				' once the category has covered all hours.
				Dim createdItems As New List(Of LogItem)

				'Loop through all the hours- we do it once for each category and then once for each ItemType
				While hourDateUtc <= endHourUtc

					Append2(5, $"Scheduling for : {hourDateUtc.ToLocalTime}")

					Dim startPercentComplete = 100 * ((hourDateUtc.Ticks - startHourUtc.Ticks) / Math.Max(endHourUtc.Ticks - startHourUtc.Ticks, TimeSpan.FromHours(1).Ticks))
					' Share of the bar for one hour, using 59 minutes over the range with a
					' one-hour floor. For example, a three-hour range gives 100 × 59 / 180, about
					' 32.8.
					Dim percentCompleteInOneHour = (100 * TimeSpan.FromMinutes(59).Ticks / Math.Max(endHourUtc.Ticks - startHourUtc.Ticks, TimeSpan.FromHours(1).Ticks))

					If scheduleCategory.Progress IsNot Nothing Then scheduleCategory.Progress.Progress = startPercentComplete

					If chooseItemsProgressItem IsNot Nothing Then chooseItemsProgressItem.Progress = 0

					If readItemsProgressItem IsNot Nothing Then
						readItemsProgressItem.Caption = $"'{scheduleCategory.StationAttribute.Description}' ({ToShortDateTimeString(hourDateUtc.ToLocalTime)})"
						readItemsProgressItem.Progress = startPercentComplete + percentCompleteInOneHour * ((((itemTypesToSchedule.IndexOf(itemType)) / itemTypesToSchedule.Count) + 1) * (options.IndexOf(scheduleCategory) / options.Count))
					End If

					'Find the hour start event
					Dim foundHourItem As SchedulingHour = Nothing
					' An hour missing from the dictionary sets the failure reason and is skipped.
					If Not schedulingHoursDictionary.TryGetValue(hourDateUtc, foundHourItem) Then
						overallResult.FailureReason = "No Hour found for " & hourDateUtc.ToLocalTime.ToString("g")
						Append($"{overallResult.FailureReason}", DebugMode.Normal, DebugIndent.None)
						hourDateUtc += TimeSpan.FromHours(1)
						Continue While

					End If


					' Hours that were imported, skipped without items, or whose template failed
					' have no LogItems and are passed over.
					If foundHourItem.NeedsWork AndAlso foundHourItem.LogItems IsNot Nothing Then

						Dim doAnyShift As Boolean = False
						' GetHourShift is evaluated at the hour's local time. Any nonzero shuffle
						' value triggers a shuffle, and the kick value is the number of items to
						' move.
						If categoryDeckShifts IsNot Nothing AndAlso categoryDeckShifts.GetHourShift(foundHourItem.HourDateTimeUtc.ToLocalTime) <> 0 Then doAnyShift = True
						Dim doKicks As Integer = 0
						If categoryDeckShiftsKicks IsNot Nothing Then doKicks = categoryDeckShiftsKicks.GetHourShift(foundHourItem.HourDateTimeUtc.ToLocalTime)

						'if the Hour start item has already been shifted then skip if not, do the shift and flag that we did it in the hour start item
						If deckItems.Count > 1 AndAlso (doAnyShift OrElse doKicks > 0) Then
							Dim hoursStartItem2 = foundHourItem.LogItems.FirstOrDefault(Function(i) i.ItemType = MyriadItemTypes.HourStart)
							If hoursStartItem2 IsNot Nothing Then
								Dim hourStartItem3 As New ILog.HourStartItem(hoursStartItem2)

								If Not hourStartItem3.IsDeckShifted(itemType, categoryNumber) Then

									If doAnyShift Then

										Append2(5, $"{itemType} Category: {categoryNumber} SHUFFLE")
										' After shuffling, positions are renumbered in steps of 30
										' starting at 30, for example 30, 60 and 90 for three
										' items. Each item is marked for saving with the deck
										' changes after the category.
										deckItems = RandomizeList(deckItems)
										'we started off on the basis of expecting about 30 mediabreak spaces from the hour start
										Dim itemCount As Integer = 30
										For Each deckItem In deckItems
											deckItem.MediaDeckItem.Position = itemCount
											deckItem.MediaDeckItem.SaveNeeded = True
											itemCount += 30
										Next

										'the deck is now good until the next Random/Smooth shift triggers

										hourStartItem3.SetDeckShifted(itemType, categoryNumber)
										' The updated shift record goes into InformationString(3)
										' of the hour start item, and that item is then saved with
										' the category's created items.
										hoursStartItem2.InformationString(3) = hourStartItem3.ShiftsString
										hoursStartItem2.SaveNeeded = True

									End If
									If doKicks <> 0 Then

										Append2(5, $"{itemType} Category: {categoryNumber} KICK by {doKicks}")

										' Each kick moves the front item to the back with a
										' position 30 beyond the current last. For example,
										' positions 30, 60, 90 with one kick become 60, 90, 120. A
										' negative count runs no iterations but still records the
										' hour as shifted.
										For kicks = 1 To doKicks

											Dim firstItem = deckItems(0)
											deckItems.RemoveAt(0)
											firstItem.MediaDeckItem.Position = deckItems.Last.MediaDeckItem.Position + 30
											firstItem.MediaDeckItem.SaveNeeded = True
											deckItems.Add(firstItem)

										Next

										hourStartItem3.SetDeckShifted(itemType, categoryNumber)
										hoursStartItem2.InformationString(3) = hourStartItem3.ShiftsString
										hoursStartItem2.SaveNeeded = True

									End If
									Dim reportDictText As New Dictionary(Of String, String)
									Dim reportDictNumbers As New Dictionary(Of String, Double)
									reportDictText("itemType") = itemType.ToString
									reportDictText("doShuffle") = doAnyShift
									reportDictText("doKicks") = doKicks > 0
									reportDictNumbers("kickCount") = doKicks
									reportDictNumbers("categoryNumber") = categoryNumber
									reportDictNumbers("categoryItemCount") = deckItems.Count
									_ObjectWatcher.TrackEvent("DeckShifted", reportDictText, reportDictNumbers)
								End If

								' The hour start item is saved only when one of the shifts above
								' marked it.
								If hoursStartItem2.SaveNeeded Then createdItems.Add(hoursStartItem2)
							End If
						End If

						'If the hour uses a different clock then we might want a different ruleset, so get the rules for This clock for This hour
						Dim activeRules = Await schedulingScheduler.GetActiveStationRulesAsync(foundHourItem.Clock)

						' Rules are fetched for each hour's own clock, because hours with
						' different clocks may use different rule sets.
						Append2(10, $"stationRules: '{If(activeRules Is Nothing, "(Unknown)", activeRules.RulesName)}'")

						Dim chooseItemsParam As New Schedule.Scheduler.ChooseItemsParams With
							{.Clock = foundHourItem.Clock,
							.SelectedAskedYear = foundHourItem.SelectedAskedYear,
							.DestinationDateTimeUtc = hourDateUtc,
							.DateTimeUtcToSeparateFrom = hourDateUtc,
							.StationId = thisStation.StationId,
							.AttributesStationId = playoutLog.AttributesStationId,
							.ExpectedUse = Schedule.Scheduler.ChooseItemsParams.ExpectedUseEnum.Log,
							.ReadItemsProgress = readItemsProgressItem,
							.ChooseItemsProgress = chooseItemsProgressItem,
							.ReturnRejectedItems = playoutLog.StationSettings.Scheduling.KeepTestedItemsList,
							.SilentMode = params.SilentMode}

						Append($"Current hour contains {foundHourItem.LogItems.Count} items", DebugMode.Normal, DebugIndent.None)

						' The loop runs over a snapshot of the items. Bound items inserted into
						' the hour's list below leave the snapshot's indexes and end point
						' unchanged, and the inserted items are not visited.
						Dim workWithList As List(Of LogItem) = foundHourItem.LogItems.ToList
						Dim itemIndex As Integer = 0
						Dim lastItemIndex = workWithList.Count - 1

						While itemIndex <= lastItemIndex

							Dim thisLogItem = workWithList(itemIndex)

							Dim percentComplete = startPercentComplete + (percentCompleteInOneHour * itemIndex / workWithList.Count)

							'bad idea. The progress bar gets used to get updates. It's not meant to be written to (although I guess it has to pass events to write changed to properties??)
							If scheduleCategory.Progress IsNot Nothing Then scheduleCategory.Progress.Progress = percentComplete
							If chooseItemsProgressItem IsNot Nothing Then chooseItemsProgressItem.Progress = 100 * itemIndex / workWithList.Count

							' The destination time follows each item's sequence base, and
							' separation is measured from its estimated start.
							chooseItemsParam.DestinationDateTimeUtc = thisLogItem.SequenceBaseDateTimeUtc
							chooseItemsParam.DateTimeUtcToSeparateFrom = thisLogItem.EstimatedStartDateTimeUtc

							' An hour start resets the adjacency counts but keeps the rules, which
							' stay valid for the whole hour.
							If thisLogItem.ItemType = MyriadItemTypes.HourStart Then
								Append($"Hour Start: Resetting Adjacent Counts ({thisLogItem.ReferenceDateTimeUtc.ToLocalTime})", DebugMode.Normal, DebugIndent.None)
								schedulingScheduler.ResetAdjacentItemCounts()
								'don't clear the rules - we can use the same rules for the whole of the hour startitem script
							ElseIf thisLogItem.ItemType = itemType Then

								' A Good flag on an item of the current type makes it a previous
								' item and adds it to the histories, so later picks are separated
								' from it.
								If thisLogItem.ItemStatus And LogItemStatusEnum.Good Then

									schedulingScheduler.StorePreviousItem(thisLogItem)

									With thisLogItem
										schedulingScheduler.UpdateHistoriesWithScheduledItem(.MediaId, .EstimatedStartDateTimeUtc, .ItemTitleId, (From a In .Artists Select a.ArtistId).ToList, 0)
									End With

								ElseIf thisLogItem.ItemStatus = LogItemStatusEnum.Bad Then

									' A bad item is scheduled only when it is set to schedule from
									' this category. Bad items of the current type that belong to
									' another category only advance the adjacency counts.
									If thisLogItem.SchedulerSettings.HasScheduledAttribute(AttributeTypeInfo.AttributesTypeEnum.Category, categoryNumber) Then

										Dim result = Await schedulingScheduler.ScheduleLogItemAsync(chooseItemsParam, playoutLog, foundHourItem.LogItems, schedulePlusEnabled, hourDateUtc, itemType, categoryNumber, deckItems, activeRules, thisLogItem)
										Append2(5, $"SchedulingResult {If(result.LogItem Is Nothing, "Failed", result.LogItem.ToString & $" ({result.LogItem.ItemStatus})")}")

										' When the item is still flagged Bad after scheduling, it
										' is saved only if it carries rejected items, so the
										' rejections are stored. Any other outcome is saved.
										If thisLogItem.ItemStatus And LogItemStatusEnum.Bad Then
											If thisLogItem.RejectedItems IsNot Nothing AndAlso thisLogItem.RejectedItems.Count > 0 Then
												thisLogItem.SaveNeeded = True
											End If
										Else
											thisLogItem.SaveNeeded = True

											If thisLogItem.MediaItem?.HasBoundItem Then
												Dim boundLogItem = playoutLog.GetNewLogItemFromMediaId(thisLogItem.MediaItem.BoundItemMediaId)
												If boundLogItem IsNot Nothing Then
													boundLogItem.SaveNeeded = True
													Dim index = foundHourItem.LogItems.IndexOf(thisLogItem)
													' A bound item whose position is None goes before
													' the scheduled item; any other position goes after
													' it. Its sequence is taken from the log, and it is
													' inserted into the hour's live list at the matching
													' side.
													If thisLogItem.MediaItem.BoundItemPosition = MediaItem.BoundItemPositionEnum.None Then
														boundLogItem.ItemSequence = playoutLog.GetInsertSequenceBefore(thisLogItem.ItemSequence, False, True)
														foundHourItem.LogItems.Insert(index, boundLogItem)
													Else
														boundLogItem.ItemSequence = playoutLog.GetInsertSequenceAfter(thisLogItem.ItemSequence, False, True)
														foundHourItem.LogItems.Insert(index + 1, boundLogItem)
													End If
												End If
											End If

										End If

									Else
										'fast-forward adjacency counts with items which are set to "schedule" but had been scheduled
										schedulingScheduler.StorePreviousItem(thisLogItem)
									End If

								End If

							Else
								Select Case thisLogItem.ItemType
									Case MyriadItemTypes.Segue
										'segue and mic break tracking each introduce a delay into the category schedule process. 

									Case MyriadItemTypes.Bookend
										'What about bookend and promo tracking?

									Case MyriadItemTypes.MicBreak
										'automation categories are not currently used while autoscheduleing (because the systme doesn't schedule live tags)


									Case MyriadItemTypes.SpotBreak
										'There's scope here for running SpotBreaks and their weighting through EnhancedSchedulingHelper (a class similar to the Rules classes) to get spot break tracking...

								End Select
							End If

							' Changed items are queued for this category's write. Bound items are
							' not queued here and are written in the final per-hour save.
							If thisLogItem.SaveNeeded Then createdItems.Add(thisLogItem)
							itemIndex += 1

						End While

					End If

					If scheduleCategory.Progress IsNot Nothing Then scheduleCategory.Progress.Progress = 100

					hourDateUtc += TimeSpan.FromHours(1)

				End While

				If createdItems.Count > 0 Then

					If chooseItemsProgressItem IsNot Nothing Then
						chooseItemsProgressItem.Caption = $"Saving items"
						chooseItemsProgressItem.Success = ProgressItem.SuccessEnum.NotFinished
						chooseItemsProgressItem.Progress = 0
					End If

					For Each createdItem In createdItems
						If createdItem.SaveNeeded Then

							If chooseItemsProgressItem IsNot Nothing Then chooseItemsProgressItem.Progress = 90 * (createdItems.IndexOf(createdItem) / createdItems.Count)

							' Items with a database reference are updated and new items are
							' inserted. A new item whose SequenceBase is not positive is left
							' unwritten, and SaveNeeded is cleared only after a successful write.
							If createdItem.Reference <> 0 Then
								If playoutLog.WriteItem(createdItem, False, params.SilentMode) Then
									createdItem.SaveNeeded = False
								End If
							Else
								If createdItem.SequenceBase > 0 Then
									If playoutLog.WriteNewItem(createdItem, False, params.SilentMode) Then
										createdItem.SaveNeeded = False
									End If
								Else
									'hour start must have been put out of scope, don't write it
								End If
							End If
						End If
					Next

				End If

				' Deck positions changed by shuffles, kicks or scheduling are written once per
				' category, after all its hours are done.
				Dim modifiedItems = (From i In deckItems Where i?.MediaDeckItem IsNot Nothing AndAlso i.MediaDeckItem.SaveNeeded).Select(Function(i) i.MediaDeckItem).ToList
				Await MyriadDatabase.ScheduleStorage.WriteDeckItemSchedulingChangesAsync(modifiedItems, params.SilentMode)

			Next

		Next

		If createHoursProgressItem IsNot Nothing Then
			createHoursProgressItem.Progress = 80
			createHoursProgressItem.Caption = "Saving Scheduled Log"
		End If

		If readItemsProgressItem IsNot Nothing Then
			readItemsProgressItem.Caption = ""
			readItemsProgressItem.Success = ProgressItem.SuccessEnum.NotFinished
		End If

		' Writes any item still marked for saving in every hour, including items whose earlier
		' write failed and bound items. Each hour with log items then has its start times
		' recalculated from sequence index 0.
		For c = 0 To schedulingHoursDictionary.Values.Count - 1

			Dim schedulingHour = schedulingHoursDictionary.Values(c)

			If schedulingHour?.LogItems IsNot Nothing Then

				If readItemsProgressItem IsNot Nothing Then
					readItemsProgressItem.Caption = $"Saving {schedulingHour.HourDateTimeUtc.ToLocalTime:g}"
					readItemsProgressItem.Success = ProgressItem.SuccessEnum.NotFinished
					readItemsProgressItem.Progress = 100 * (c / schedulingHoursDictionary.Count)
				End If

				If chooseItemsProgressItem IsNot Nothing Then
					chooseItemsProgressItem.Caption = "Saving items"
					chooseItemsProgressItem.Success = ProgressItem.SuccessEnum.NotFinished
					chooseItemsProgressItem.Progress = 0
				End If

				For Each createdItem In schedulingHour.LogItems
					If createdItem.SaveNeeded Then

						If chooseItemsProgressItem IsNot Nothing Then chooseItemsProgressItem.Progress = 90 * (schedulingHour.LogItems.IndexOf(createdItem) / schedulingHour.LogItems.Count)

						If playoutLog.WriteItem(createdItem, False, params.SilentMode) Then
							createdItem.SaveNeeded = False
						End If

					End If
				Next

				If chooseItemsProgressItem IsNot Nothing Then
					chooseItemsProgressItem.Caption = "Updating Log Timing"
					chooseItemsProgressItem.Progress = 90
				End If

				'update the log timing for the hour Start item
				Dim setTimeStructure As New ILog.UpdateStartTimesStructure With
					{.StartSequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(schedulingHour.HourDateTimeUtc),
											.StartSequenceIndex = 0,
											.BaseStartDateTimeUtc = schedulingHour.HourDateTimeUtc,
											.UseAutoFadeInfo = True,
											.WriteTimingChanges = True}

				' The result of the timing update decides whether both progress rows show success
				' or failure for this hour.
				Dim result = playoutLog.UpdateHourStartTimes(setTimeStructure, params.SilentMode)

				If readItemsProgressItem IsNot Nothing Then
					readItemsProgressItem.Progress = 100 * ((c + 1) / schedulingHoursDictionary.Count)
					readItemsProgressItem.Success = If(result, ProgressItem.SuccessEnum.Success, ProgressItem.SuccessEnum.Failed)
				End If

				If chooseItemsProgressItem IsNot Nothing Then
					chooseItemsProgressItem.Progress = 100
					chooseItemsProgressItem.Success = If(result, ProgressItem.SuccessEnum.Success, ProgressItem.SuccessEnum.Failed)
				End If

			End If

		Next

squashDecksLoop:
		' After every hour is saved, each active category deck of each scheduled item type is
		' squashed. Each category's squash result is shown in the choose row.
		For Each itemType In itemTypesToSchedule

			If createHoursProgressItem IsNot Nothing Then createHoursProgressItem.Progress = 90

			If readItemsProgressItem IsNot Nothing Then
				readItemsProgressItem.Caption = $"Squashing {EnumDescription(itemType)} decks"
				readItemsProgressItem.Progress = 25 + 75 * (itemTypesToSchedule.IndexOf(itemType) / itemTypesToSchedule.Count)
				readItemsProgressItem.Success = ProgressItem.SuccessEnum.NotFinished
			End If

			'Do the squash
			Dim categorySetToSchedule = If(itemType = MyriadItemTypes.Audio, params.SongCategoryScheduleOrder, params.LinkCategoryScheduleOrder)

			Dim options = (From c In categorySetToSchedule Where c.IsActive).ToList

			For Each schedulingCategory In options
				Dim categoryNumber = schedulingCategory.StationAttribute.AttributeNumber
				If chooseItemsProgressItem IsNot Nothing Then
					chooseItemsProgressItem.Caption = $"{schedulingCategory.StationAttribute.Description}"
					chooseItemsProgressItem.Progress = 100 * (options.IndexOf(schedulingCategory) / options.Count)
					chooseItemsProgressItem.Success = ProgressItem.SuccessEnum.NotFinished
				End If
				Dim result = Await MyriadDatabase.ScheduleStorage.SquashDeckAsync(StationId, itemType, categoryNumber, True)
				If chooseItemsProgressItem IsNot Nothing Then
					chooseItemsProgressItem.Progress = 100 * ((options.IndexOf(schedulingCategory) + 1) / options.Count)
					chooseItemsProgressItem.Success = If(result, ProgressItem.SuccessEnum.Success, ProgressItem.SuccessEnum.Failed)
				End If
			Next

		Next

		If readItemsProgressItem IsNot Nothing Then
			readItemsProgressItem.Caption = "Squashed decks"
			readItemsProgressItem.Progress = 100
			readItemsProgressItem.Success = ProgressItem.SuccessEnum.Success
		End If

		If createHoursProgressItem IsNot Nothing Then
			createHoursProgressItem.Caption = "Scheduling complete."
			createHoursProgressItem.Progress = 100
			createHoursProgressItem.Success = ProgressItem.SuccessEnum.Success
		End If

		' Logs the whole range to the log history, with success or failure taken from the overall
		' result.
		If promptedForClock Then
			playoutLog.LogActionWithDatesToHistory(SecurityLogging.ScheduledLogEventIdsEnum.LogAdded, startHourUtc, endHourUtc, "Scheduled by Myriad Schedule, Reason: " & EnumDescription(params.Reason), If(overallResult.SchedulingResult, Directory5.EventItem.DirectoryEventStatusEnum.Success, Directory5.EventItem.DirectoryEventStatusEnum.Failed))
		End If

		' Listeners are told the whole range changed, including hours that were skipped or
		' imported.
		playoutLog.TriggerHoursChangedEvent(startHourUtc, endHourUtc, ILog.HoursChangeTypeEnum.HoursScheduled)

		If showDockedProgressBar Then
			params.AppCallback.ReleaseDockedProgressBar(params.Sender, progress)
			progress = Nothing
		End If

		ExitMethod2(DebugMode.Normal, "Returning " & overallResult.ToString)
		Return overallResult

	End Function

	''' <summary>
	''' Reduces the clock's minimum by what the hour already holds, never below zero. It starts
	''' from the minimum the clock had when first seen, so a clock kept between hours is not cut
	''' again every hour.
	''' </summary>
	Private Shared Sub ReduceClockMinimumDuration(clock As Schedule.Clock, existingDuration As TimeSpan, originalMinimumDurations As Dictionary(Of Schedule.Clock, TimeSpan))
		' Originals are keyed by the clock object itself, so the same instance from clockLookup is
		' recognised on later hours. For example, an original of 50 minutes with 20 existing gives
		' 30, and with 70 existing gives zero.
		Dim originalMinimumDuration As TimeSpan
		If Not originalMinimumDurations.TryGetValue(clock, originalMinimumDuration) Then
			originalMinimumDuration = clock.Settings.MinimumDuration
			originalMinimumDurations.Add(clock, originalMinimumDuration)
		End If
		clock.Settings.MinimumDuration = Max(originalMinimumDuration - existingDuration, TimeSpan.Zero)
	End Sub

#End Region

End Class
