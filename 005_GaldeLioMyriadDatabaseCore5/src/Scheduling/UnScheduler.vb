' Un-schedules a UTC hour range from a station's shared playout log. When RemoveAllItems is set,
' the whole range is deleted in one call. Otherwise, for song and link items whose regular
' scheduled attributes match the requested category lists, the code walks the range hour by hour
' over one connection, blanks each matching item and writes it back. Advert removal can then
' follow. Failures in those later steps become a failed UnScheduleResult with the message from
' ReportError.
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadMediaEngineCore5

Namespace Scheduling
Public Class UnScheduler
	Private ReadOnly _ObjectWatcher As New ObjectWatcher(Me)
	Public MyriadDatabase As MyriadDatabase
	Public StationId As Integer
	Public CurrentUser As MyriadUser

	''' <summary>
	''' Being private, this constructor leaves the three-argument one as the only way to create an
	''' instance from outside the class.
	''' </summary>
	Private Sub New()

	End Sub

	Public Sub New(database As MyriadDatabase, stationId As Integer, currentUser As MyriadUser)
		MyriadDatabase = database
		Me.StationId = stationId
		Me.CurrentUser = currentUser
	End Sub

	''' <summary>
	''' A null params gives a failed result at once. Otherwise the result is the delete result,
	''' plain success, or failure carrying ReportError's message.
	''' </summary>
	Public Async Function UnScheduleAsync(params As UnScheduleParams) As Task(Of UnScheduleResult)
		EnterMethod2(DebugMode.Normal, "")

		If params Is Nothing Then
			ExitMethod2(DebugMode.Normal, "No Params")
			Return New UnScheduleResult(False, "No parameters supplied")
		End If


		With params

			' CType runs before the Try, so if the shared log is not a MyriadLog the exception
			' reaches the caller rather than ReportError.
			Dim log = CType(MyriadDatabase.GetSharedPlayoutLog(StationId, .SilentMode), MyriadLog)

			If (.RemoveAllItems) Then

				' The default action is added only when the caller has registered none, so a
				' caller's own action list is kept.
				If .Progress IsNot Nothing Then
					With .Progress
						If .Actions.Count = 0 Then
							.AddAction("Un-scheduling")
						End If
					End With
				End If

				' Deleting the whole range returns straight away, so category and advert options
				' are ignored when RemoveAllItems is set. SilentMode maps to reporting value Messageboxes,
				' otherwise None.
				Dim deleteResult = Await log.DeleteHoursAsync(New MyriadLog.DeleteHoursParams() With {.CurrentUser = CurrentUser, .FirstHourUtc = params.FirstHourUtc, .LastHourUtc = params.LastHourUtc, .Reason = MyriadLog.DeleteHoursParams.DeleteHoursReasonEnum.UserRemoved}, If(.SilentMode, MyriadLog.ImportLogReportingEnum.Messageboxes, MyriadLog.ImportLogReportingEnum.None), .Progress)
				ExitMethod2(DebugMode.Normal, "")
				Return New UnScheduleResult(deleteResult)
			End If


			Try
				' With both category lists null or empty, this pass is skipped and only advert
				' removal can run.
				If (.SongCategoriesToUnSchedule IsNot Nothing AndAlso .SongCategoriesToUnSchedule.Count > 0) OrElse (.LinkCategoriesToUnSchedule IsNot Nothing AndAlso .LinkCategoriesToUnSchedule.Count > 0) Then
					' This one connection is handed to every WriteItem in the loop and disposed
					' after the last hour.
					Using cn As Data.SqlClient.SqlConnection = Await MyriadDatabase.GetNewDbConnectionAsync(False)
						Dim time = .FirstHourUtc
						' The range includes both ends, stepping one hour: 00:00 to 02:00 visits
						' 00:00, 01:00 and 02:00.
						Do While time <= .LastHourUtc
							' This is the percentage of the span done at the start of this hour.
							' For example, first 00:00, last 04:00 and time 01:00 give 100*1h/4h =
							' 25.
							Dim progress = (100 * (time.Ticks - .FirstHourUtc.Ticks)) / (.LastHourUtc.Ticks - .FirstHourUtc.Ticks)
							Dim progressPerMinute = (100 * TimeSpan.FromMinutes(59).Ticks) / (.LastHourUtc.Ticks - .FirstHourUtc.Ticks)
							' Each read covers the sequence indexes from the start of the hour
							' containing time to that hour's last index.
							Dim logs = log.ReadItems(MyriadLog.GetSequenceWithHourStartIndex(time), MyriadLog.GetSequenceWithLastIndex(time), LogItem.AdditionalInfoEnum.None, Nothing, .SilentMode)
							If .Progress IsNot Nothing Then .Progress.CurrentActionProgress = progress
							If logs IsNot Nothing Then
								For Each item In logs
									Dim logItem = item
									' Only songs and links are considered; every other item type
									' stays untouched.
									If logItem.ItemType = MyriadItemTypes.Song OrElse logItem.ItemType = MyriadItemTypes.Link Then
										Dim categoriesToDeSchedule As List(Of Integer)
										If logItem.ItemType = MyriadItemTypes.Song Then
											categoriesToDeSchedule = params.SongCategoriesToUnSchedule
										Else
											categoriesToDeSchedule = params.LinkCategoriesToUnSchedule
										End If
										' An item type with a null or empty list is skipped even
										' when the other type's list has entries.
										If categoriesToDeSchedule IsNot Nothing AndAlso categoriesToDeSchedule.Count > 0 Then
											Dim regularAttributes = item.SchedulerSettings.GetScheduledAttributes(AttributeTypeInfo.AttributesTypeEnum.RegularAttributes)
											If regularAttributes IsNot Nothing AndAlso regularAttributes.Count > 0 Then
												' One integer shared between the item's regular
												' attributes and the list is enough to match.
												If (regularAttributes.Intersect(categoriesToDeSchedule.Select(Function(i) i))).Any Then
													'this item is no longer required
													logItem.ItemStatus = LogItemStatusEnum.Bad
													logItem.ItemTitle = Nothing
													logItem.ItemTitleId = 0
													logItem.ForceItemSubTitle = Nothing
													logItem.Artists.Clear()
													logItem.ForceItemSubTitle = Nothing
													logItem.MediaId = 0
													logItem.MediaExternalReference = Nothing
													logItem.ExtSchedulerReference = Nothing
													logItem.ItemReference = Nothing
													logItem.LegacyReference = Nothing
													logItem.Information(1) = 0.0F
													logItem.InformationString(1) = Nothing
													logItem.StartOffset = Nothing
													logItem.ExtroOffset = Nothing
													logItem.VolumePoints = Nothing
													logItem.AutoTrimMode = LogItem.AutoTrimModeEnum.None
													logItem.AutoTrim = TimeSpan.Zero
													logItem.AutoTrimPlayRate = 1
													logItem.ActualLength = TimeSpan.Zero
													logItem.LastModifiedDateTime = Now
													logItem.LastEditLocationId = MyriadDatabase.LocationId
													logItem.Notes.Clear()

													logItem.InformationLevel = LogItem.AdditionalInfoEnum.FullNotes

													logItem.SaveNeeded = True
													Dim writeParams As New MyriadLog.WriteItemParams(item, cn, False, .SilentMode) With {.WriteReason = ILog.ItemChangeTypeEnum.UnSchedulingItem}
													log.WriteItem(writeParams)
												End If
											End If
										End If
									End If

									logItem = Nothing
								Next
							End If
							time += TimeSpan.FromHours(1)
						Loop
					End Using
					If .Progress IsNot Nothing Then .Progress.CurrentActionProgress = 100
				End If

				If .RemoveAdverts Then
					' Break removal is not forced, so a break whose adverts have started playing keeps them.
					Dim LogRemoveAdvertParams = New MyriadLog.RemoveAdvertsParams(.FirstHourUtc, .LastHourUtc, forceBreakRemoval:=False, currentUser:=CurrentUser)
					' Advert removal always gets its own ProgressItem, but it is added to the
					' caller's progress only when one exists.
					Dim logRemoveAdvertProgress = New ProgressItem("Remove Adverts")
					.Progress?.AddAction(logRemoveAdvertProgress)
					Await log.RemoveAdvertsAsync(params:=LogRemoveAdvertParams, progress:=logRemoveAdvertProgress, silentMode:=.SilentMode)
				End If

				' Success is returned even when neither the category pass nor advert removal was
				' requested.
				Return New UnScheduleResult(True)
			Catch ex As Exception
				' An exception from the category pass or advert removal ends the method here, and
				' any later hours or steps are not processed.
				Dim message = ReportError("unscheduling from the Log", ex, .SilentMode)
				Return New UnScheduleResult(False, message)
			Finally
				' ExitMethod2 runs for both the success return and the error return.
				ExitMethod2(DebugMode.Normal, "")
			End Try
		End With
	End Function
End Class
End Namespace
