' Exports the selected range of log items to a file, and edits a single log item through a dialog
' chosen by its item type. Both paths read items from _Log. Editing re-reads the item by its
' Reference rather than using the view model's copy, applies the dialog result, writes it back
' with _Log.WriteItem and then refreshes with RefreshDisplayAsync. Cancelling most dialogs returns
' before anything is written. Played items take their own path: their notes are read, edited and
' written separately, then the display refreshes and the method returns early.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Threading
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.HardwareServiceCore5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadCore5.Splits
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5.Hardware
Imports GaldeLio.MyriadPlayoutCore5.Logs
Imports GaldeLio.MyriadPlayoutCore5.PropertySync
Imports GaldeLio.MyriadPlayoutCore5.QuickApplicationEngine
Imports DevComponents.Wpf
Imports DevComponents.WPF.Controls
Imports GongSolutions.Wpf.DragDrop
Imports Newtonsoft.Json
Imports GaldeLio.MyriadDatabaseCore5.DbCoreShared
Imports GaldeLio.MyriadPlayoutCore5.PlayoutCoreShared

Partial Public Class LogView
	Inherits System.Windows.Controls.UserControl
	Implements INotifyPropertyChanged, IDragSource, IDropTarget
	Implements IViewTileSmartInfoSource 'so LogView can be a source for Smart Info Display
	Implements IViewTileDatabase, IViewTileDatabaseBasic, IViewTileStation
	Implements IViewTileHardware 'just for posterity...
	Implements IViewTileQae
	Implements IViewTileEngine
	Implements IViewTilePlayout
	Implements IViewTileScheduledLog
	Implements IViewTileNotification
	Implements IViewTilePreferences
	Implements IJogable


