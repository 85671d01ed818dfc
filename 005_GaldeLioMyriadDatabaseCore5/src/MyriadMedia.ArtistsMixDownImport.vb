' Reads the artist list from the database and imports a media list as one mixed-down audio file
' into an existing media item. The import checks its inputs, raises a cancellable
' PreviewActionEvent, deletes the current item and reserves its id. It then mixes the list down to
' that item's file and builds a MediaItem from the file. That item is written to the database,
' peaks are scanned, the file's temporary attribute is handled, history is logged and ActionEvent
' is raised. The caller's Progress object, when given, is updated at each stage, and every failure
' after reservation releases the reservation only if one was taken.
Option Explicit On
Imports GaldeLio.Common5
Imports GaldeLio.Common5.FuncEx
Imports GaldeLio.Common5.GeneralEx


Imports GaldeLio.Directory5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadCore5.Connections
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadCore5.MyriadEngine
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.MediaItem


Imports System.Data.Common
Imports System.Data.SqlClient

Partial Public Class MyriadMedia
	Implements IMedia, System.ComponentModel.INotifyPropertyChanged
#Region "Fn's"
#Region "Artist Info"


	''' <summary>
	''' Reads the Artists table and returns the list of Artist Items
	''' </summary>
	Public Async Function ReadAllArtistsAsync() As System.Threading.Tasks.Task(Of ObjectResult(Of List(Of ArtistInfo)))
		___BRDebug.EnterMethod2(DebugMode.Normal, "")
		' Any error from connecting, querying or reading is caught and returned as a failed
		' ObjectResult carrying the exception and the report text, so callers check the result
		' rather than handle exceptions; Finally logs the exit on both paths.
		Try
			Using db As SqlConnection = Await _MyriadDatabase.GetNewDbConnectionAsync(False),
						cmd As New SqlCommand("SELECT ArtistID, ArtistName FROM Artists ORDER BY ArtistName", db)
				Dim retAr As New List(Of ArtistInfo)
				Using reader As SqlDataReader = Await cmd.ExecuteReaderAsync
					Do While Await reader.ReadAsync
						' Rows arrive sorted by name from the ORDER BY; 0 and an empty string are
						' the fallback values handed to SafeItem for each column.
						retAr.Add(New ArtistInfo(DatabaseFn.SafeItem(Of Integer)(reader, "ArtistId",
																0), DatabaseFn.SafeItem(reader,
																						"ArtistName",
																						"")))
					Loop
				End Using
				' An empty Artists table yields a successful result with an empty list, not a
				' failure.
				Return New ObjectResult(Of List(Of ArtistInfo))(retAr)
			End Using
		Catch ex As Exception
			Dim rep As String = ___BRDebug.ReportError("getting a connection to the database to read Artist information", ex, True)
			Return New ObjectResult(Of List(Of ArtistInfo))(ex) With {.FailMessage = rep}
		Finally
			___BRDebug.ExitMethod2(DebugMode.Normal, "")
		End Try



	End Function
#End Region


#Region "Import"

	''' <summary>
	''' Imports a media.list as a mixdown into the given media item
	''' </summary>
	Public Async Function ImportMediaListMixDownAsync(ByVal mediaId As Integer, ByVal params As ImportMediaListParams) As System.Threading.Tasks.Task(Of Boolean)
		' Returns False for a missing database, settings, params or items, an invalid id, or any
		' failed step; it returns True on success and also when a preview handler cancels.
		___BRDebug.EnterMethod(DebugMode.Maximum, $"mediaId: {ModGeneral.ToInvariantString(mediaId)}")
		Dim lastMixDownParams As ImportMediaListParams
		If _MyriadDatabase Is Nothing Then
			___BRDebug.ExitMethod("No MyriadDatabase object")
			Return False
		End If
		If _MyriadDatabase.DatabaseSettings Is Nothing Then
			___BRDebug.ExitMethod("No database settings object")
			Return False
		End If
		If params Is Nothing Then
			___BRDebug.ExitMethod("No parameters object")
			Return False
		End If
		lastMixDownParams = params
		If lastMixDownParams.Items Is Nothing Then
			___BRDebug.ExitMethod("No items to import")
			Return False
		End If
		' Items is tested for Nothing first so that this Count lookup cannot run on a missing
		' list.
		If lastMixDownParams.Items.Items.Count = 0 Then
			___BRDebug.ExitMethod("No items to import")
			Return False
		End If
		Dim previewActionEventArgs As MyriadMediaPreviewActionEventArgs = New MyriadMediaPreviewActionEventArgs(MyriadMediaEventArgsBase.ActionFlags.ImportMediaList) With {
			.MediaId = mediaId
		}
		previewActionEventArgs.ParamObject = lastMixDownParams.Items
		' The id is validated before the preview event, so handlers only ever see a valid id;
		' history is written only when WriteHistory is set, here and on every later exit.
		If Not IsMediaIdValid(mediaId) Then
			If lastMixDownParams.WriteHistory Then
				LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.ImportedMediaList, mediaId, "", "Invalid Media ID")
			End If
			___BRDebug.ExitMethod("invalid mediaid")
			Return False
		End If
		RaiseEvent PreviewActionEvent(Me, previewActionEventArgs)
		' A cancel counts as a normal outcome, so True is returned and the existing item is left
		' untouched, since deletion comes after this point.
		If previewActionEventArgs.Cancel Then
			If lastMixDownParams.WriteHistory Then
				LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.ImportedMediaList, mediaId, "", "Cancelled")
			End If
			___BRDebug.ExitMethod("Cancelled")
			Return True
		End If

		' first delete the current item
		If Not (Await DeleteItemAsync(mediaId, Nothing, lastMixDownParams.SilentMode)) Then
			If lastMixDownParams.WriteHistory Then
				LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.ImportedMediaList, mediaId, "", "couldn't delete current media item")
			End If
			___BRDebug.ExitMethod("Failed to delete existing item")
			Return False
		End If
		' The returned flag records whether a reservation was taken; each failure path below
		' releases it only when this is True.
		Dim itemNeedsUnreserve = Await ReserveItemAsync(mediaId, MediaItem.ItemStatusFlags.ReservedForImport, "Importing", "", "Importing MixDown", "On " & My.Computer.Name, My.Computer.Name, lastMixDownParams.SilentMode)
		Dim newMixDown As MediaList.MixdownParams = New MediaList.MixdownParams()
		With newMixDown
			.AudioFormat = _MyriadDatabase.DatabaseSettings.Media.NewAudioFormat.GetCopy
			' The target filename comes from the media id and the configured new audio format, so
			' the mixdown is written straight to the item's own file.
			.Filename = _MyriadDatabase.Media.GetItemFilename(mediaId, .AudioFormat.FormatType)
			.Progress = lastMixDownParams.Progress
			.HookMode = lastMixDownParams.HookMode
			.DestFileAttributes = IO.FileAttributes.Temporary
		End With
		' On failure the progress line is marked Failed only when the progress shows success
		' states.
		If Not lastMixDownParams.Items.MixdownToFile(newMixDown) Then
			If itemNeedsUnreserve Then
				Await ReleaseReservedItemAsync(mediaId, lastMixDownParams.SilentMode)
			End If
			If lastMixDownParams.Progress IsNot Nothing AndAlso lastMixDownParams.Progress.ShowSuccess Then
				lastMixDownParams.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Failed
			End If
			If lastMixDownParams.WriteHistory Then
				LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.ImportedMediaList, mediaId, "", "Failed to create Mixdown")
			End If
			___BRDebug.ExitMethod("failed to mixdown")
			Return False
		End If

		' got it
		If lastMixDownParams.Progress IsNot Nothing Then
			' Success is set here only for multi-line progress; a single-line progress gets its
			' final Success at the end of the import.
			lastMixDownParams.Progress.CurrentActionProgress = 100
			If lastMixDownParams.Progress.MultiLine Then
				lastMixDownParams.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success
			End If
		End If

		' make a temporary media item so we can set the title etc
		lastMixDownParams.ResultingMediaItem = New MediaItem(mediaId)
		With lastMixDownParams.ResultingMediaItem
			.MediaLocation = newMixDown.Filename
			.ReadFromFile(.MediaLocation, True, params.SilentMode)
			' VB string comparison treats Nothing as "", so a Nothing override fails the first
			' test and becomes "Mixdown"; a whitespace-only override such as " " compares greater
			' than "" and is used as the title.
			If params.ItemTitleOverride > "" Then
				.ItemTitle = params.ItemTitleOverride
			ElseIf String.IsNullOrWhiteSpace(params.ItemTitleOverride) Then
				.ItemTitle = "Mixdown"
			End If
			' Without an override the description keeps whatever ReadFromFile loaded from the
			' mixed file.
			If params.ItemDescriptionOverride > "" Then
				.ItemDescription = params.ItemDescriptionOverride
			End If

			' Now-playing entries are replaced only when the mixdown produced at least one, so an
			' empty list keeps those read from the file.
			If newMixDown.PopulatedNowPlayingItems IsNot Nothing Then
				If newMixDown.PopulatedNowPlayingItems.Any Then
					.NowPlayingItems = newMixDown.PopulatedNowPlayingItems
				End If
			End If
			' The extro covers the last item's extro length at the end of the mix; for example, a
			' media end of 1000 and an extro length of 50 set the extro from 950 to 1000.
			.Extro.SetStartAndEnd(.MediaLength.End - newMixDown.ReturnedLastAddedItemExtroLength, .MediaLength.End)


		End With

		If lastMixDownParams.Progress IsNot Nothing Then
			If lastMixDownParams.Progress.MultiLine Then
				' Multi-line progress gets a new line for the database save, so the mixdown line
				' keeps its own result.
				lastMixDownParams.Progress.AddAction()
			End If
			lastMixDownParams.Progress.CurrentActionCaption = "Saving to MediaWall"
		End If

		' write the item to the database
		Dim writeItemFlags As WriteMediaItemFlags = WriteMediaItemFlags.WriteMetadataToFile
		If lastMixDownParams.SilentMode Then
			writeItemFlags = writeItemFlags Or WriteMediaItemFlags.SilentMode
		End If

		If Not WriteItem(lastMixDownParams.ResultingMediaItem, MediaItem.AdditionalInfoEnum.Full, writeItemFlags) Then
			If itemNeedsUnreserve Then
				Await ReleaseReservedItemAsync(mediaId, lastMixDownParams.SilentMode)
			End If
			If lastMixDownParams.Progress IsNot Nothing AndAlso lastMixDownParams.Progress.ShowSuccess Then
				lastMixDownParams.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Failed
			End If
			If lastMixDownParams.WriteHistory Then
				LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.ImportedMediaList, mediaId, "", "Failed to write media Item to database")
			End If
			___BRDebug.ExitMethod("failed to writeItem")
			Return False

		End If

		If lastMixDownParams.Progress IsNot Nothing Then
			lastMixDownParams.Progress.CurrentActionProgress = 100
			If lastMixDownParams.Progress.MultiLine Then
				lastMixDownParams.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success
			End If
		End If

		' now check the peaks have been cut OK...
		Dim mixdownProgress As ProgressItem = Nothing
		' A separate progress entry for the peak scan is created only when the caller supplied
		' progress; otherwise Nothing is passed.
		If lastMixDownParams.Progress IsNot Nothing Then
			mixdownProgress = New ProgressItem("Scanning MixDown")
			lastMixDownParams.Progress.AddAction(mixdownProgress)
		End If
		' Peaks are scanned from the item's MediaLocation after it has been saved to the database.
		CreatePeakFile(lastMixDownParams.ResultingMediaItem, mixdownProgress, False, lastMixDownParams.SilentMode)

		' now clear the temp file flag if needed
		If Not lastMixDownParams.SetFileTemporaryAttribute Then
			ClearTemporaryFileAttribute(lastMixDownParams.ResultingMediaItem.MediaLocation)

		End If

		If lastMixDownParams.WriteHistory Then
			' A successful import records how many list items went into the mix.
			LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.ImportedMediaList, mediaId, "", $"{lastMixDownParams.Items.Items.Count} items",
			Directory5.EventItem.DirectoryEventStatusEnum.Success)
		End If

		' finished
		If lastMixDownParams.Progress IsNot Nothing Then
			lastMixDownParams.Progress.CurrentActionProgress = 100
			lastMixDownParams.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success
		End If
		' The action event is built from the preview arguments, so listeners receive the same
		' MediaId and item list that preview handlers saw.
		RaiseEvent ActionEvent(Me, New MyriadMediaActionEventArgs(previewActionEventArgs))
		lastMixDownParams = Nothing
		___BRDebug.ExitMethod("Success")
		Return True

	End Function

#End Region

#End Region

#Region "Classes and Structures"

#End Region


End Class
