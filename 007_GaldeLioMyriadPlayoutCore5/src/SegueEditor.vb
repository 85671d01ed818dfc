' Loads a log item and its usable neighbours into the segue editor and displays them as editable
' items. DisplaySegueAsync turns the request down while the editor is checking media, updating,
' recording, edited or saving. Otherwise it picks at most one usable item before the given one and
' then usable items from it onward, up to a limit. It compares these against what is shown unless
' forced, then stops recording or playback, clears state and view, and builds SegueEditorItem
' views. Building resolves split and rotating media, reuses or schedules peak files, computes
' timings and adds the views on the UI thread.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Threading
Imports GaldeLio.Common5.CommonBase
Imports GaldeLio.Common5.Multimedia
Imports GaldeLio.HardwareServiceCore5.Audio
Imports GaldeLio.Multimedia5
Imports Prism.Events
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadCore5.Splits
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports System.Threading
Imports System.Windows.Controls.Primitives
Imports GongSolutions.Wpf.DragDrop
Imports Microsoft.AspNet.SignalR.Client
Imports Prism.Regions

Partial Public Class SegueEditor

	''' <summary>
	''' Returns True only when the segue was rebuilt; every early exit returns False and leaves the
	''' current segue untouched.
	''' </summary>
	Public Async Function DisplaySegueAsync(logItem As LogItem, relatedItems As LogItems, readPeakFiles As Boolean, forceDisplay As Boolean) As Task(Of Boolean)
		___BRDebug.EnterMethod2(DebugMode.Normal, "")

		If CheckingMediaPresent Then
			___BRDebug.ExitMethod2(DebugMode.Normal, "Checking Media Present")
			Return False
		End If

		If IsUpdating Then
			___BRDebug.ExitMethod2(DebugMode.Normal, "is updating")
			Return False
		End If

		If Status = StatusEnum.Recording Then
			___BRDebug.ExitMethod2(DebugMode.Normal, "currently recording")
			Return False
		End If

		If IsEdited Then
			___BRDebug.ExitMethod2(DebugMode.Normal, "is edited")
			Return False
		End If

		If _SavingNewRecordingInProgress Then
			___BRDebug.ExitMethod2(DebugMode.Normal, "is still saving new recording")
			Return False
		End If

		If _SaveSegueInProgress Then
			___BRDebug.ExitMethod2(DebugMode.Normal, "is still saving")
			Return False
		End If

		If logItem Is Nothing Then
			___BRDebug.ExitMethod2(DebugMode.Normal, "no logItem passed in")
			Return False
		End If

		___BRDebug.Append("SegueItem: " & logItem.ToString, DebugMode.Normal, DebugIndent.None)

		' Stored before the equality check, so it is recorded even when the call later returns
		' False as unchanged.
		_ReadPeakFilesLastTime = readPeakFiles

		Dim segueLogItems As New LogItems

		' Cap on the size of the picked list, which includes the preceding item as well as the
		' given one and those after it.
		Dim itemsAfterPreDurs As Short = 2

		If relatedItems Is Nothing = False Then
			With relatedItems
				Dim startIndex = .IndexOfLogReference(logItem.Reference)
				' 0008: check for an HD1
				If startIndex >= 0 Then
					' Skip(startIndex).Take(1) yields the given item itself. Because And binds
					' tighter than Or, it qualifies if it is Good and is either a sweep chain or a
					' playable non-advisory type, raising the cap to 3.
					Dim hd1Item = .Skip(startIndex).Take(1).FirstOrDefault
					If (hd1Item Is Nothing = False AndAlso
				hd1Item.ItemStatus = LogItemStatusEnum.Good AndAlso
				((hd1Item.ChainType = LogItemChainTypeEnum.Sweep) Or MediaEngCoreShared.IsMyriadTypePlayable(hd1Item.EffectiveItemType, True) And (hd1Item.EffectiveItemType <> MyriadItemTypes.Extended_Item_Advisory))) Then
						itemsAfterPreDurs = 3
					End If

					Dim itemsBeforeList As New List(Of LogItem)
					' need to add item before first
					For a = startIndex - 1 To 0 Step -1
						Dim aItem = .Item(a)
						Dim addItem As Boolean
						With aItem
							Select Case .EffectiveItemType
								Case MyriadItemTypes.CommandItem, MyriadItemTypes.Segue_Boundary,
									MyriadItemTypes.Extended_Item_Secondary_Event,
									MyriadItemTypes.Linked_Item_Command,
									MyriadItemTypes.Extended_Item_Comment,
									MyriadItemTypes.Extended_Item_Note
									addItem = False
								Case MyriadItemTypes.Linked_Item_Network_Story
									addItem = Not (.MediaId > 0 And Not .ItemStatus = LogItemStatusEnum.Good)
								Case MyriadItemTypes.Linked_Item_Live_Event,
									MyriadItemTypes.Extended_Item_Live_Event
									addItem = True
								Case Else
									addItem = (.ItemStatus = LogItemStatusEnum.Good)
							End Select
						End With
						If addItem Then
							itemsBeforeList.Add(aItem)
							Exit For
						End If
					Next
					' Starts at the given item itself. The rules match the backward walk except
					' that linked commands and comments fall to the Good check. Example: cap 2
					' with a preceding item found means only the given item is added, provided it
					' qualifies; otherwise the walk continues forward.
					For b = startIndex To .Count - 1
						Dim bItem = .Item(b)
						Dim addItem As Boolean
						With bItem
							Select Case .EffectiveItemType
								Case MyriadItemTypes.CommandItem, MyriadItemTypes.Segue_Boundary,
									MyriadItemTypes.Extended_Item_Secondary_Event,
									MyriadItemTypes.Extended_Item_Note
									addItem = False
								Case MyriadItemTypes.Linked_Item_Network_Story
									addItem = Not (.MediaId > 0 And Not .ItemStatus = LogItemStatusEnum.Good)
								Case MyriadItemTypes.Linked_Item_Live_Event,
									MyriadItemTypes.Extended_Item_Live_Event
									addItem = True
								Case Else
									addItem = (.ItemStatus = LogItemStatusEnum.Good)
							End Select
						End With
						If addItem Then itemsBeforeList.Add(bItem)
						If itemsBeforeList.Count >= itemsAfterPreDurs Then Exit For
					Next
					' The picked items go through CloneForSimpleEdit. Play-rate trimming is then
					' stripped and the rate forced to 1, so the segue is shown at normal speed.
					segueLogItems.AddRange(itemsBeforeList.Select(AddressOf LogItem.CloneForSimpleEdit).ToList)
					For Each clonedItem In segueLogItems
						clonedItem.AutoTrimMode = clonedItem.AutoTrimMode And Not LogItem.AutoTrimModeEnum.AdjustPlayRate
						clonedItem.AutoTrimPlayRate = 1
					Next
				End If
			End With
		End If
		' Compares by position on ItemSequence and LastModifiedDateTime. With no relatedItems the
		' new list is empty, so any displayed segue counts as different and is cleared.
		If forceDisplay = False And SegueItems.Count > 0 Then
			' making sure it's not the same as currently displayed
			Dim differ = False
			With SegueItems
				If .Count <> segueLogItems.Count Then
					differ = True
				Else
					For a = 0 To .Count - 1
						Dim aLogItem = .Item(a).LogItem
						With aLogItem
							If Not .ItemSequence.Equals(segueLogItems.Item(a).ItemSequence) Then
								differ = True
								Exit For
							End If
							With .LastModifiedDateTime
								If Not .Equals(segueLogItems(a).LastModifiedDateTime) Then
									differ = True
									Exit For
								End If
							End With
						End With
					Next
				End If
			End With
			If differ = False Then
				___BRDebug.ExitMethod2(DebugMode.Normal, "same as current segue")
				Return False
			End If
		End If

		' Makes concurrent calls exit at the IsUpdating guard; the Finally resets it even if the
		' rebuild throws.
		IsUpdating = True
		Try

		' 0001: get current peak files
		Dim originalPeakFiles As List(Of Pair(Of PeakFile, Integer)) = (From q In SegueItems Select q.PeakFileWithIndex).ToList

		' The peak files were captured before ClearState so they can be matched again by sequence
		' index further down.
		Select Case Status

			Case StatusEnum.Recording
				' 00001: stop recording but don't save
				Await StopRecordingAsync()

			Case StatusEnum.Playing
				' 00003: stop playing, prompting to save segue
				Await StopPlaybackPromptSaveAsync()

		End Select

		' 0004: clear current segue
		ClearState()

		' 0005: clear view
		Await Application.Current.Dispatcher.InvokeAsync(AddressOf ClearSegueView)

		' reset flags
		IsEdited = False

		' create new views
		Dim peakFilesNeedingVolume As Boolean = False
		Dim anyPeakFileScanNeeded As Boolean = False
		Dim newViewCollection As New List(Of SegueEditorItem)

		Dim splitsList As List(Of SplitGroup) = Nothing

		For i = 0 To segueLogItems.Count - 1
			Dim sli = segueLogItems.Item(i)
			Dim segueItemViewModel As QaeLogItemViewModel = PlayoutCoreShared.GetNewViewItem(_MyriadDatabaseBase, _Log?.MyriadItemTypeDetailsDictionary, sli, _AttributesStationId)
			Dim segueItem = New SegueEditorItem(segueItemViewModel)
			segueItem.IndexInSegue = i

			' 0011: load media items from LogItems (so that we can verify that segue is playable)
			If TypeOf _MyriadDatabaseBase Is MyriadDatabase AndAlso segueItem.LogItem.ItemType = MyriadItemTypes.Linked_Item_Split AndAlso segueItem.LogItem.MediaItem Is Nothing Then
				' Split groups are read at most once per call, and only for a MyriadDatabase and
				' split items lacking media. Information(1) is taken as the group id.
				If splitsList Is Nothing Then splitsList = Await CType(_MyriadDatabaseBase, MyriadDatabase).ReadSplitGroupsAsync(_StationId, False)
				Dim matchingSplitGroup = (From q In splitsList Where q.GroupId = CInt(segueItem.LogItem.Information(1))).FirstOrDefault
				If matchingSplitGroup Is Nothing = False AndAlso matchingSplitGroup.MediaId > 0 Then
					Dim readMediaItem = _MyriadDatabaseBase.MediaBasic.ReadItem(matchingSplitGroup.MediaId, True)
					If readMediaItem Is Nothing = False Then
						segueItem.LogItem.MediaItem = readMediaItem
						segueItem.DisplayLength = ModGeneral.Max(readMediaItem.TotalLength, TimeSpan.MinValue)
					End If
				End If
			End If

			If segueItem.LogItem.MediaItem Is Nothing = False Then
				With segueItem.LogItem.MediaItem
					Select Case .ContentType
						Case MediaItem.ContentTypesEnum.MediaListRotate,
									 MediaItem.ContentTypesEnum.MediaListRandom
							' Rotating and random lists are resolved to the item that would
							' actually play at the estimated start for this sequence index. Volume
							' points are dropped only when none were edited, and then the
							' originals are refreshed from the filled log item.
							Dim resolved = MediaEngCoreShared.ResolveActualMediaToPlay(segueItem.LogItem.MediaItem, segueItem.LogItem.EstimatedStartDateTimeUtc, segueItem.LogItem.SequenceIndex)
							If resolved.ItemToPlay Is Nothing = False AndAlso resolved.ItemToPlay.HasLength Then
								If MyriadLog.FillLogItemFromMediaItem(segueItem.LogItem, resolved.ItemToPlay, resolved.ItemToPlay.ItemType, MyriadLog.FillLogItemChainTypeEnum.UpdateWithIntroIfNotFoundOrObjectExisted, Nothing, StationId, StationId) Then
									segueItem.DisplayLength = segueItem.LogItem.TotalLength
									If segueItem.HasAnyEditedVolumeInstructionPoints = False Then
										segueItem.LogItem.VolumePoints.Clear()
										segueItem.ClearVolumeInstructions()
									End If
									segueItem.UpdateOriginalsFromLogItem()
								End If
							End If
					End Select
				End With

				If _RemoteMode Then
					' 0012: check if items synced
					Dim syncList = New List(Of MyriadDatabaseBase.SyncMediaItemsStruct) From {
						New MyriadDatabaseBase.SyncMediaItemsStruct(segueItem.LogItem.MediaItem, MyriadDatabaseBase.SyncMediaItemsStruct.SyncTypeEnum.MediaAudioUAC)
						}
					' In remote mode, checks whether this item's media has been synced before its
					' content is looked at.
					Await _MyriadDatabaseBase.CheckMediaItemsSyncedAsync(syncList, MyriadDatabaseBase.CheckItemsSyncTypeEnum.MediaUplinkDownlink)
				End If

				segueItem.LogItem.MediaItem.CreateMarkersFromTiming()

				' 0013: get PeakFile for newItem
				' file exists
				If readPeakFiles And segueItem.LogItem.MediaItem.ContentExists = MediaItem.ContentExistsEnum.Yes Then

					' Reuses the previous peak file whose stored index equals this item's
					' SequenceIndex, if any.
					Dim existingPeakFile As PeakFile = (From s As Pair(Of PeakFile, Integer) In originalPeakFiles Where s.Second = segueItem.LogItem.SequenceIndex Select s.First).FirstOrDefault

					If SegueItemNeedsPeakFile(segueItem, existingPeakFile) Then
						peakFilesNeedingVolume = True
					End If

					If segueItem.PeakFileScanNeeded Then anyPeakFileScanNeeded = True

				End If
			End If

			' Uses And rather than AndAlso, so every test runs; only the item at position 1 can
			' offer the chain-type button.
			If i = 1 And (MediaEngCoreShared.IsMyriadTypeSweepable(segueItem.QaeLogItemViewModel.ItemType) And
				 segueItem.QaeLogItemViewModel.HasChainType And
				segueItem.LogItem.ItemStatus = LogItemStatusEnum.Good) Then
				' 0009: looking at second item - if a sweep then check if can change chain type
				segueItem.ShowCanChangeChainTypeButton = True
			End If

			newViewCollection.Add(segueItem)

		Next

		' Timings are computed on the new views before they become the current segue.
		Await UpdateSegueItemTimingsAsync(newViewCollection)

		' 0013: update PeakFiles and volume
		If peakFilesNeedingVolume Then
			' Stop then Start restarts the timer, so repeated displays push peak-file loading back
			' until the timer runs out after the last one.
			_LoadPeakFilesTimer.Stop()
			_LoadPeakFilesTimer.Start()
		End If

		PeakFileScanNeeded = anyPeakFileScanNeeded

		' 0003: set current segue
		ResetSegueView(newViewCollection)

		' 0007: display new segue
		Await Application.Current.Dispatcher.InvokeAsync(Sub()
																' this runs on the UI thread
																SegueItems.AddRange(newViewCollection)
															End Sub)

		' Raised after the views are added so bindings read the rebuilt segue.
		NotifyPropertyChanged("HasEdits")
		NotifyPropertyChanged("IsDeletable")
		RaiseEvent StatusChanged(Me, Status)

		Finally
			IsUpdating = False
		End Try

		___BRDebug.ExitMethod2(DebugMode.Normal, "")

		Return True

	End Function

End Class
