' Imports a range of hours from external log files into the scheduled log, one UTC hour at a time
' from the start date to the end date inclusive. For each hour it works out a filename time from
' the station settings, reloads the log file only when that filename changes, picks the hour's
' items according to the file type, and writes them with AddHourInternal. An existing hour is
' deleted first when overwriting is allowed. A repeated hour from the clocks going back can be
' split so its second part is written as a separate hour, and progress, history entries and the
' returned flag report the outcome.
Option Explicit On
Option Infer Off
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.Directory5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadDatabaseCore5.SecurityLogging

Partial Public Class MyriadLog
	Implements ILog, INotifyPropertyChanged


#Region "Methods - Log Management"
	''' <summary>
	''' Returns True only if at least one hour was written by AddHourInternal. It returns False
	''' early if the user declines to continue after an empty hour.
	''' </summary>
	Public Async Function ImportLogAsync(params As ImportLogParams) As Task(Of Boolean)

		' These two flags set the final progress state and the history note once the loop ends.
		Dim importedAtLeastOneHour As Boolean = False
		Dim skippedOrAbortedAnHour As Boolean = False

		_Debug(Me, params.StartDateUtc)

		Dim hourStartUtc As Date = params.StartDateUtc.ToUniversalTime

		Dim currentImportLogFullPath As String = ""
		Dim currentImportLog As ScheduledLogFile = Nothing
		Dim useMessageboxes As Boolean = ((params.Reporting And ImportLogReportingEnum.Messageboxes) = 0)

		' The end date is inclusive, so a range whose start equals its end still imports one hour.
		While (hourStartUtc <= params.EndDateUtc)

			If (params.Progress IsNot Nothing) Then
				params.Progress.CurrentActionCaption = $"Importing {hourStartUtc.ToLocalTime.ToString("g")}"
				' The Max with 1 avoids dividing by zero when start equals end. For a 00:00 to
				' 04:00 range, the 02:00 hour reports 2 / 4 * 100 = 50.
				params.Progress.CurrentActionProgress = 100 * (((hourStartUtc - params.StartDateUtc).TotalHours / Max((params.EndDateUtc - params.StartDateUtc).TotalHours, 1)))
			End If

			' see if the hour already exists
			Dim hourStartItem As ILog.HourStartItem = ReadHourStartItem(hourStartUtc, useMessageboxes)
			' A non-Nothing result means the hour is already in the log. It is kept for the
			' overwrite step further down.
			If (hourStartItem IsNot Nothing) Then
				If Not (params.OverwriteExisting) Then

					If (params.Progress IsNot Nothing) Then
						params.Progress.CurrentActionCaption = $"Skipping {hourStartUtc.ToLocalTime.ToString("g")} (already in log)"
					End If

					hourStartUtc = hourStartUtc.AddHours(1)
					Continue While

				End If
			End If

			' The filename time is the UTC hour or its local equivalent, then shifted by the
			' station hour offset. It is used only to choose and read the file and to find
			' sequence bases; the hour is still written at hourStartUtc.
			Dim importDateTime As Date = hourStartUtc

			If StationSettings.MainLogs.UseUTCForFilenames Then
				importDateTime = hourStartUtc
			Else
				importDateTime = hourStartUtc.ToLocalTime
			End If

			If (StationSettings.MainLogs.UseHourOffset) Then
				importDateTime = importDateTime.AddHours(StationSettings.MainLogs.HourOffset)
			End If

			' Only the first filename returned is used. Nothing becomes an empty string so it can
			' be compared with the cached path.
			Dim newImportLogFullPath As String = StationSettings.MainLogs.GetFilenames(importDateTime).FirstOrDefault()
			If (newImportLogFullPath Is Nothing) Then
				newImportLogFullPath = ""
			End If


			' The file is read only when the path differs from the previous hour's, so consecutive
			' hours that map to the same file reuse currentImportLog. If the first hour's path is
			' empty, it equals the initial empty path, no read happens and the hour is treated as
			' a missing file.
			If (newImportLogFullPath <> currentImportLogFullPath) Then

				currentImportLogFullPath = newImportLogFullPath

				If (params.Progress IsNot Nothing) Then
					params.Progress.CurrentActionCaption = $"Loading log file '{Path.GetFileName(currentImportLogFullPath)}'"

				End If

				' read the file
				Await Task.Run(Async Function()
								   currentImportLog = ReadMainLogFile(currentImportLogFullPath, importDateTime)
							   End Function)

			End If


			' find the items for this hour
			Dim itemsForTheHour As LogItems = New LogItems
			itemsForTheHour.Clear()

			Dim breakBeforeLoggerItems As LogItems = New LogItems
			breakBeforeLoggerItems.Clear()

			' A failed or skipped read leaves currentImportLog as Nothing. The hour is then
			' flagged as skipped and falls through to the no-items branch.
			If currentImportLog Is Nothing Then

				If (params.LogImportFailures) Then
					LogActionWithDatesToHistory(ScheduledLogEventIdsEnum.LogAdded, hourStartUtc, hourStartUtc, $"Log file not found '{currentImportLogFullPath}'", EventItem.DirectoryEventStatusEnum.Failure)
				End If

				skippedOrAbortedAnHour = True

			ElseIf (currentImportLog.LogItems.Count > 0) Then

				' Played and playing state is cleared on every item in the file, and again for
				' each hour that reuses the cached file, so imported items arrive unplayed.
				For Each logItem As LogItem In currentImportLog.LogItems
					logItem.PlayedLocation = 0
					logItem.PlayedDateTime = Date.MinValue
					logItem.PlayingLocation = 0
					logItem.PlayingState = LogItemPlayingStateEnum.None
					logItem.ItemStatus = logItem.ItemStatus And (Not LogItemStatusEnum.LogPlayed)
				Next

				_MyriadDatabase.MetricsWatcher.TrackEvent("ImportingLogFile", Metrics.GetPropertiesFromPairsArray(New String() {
										 "FileType", currentImportLog.LogFileType.ToString,
										 "HourCount", Math.Round((params.EndDateUtc - params.StartDateUtc).TotalHours).ToInvariantString,
										 "ItemsCount", currentImportLog.LogItems.Count.ToInvariantString()
										 }), Nothing)

				' Unknown files give Nothing, which later counts as no items. The listed XML and
				' CSV types hand the whole file's item list to every hour. Any other type is
				' filtered by sequence base to the items belonging to this hour.
				Select Case currentImportLog.LogFileType
					Case ScheduledLogFile.LogFileTypeEnum.Unknown
						' nothing else required
						itemsForTheHour = Nothing

					Case ScheduledLogFile.LogFileTypeEnum.XMLMyriadLogSection, ScheduledLogFile.LogFileTypeEnum.XMLMyriadLogHours, ScheduledLogFile.LogFileTypeEnum.XMLRCSLog
						itemsForTheHour = currentImportLog.LogItems

					Case ScheduledLogFile.LogFileTypeEnum.CSVLog, ScheduledLogFile.LogFileTypeEnum.CSVAudio, ScheduledLogFile.LogFileTypeEnum.BasicAudio, ScheduledLogFile.LogFileTypeEnum.AdvertLog
						itemsForTheHour = currentImportLog.LogItems

					Case Else

						' Rounding the filename time through its sequence base gives the base time
						' that matches this hour's items.
						Dim sequenceBaseTime As Date = LogItemSequence.GetUtcDateTimeFromSequenceBase(LogItemSequence.GetSequenceBaseFromUtcDateTime(importDateTime))

						Dim loggerItemsForHour As List(Of LogItem) = (From l As LogItem In currentImportLog.LogItems Select l Where l.SequenceBaseDateTimeUtc = sequenceBaseTime).ToList()
						If (loggerItemsForHour Is Nothing OrElse loggerItemsForHour.Count = 0) Then

							' see if there are any entries for this time in the next hour from an ambiguous hour (where the hour starts twice) and the items are into the next hour
							If (TimeZoneInfo.Local.IsAmbiguousTime(importDateTime)) Then

								Dim nextHourSequenceBaseTime As Date = LogItemSequence.GetUtcDateTimeFromSequenceBase(LogItemSequence.GetSequenceBaseFromUtcDateTime(importDateTime.AddHours(1)))
								loggerItemsForHour = (From l As LogItem In currentImportLog.LogItems Select l Where l.SequenceBaseDateTimeUtc = nextHourSequenceBaseTime).ToList()

								' is this from the "other" hour for an ambiguous hour?
								If (loggerItemsForHour IsNot Nothing AndAlso loggerItemsForHour.Count > 0) Then

									' does the item download the hour into the next hour? if so sort and split it
									For itemIndex As Integer = 0 To loggerItemsForHour.Count - 1
										Dim logItemL As LogItem = loggerItemsForHour(itemIndex)
										' find where the hour ends... assume this is going to be the item 
										If (logItemL IsNot Nothing AndAlso logItemL.ItemType = MyriadItemTypes.Comment AndAlso logItemL.ItemTitle.Equals("Repeated hour due to the clocks going back", StringComparison.InvariantCultureIgnoreCase)) Then

											breakBeforeLoggerItems = New LogItems

											' The split-off items get their own hour-start item,
											' built from the first item and re-timed one hour
											' later, so they can be written as a separate hour.
											Dim startItem As ILog.HourStartItem = New ILog.HourStartItem(loggerItemsForHour(0))
											startItem.HourStartDateTimeUtc = importDateTime.AddHours(1)
											startItem.SequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(startItem.HourStartDateTimeUtc)
											breakBeforeLoggerItems.Add(startItem.GetAsLogItem)

											' Example: if the marker is at index 5, items 5 onward
											' follow the new hour-start item, and items 0 to 4
											' remain for this hour.
											breakBeforeLoggerItems.AddItems(loggerItemsForHour.Skip(itemIndex).ToList())

											Dim loggerItemsForHourNew As New List(Of LogItem)
											loggerItemsForHourNew.AddRange(loggerItemsForHour.Take(itemIndex))
											loggerItemsForHour = loggerItemsForHourNew
											Exit For

										End If
									Next
								End If

							End If
						End If

						If (loggerItemsForHour.Count > 0) Then

							For Each currentLogItem As LogItem In loggerItemsForHour
								itemsForTheHour.Add(currentLogItem)
							Next

						End If

				End Select

			End If


			If (params.Progress IsNot Nothing) Then
				params.Progress.CurrentActionCaption = $"Importing {hourStartUtc.ToLocalTime.ToString("g")}"
				' The extra half hour shows that the hour's items have been found but not yet
				' written. In the 00:00 to 04:00 example, 02:00 now reports 62.5.
				params.Progress.CurrentActionProgress = 100 * (((hourStartUtc - params.StartDateUtc).TotalHours + 0.5) / Max((params.EndDateUtc - params.StartDateUtc).TotalHours, 1))
			End If

			If (itemsForTheHour IsNot Nothing AndAlso itemsForTheHour.Count > 0) Then

				Dim continueLoading As Boolean = True
				' An existing hour reaches this point only when overwriting is allowed. It must be
				' deleted successfully before the new items are added, otherwise the hour is
				' abandoned and flagged.
				If Not (hourStartItem Is Nothing) Then
					If (params.OverwriteExisting) Then
						If (params.Progress IsNot Nothing) Then
							params.Progress.CurrentActionCaption = $"{hourStartUtc.ToLocalTime.ToString("g")} exists, so removing to overwrite with new hour from file"
						End If

						If Not Await Me.DeleteHourAsync(hourStartUtc, Nothing, DeleteHoursParams.DeleteHoursReasonEnum.Overwriting, useMessageboxes) Then

							continueLoading = False
							If (params.Progress IsNot Nothing) Then
								params.Progress.CurrentActionCaption = $"FAILED: The existing hour could be deleted successfully."
							End If

							If (params.LogImportFailures) Then
								LogActionWithDatesToHistory(ScheduledLogEventIdsEnum.LogAdded, hourStartUtc, hourStartUtc, "could not remove existing hour to overwrite it", EventItem.DirectoryEventStatusEnum.Failure)
							End If

							skippedOrAbortedAnHour = True

						End If

					Else
						continueLoading = False
					End If
				End If

				If (continueLoading) Then

					If (params.Progress IsNot Nothing) Then
						params.Progress.CurrentActionCaption = $"Found {itemsForTheHour.Count} items for {hourStartUtc.ToLocalTime.ToString("g")}"
					End If

					' remove the hour offset
					If (StationSettings.MainLogs.UseHourOffset) Then

						Dim hourOffset As Integer = StationSettings.MainLogs.HourOffset

						For Each l As LogItem In itemsForTheHour
							Select Case l.ItemType
								Case MyriadItemTypes.Song, MyriadItemTypes.Spot, MyriadItemTypes.Record, MyriadItemTypes.Invalid, MyriadItemTypes.Commercial, MyriadItemTypes.Presenter
									l.ReferenceDateTimeUtc = l.ReferenceDateTimeUtc.AddHours(-1 * hourOffset)
							End Select
							l = Nothing
						Next

						' The split-off items from an ambiguous hour get the same offset
						' correction.
						If Not (breakBeforeLoggerItems Is Nothing) AndAlso breakBeforeLoggerItems.Count > 0 Then
							For Each l As LogItem In breakBeforeLoggerItems
								Select Case l.ItemType
									Case MyriadItemTypes.Song, MyriadItemTypes.Spot, MyriadItemTypes.Record, MyriadItemTypes.Invalid, MyriadItemTypes.Commercial, MyriadItemTypes.Presenter
										l.ReferenceDateTimeUtc = l.ReferenceDateTimeUtc.AddHours(-1 * hourOffset)
								End Select
								l = Nothing
							Next
						End If

					End If

					' The split-off hour is written only after the main hour succeeds, and it uses
					' the sequence base of its own hour-start item.
					If AddHourInternal(hourStartUtc, itemsForTheHour, True, useMessageboxes) Then

						importedAtLeastOneHour = True

						If (params.Progress IsNot Nothing) Then
							params.Progress.CurrentActionCaption = $"Imported and written successfully."
						End If

						' REMOVE ADS if requested (mainly for AudioAccess logs)
						If (StationSettings.MainLogs.RemoveAdsFromBreaks) Then
							Await Me.RemoveAdvertsAsync(New RemoveAdvertsParams(hourStartUtc, hourStartUtc, True, Nothing), Nothing, useMessageboxes)
						End If

						If Not (breakBeforeLoggerItems Is Nothing) AndAlso breakBeforeLoggerItems.Count > 0 Then
							AddHourInternal(breakBeforeLoggerItems(0).SequenceBaseDateTimeUtc, breakBeforeLoggerItems, True, useMessageboxes)

							If (StationSettings.MainLogs.RemoveAdsFromBreaks) Then
								Await Me.RemoveAdvertsAsync(New RemoveAdvertsParams(breakBeforeLoggerItems(0).SequenceBaseDateTimeUtc, breakBeforeLoggerItems(0).SequenceBaseDateTimeUtc, True, Nothing), Nothing, useMessageboxes)
							End If

						End If
					Else

						' When Reporting is exactly Messageboxes, the write failure is not shown
						' in progress or history and does not set the skipped flag. The loop
						' simply moves on to the next hour.
						If (params.Reporting = ImportLogReportingEnum.Messageboxes) Then
							hourStartUtc = hourStartUtc.AddHours(1)
							Continue While

						End If

						If (params.Progress IsNot Nothing) Then
							params.Progress.CurrentActionCaption = $"FAILED: The hour was NOT written successfully."
						End If

						If (params.LogImportFailures) Then
							LogActionWithDatesToHistory(ScheduledLogEventIdsEnum.LogAdded, hourStartUtc, hourStartUtc, "failed to write hour to the Scheduled Log", EventItem.DirectoryEventStatusEnum.Failure)
						End If

						skippedOrAbortedAnHour = True

					End If
				End If

			Else

				' Only in message-box reporting is the user asked whether to continue. In other
				' modes an hour with no items is passed over without setting any flag.
				If (params.Reporting = ImportLogReportingEnum.Messageboxes) Then

					If MessageBox.Show($"No log items were found to import into {hourStartUtc.ToLocalTime.ToString("f")}, do you want to continue?", GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then

						If (params.LogImportFailures) Then
							LogActionWithDatesToHistory(ScheduledLogEventIdsEnum.LogAdded, hourStartUtc, hourStartUtc, $"The Log file did not contain any entries for this hour '{currentImportLogFullPath}'", EventItem.DirectoryEventStatusEnum.Failure)
						End If

						skippedOrAbortedAnHour = True
						_Debug(Me, "No log items found to import")
						' Answering No stops the import at once. Because of this, the last-sent
						' stamp and the final progress update below are not reached.
						Return False
					End If

				End If

			End If

			hourStartUtc = hourStartUtc.AddHours(1)

		End While

		' The last-sent stamp is recorded whenever the loop completes, even if no hour was
		' imported.
		StationSettings.MainLogs.SetLogsLastSent(Now, Environment.UserName)

		' Success needs at least one imported hour. Failed needs no imported hours and at least
		' one skipped or aborted hour. If neither holds, the success state is left unchanged. The
		' success history entry is written only when a progress object was supplied.
		If Not (params.Progress Is Nothing) Then
			params.Progress.CurrentActionProgress = 100
			If (importedAtLeastOneHour) Then
				params.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success
				If (params.LogImportSuccess) Then
					LogActionWithDatesToHistory(ScheduledLogEventIdsEnum.LogAdded, params.StartDateUtc, params.EndDateUtc, If(skippedOrAbortedAnHour, "some errors", ""), EventItem.DirectoryEventStatusEnum.Success)
				End If
			ElseIf (skippedOrAbortedAnHour) Then
				params.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Failed
			End If

		End If

		_Debug(Me, $"importedAtLeastOneHour: {importedAtLeastOneHour}")
		Return importedAtLeastOneHour
	End Function
#End Region

End Class