#Region "menu and command code"
	''' <summary>
	''' Reads every item between the two selection ends with all additional info, then exports it in
	''' the standard log file format.
	''' </summary>
	Private Async Sub ExecuteExportSelection()

		Dim startSeq As LogItemSequence = SelectionStartItemSequence
		Dim endSeq As LogItemSequence = SelectionEndItemSequence
		' The selection can be made from the bottom up, so the ends are swapped to give ReadItems
		' a range that runs start to end.
		If startSeq.IsAfter(endSeq) Then
			'swap them
			startSeq = SelectionEndItemSequence
			endSeq = SelectionStartItemSequence
		End If
		Dim exportFileName As String = ""
		Dim selectedItems As LogItems = _Log.ReadItems(startSeq, endSeq, LogItem.AdditionalInfoEnum.All, "", False)

		Dim savedToFileName As String = Await ExportLogItemsToFileAsync(selectedItems, exportFileName, ScheduledLogFile.SaveLogFileTypeEnum.Standard)
		' A non-empty returned name means a file was written. An empty or Nothing result skips the
		' prompt.
		If savedToFileName > "" Then
			' If the user, preferences or media item settings are missing, the null-conditional
			' chain yields Nothing, which is not True, so no prompt is shown.
			If _CurrentUser?.Preferences?.MediaItems?.PromptShowInExplorerAfterExport = True Then
				' The default button is No, so pressing Enter does not open Explorer.
				If MessageBox.Show($"The selected Log items have been exported to '{savedToFileName}',{vbCrLf}{vbCrLf}Do you want to see it in Explorer?", GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
					Try
						' The /select switch with the quoted path highlights the file in Explorer.
						' Any failure is ignored because the export itself has already succeeded.
						Process.Start("explorer.exe", "/select,""" + savedToFileName + """")
					Catch ex As Exception
					End Try
				End If
			End If
		End If

	End Sub

	Private Async Sub EditItemAsync(ByVal itemVm As QaeLogItemViewModel)
		If Not (itemVm?.LogItem Is Nothing) Then
			Dim logItemCanBeFullyEdited As Boolean = CanFullyEditItem(itemVm)
			' Played items get through even when they cannot be fully edited, so their notes can
			' still be changed. Or evaluates both sides here.
			If logItemCanBeFullyEdited = True Or itemVm.LogItem.EffectiveItemType = MyriadItemTypes.Played Then
				' The caller type comes from the current stack trace and is tracked with the item
				' type as an EditItem metrics event.
				Dim context As PlayoutCoreShared.DelegateCommandCallerTypeEnum = PlayoutCoreShared.GetDelegateCommandCallerType(New StackTrace)
				Dim metrics As New Dictionary(Of String, String) From {{"callerType", context.ToString}}
				metrics.Add("itemType", itemVm.LogItem.ItemType.ToString())
				MetricsWatcher.TrackEvent("EditItem", metrics, Nothing)

				' The read starts with no extra info. Media item data is added only for item types
				' that are media items.
				Dim infoLevel As LogItem.AdditionalInfoEnum = 0
				Select Case itemVm.LogItem.ItemType
					Case MyriadItemTypes.Gap, MyriadItemTypes.SplitItem, MyriadItemTypes.LiveEventEnd, MyriadItemTypes.Marker, MyriadItemTypes.FixedTime
						'no media item options are required
					Case Else
						If MediaEngCoreShared.IsMyriadTypeMediaItem(itemVm.LogItem.ItemType) Then
							infoLevel = infoLevel Or LogItem.AdditionalInfoEnum.MediaItem
						End If
				End Select

				Dim originalItem As LogItem = _Log.ReadItem(itemVm.LogItem.Reference, infoLevel)
				If Not (originalItem Is Nothing) Then
					Dim editedItem As LogItem = originalItem

					' A live event start whose status has the MarkerRunning flag set is left
					' alone. The flag is tested with a bitwise And.
					If editedItem.ItemType = MyriadItemTypes.LiveEventStart And (editedItem.ItemStatus And LogItemStatusEnum.MarkerRunning) <> 0 Then
						'a currently running marker... don't allow editing
						Return
					ElseIf editedItem.ItemType = MyriadItemTypes.SubTotal Then
						' A subtotal that is effectively Played is treated as a Played item with
						' full editing turned off. One that is effectively social media opens the
						' social media editor.
						If editedItem.EffectiveItemType = MyriadItemTypes.Played Then
							logItemCanBeFullyEdited = False 'not allowed to edit this type
							editedItem.ItemType = MyriadItemTypes.Played
						ElseIf editedItem.EffectiveItemType = MyriadItemTypes.SocialMedia Then
							editedItem.ItemType = MyriadItemTypes.SocialMedia
						End If
					End If

					Select Case editedItem.ItemType
						Case MyriadItemTypes.Gap, MyriadItemTypes.FixedTime
							'update start time
							Dim selectedTime As TimeSpan = editedItem.ReferenceDateTimeUtc.ToLocalTime.TimeOfDay
							' The dialog offers date and time parts, but only the time of day is
							' kept. It is added to the local date of the sequence base and stored
							' as UTC, so 14:30 lands on the sequence's own day.
							Dim timeWindowParams As New Common5.SelectTimeWindow.SelectTimeWindowParams With {.TimeParts = Common5.SelectTimeWindow.SelectTimeWindowParams.TimePartsEnum.DateTime}
							If SelectTimeWindow.Show(Me, selectedTime, "", "Select date/time", timeWindowParams) = True Then
								Dim dt As Date = editedItem.SequenceBaseDateTimeUtc.ToLocalTime().Date + selectedTime
								editedItem.ReferenceDateTimeUtc = dt.ToUniversalTime()
							Else
								Return
							End If
						Case MyriadItemTypes.Marker
							'only edit if allowed
							Dim selectedTime As TimeSpan = editedItem.ReferenceDateTimeUtc.ToLocalTime.TimeOfDay
							' Information(1) holds the early window in seconds, so 90 shows as
							' 00:01:30 and is written back through TotalSeconds.
							Dim startWindowDuration As TimeSpan = TimeSpan.FromSeconds(originalItem.Information(1))
							Dim w As EditSoftTimeWindow.EditSoftTimeWindowParams = New EditSoftTimeWindow.EditSoftTimeWindowParams With {.SelectedTime = selectedTime, .EarlyDuration = startWindowDuration}
							If EditSoftTimeWindow.Show(Me, w, "", "Edit Soft Time") = True Then
								Dim dt As Date = editedItem.SequenceBaseDateTimeUtc.ToLocalTime().Date + w.SelectedTime
								editedItem.ReferenceDateTimeUtc = dt.ToUniversalTime
								editedItem.Information(1) = w.EarlyDuration.TotalSeconds
							Else
								Return
							End If
						Case MyriadItemTypes.LiveEventStart, MyriadItemTypes.LiveEventEnd
							Dim selectedTime As TimeSpan = editedItem.ReferenceDateTimeUtc.ToLocalTime.TimeOfDay
							' Live event items only offer the time part, which is combined with
							' the sequence base date as for gaps.
							Dim timeWindowParams As New Common5.SelectTimeWindow.SelectTimeWindowParams With {.TimeParts = Common5.SelectTimeWindow.SelectTimeWindowParams.TimePartsEnum.Time}
							If SelectTimeWindow.Show(Me, selectedTime, "", "Select date/time", timeWindowParams) = True Then
								Dim dt As Date = editedItem.SequenceBaseDateTimeUtc.ToLocalTime().Date + selectedTime
								editedItem.ReferenceDateTimeUtc = dt.ToUniversalTime()
							Else
								Return
							End If
						Case MyriadItemTypes.SocialMedia
							Dim smsp As New GaldeLio.MyriadDatabaseCore5.SocialMedia.SocialMediaPostParams
							' ItemReference holds concatenated channel tags, each found by a
							' case-insensitive substring search.
							If editedItem.ItemReference > "" Then
								smsp.PostToTwitter = editedItem.ItemReference.IndexOf("twit", StringComparison.CurrentCultureIgnoreCase) >= 0
								smsp.PostToFacebook = editedItem.ItemReference.IndexOf("face", StringComparison.CurrentCultureIgnoreCase) >= 0
								smsp.InAppNotification = editedItem.ItemReference.IndexOf("app", StringComparison.CurrentCultureIgnoreCase) >= 0
							End If
							smsp.MessageToPost = editedItem.InformationString(1)
							Dim configFileName As String = Nothing
							' A config file location is passed only when the database is a full
							' MyriadDatabase. Otherwise Nothing is passed.
							If TypeOf _MyriadDatabaseBasic Is MyriadDatabase Then
								configFileName = CType(_MyriadDatabaseBasic, MyriadDatabase).FileLocations.Social
							End If
							If EditSocialMediaPost(Me, _MyriadDatabaseBasic, configFileName, CurrentUser, smsp) = False Then
								Return
							Else
								' The tags are rebuilt in a fixed order from the chosen options.
								' Twitter plus in-app gives "twitapp". An unset option counts as
								' off.
								editedItem.ItemReference = ""
								If smsp.PostToTwitter.HasValue = True AndAlso smsp.PostToTwitter.Value = True Then
									editedItem.ItemReference = $"{editedItem.ItemReference}twit"
								End If
								If smsp.PostToFacebook.HasValue = True AndAlso smsp.PostToFacebook.Value = True Then
									editedItem.ItemReference = $"{editedItem.ItemReference}face"
								End If
								If smsp.InAppNotification.HasValue = True AndAlso smsp.InAppNotification.Value = True Then
									editedItem.ItemReference = $"{editedItem.ItemReference}app"
								End If
								editedItem.ItemTitle = smsp.MessageToPost
								editedItem.InformationString(1) = smsp.MessageToPost
							End If
						Case MyriadItemTypes.HardwareLine
							' In remote mode the hardware line is left unedited and nothing is
							' written.
							If RemoteMode = True Then
								'hardware lines can't be edited in remote mode 'cos we have no devices connected
								Return
							Else
								Dim params As New Hardware.SelectHardwareLineWindow.HardwareLineParams With {.RequiredLineType = HardwareLineTypeEnum.Playback}
								params.DeviceConnectionIndex = editedItem.Information(1) \ 100
								params.LineIndex = editedItem.Information(1) Mod 100
								params.LineState = editedItem.Information(2)
								If SelectHardwareLine(Me, _MyriadDatabaseBasic, HardwareManager, CurrentUser, params) = False Then Return

								editedItem.Information(1) = params.DeviceConnectionIndex * 100 + params.LineIndex
								editedItem.Information(2) = params.LineState
								Dim s As String = ""
								Dim l As Line = HardwareManager.GetLineInformation(params.DeviceConnectionIndex, params.LineIndex)
								If l Is Nothing OrElse String.IsNullOrWhiteSpace(l.Description) Then
									s = $"{s}Line {editedItem.Information(1)}"
								Else
									s = $"{s}{l.Description}"
								End If

								Select Case params.LineState
									Case HardwareLineStateEnum.TurnOff
										s = $"{s} Off"
									Case HardwareLineStateEnum.TurnOn
										s = $"{s} On"
									Case Else
										' States other than on and off use the enum's description
										' text.
										s = $"{s} {EnumFunctions.EnumDescription(params.LineState)}"
								End Select

								editedItem.ItemTitle = s
							End If
						Case MyriadItemTypes.AutoHook
							Dim ah As AutoHookParams = Nothing
							Try
								' A missing or unreadable JSON value leaves ah as Nothing. The
								' item then starts from a clone of the station's default AutoHook
								' settings.
								ah = JsonConvert.DeserializeObject(Of AutoHookParams)(editedItem.InformationString(1))
							Catch ex As Exception

							End Try
							If ah Is Nothing Then ah = CloneObject.Clone(_Log.StationSettings.AutoHooks.Defaults)

							If EditAutoHook(Me, _MyriadDatabaseBasic, ah) = False Then Return

							editedItem.InformationString(1) = JsonConvert.SerializeObject(ah)

						Case MyriadItemTypes.SplitItem
							'select a preferred split item
							Dim sg As SplitGroup = Await DbCoreShared.BrowseForSplitItemAsync(Me, _MyriadDatabaseBasic, StationId, CurrentUser, editedItem.Information(1))
							' If no split group is chosen, the item is left as read and the code
							' still carries on to the write below.
							If sg Is Nothing Then
							Else
								editedItem.ItemTitle = sg.GroupTitle
								editedItem.Information(1) = sg.GroupId
								editedItem.ActualLength = sg.EffectiveLength
								' The shortest and longest lengths are stored as seconds in
								' Information(2) and Information(3).
								editedItem.Information(2) = sg.ShortestLength.TotalSeconds
								editedItem.Information(3) = sg.LongestLength.TotalSeconds
								' A group with a positive effective length plays via a dummy. A
								' zero length marks the item as not played.
								editedItem.ItemStatus = If(sg.EffectiveLength.TotalSeconds > 0, LogItemStatusEnum.PlaybackViaDummy, LogItemStatusEnum.NotPlayed)
							End If
						Case MyriadItemTypes.Played
							'edit the item notes
							Dim sourceLogItem As LogItem = Log.ReadItem(originalItem.Reference, LogItem.AdditionalInfoEnum.Notes)
							' AndAlso stops at the first failure: a missing item, a cancelled
							' editor or a failed write returns without refreshing.
							If Not (sourceLogItem Is Nothing) AndAlso EditLogItemNotes(Me, _MyriadDatabaseBasic, logItemCanBeFullyEdited, sourceLogItem) AndAlso _Log.WriteItem(sourceLogItem, False) Then
							Else
								Return
							End If

							Await RefreshDisplayAsync()
							Return
						Case Else
							' Any other item type is not editable here, and nothing is written.
							Return
					End Select

					'i've made any needed edit to the working log item
					If _Log.WriteItem(originalItem, False) Then
						Select Case originalItem.ItemType
							Case MyriadItemTypes.SplitItem, MyriadItemTypes.LiveEventEnd
								' Only for split items and live event ends, and only while QAE is
								' running, the refresh waits 500 ms. Otherwise it happens at once.
								If Qae?.QaeState IsNot Nothing AndAlso Qae.QaeState.IsRunning Then
									Await Task.Delay(500)
								End If
						End Select

						' The display refreshes only after a successful write. A failed write
						' leaves the view unchanged.
						Await RefreshDisplayAsync()
					End If
				End If
			End If
		End If
	End Sub

#End Region

End Class
