' Handles the grid's search, jump-to-id, back navigation, delete and move actions. Each is an
' Async Sub started from the UI, and each awaits database work. Search and delete show a
' WaitCursor while they work. Delete and move ask AppCallback for a docked progress bar, show it
' only when one is returned, and release it at the end. After a successful move, only the affected
' rows in _AllViewModelItems are patched; the list is not reloaded.
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class MediaGridView
	Inherits UserControl


#Region "Media Search"

	''' <summary>
	''' Raises IsSearching and re-evaluates SearchMediaCommand before and after the search, so the
	''' command can reflect that a search is running.
	''' </summary>
	Private Async Sub SearchMediaAsync()
		Using New WaitCursor     ' This has to be inside the Media Grid because it needs to run in the UI thread
			Me.IsSearching = True
			Me.SearchMediaCommand.RaiseCanExecuteChanged()

			Dim basicSearchText = Me._SearchMediaParams.BasicSearchText

			' The search text is added to the recent-search history only when there is a current
			' user and some text was entered.
			If Me._CurrentUser IsNot Nothing AndAlso basicSearchText > "" Then
				Me._CurrentUser.Preferences.MediaItems.AddRecentSearchText(basicSearchText)
				Me._SearchMediaParams.BasicSearchText = basicSearchText
			End If

			' Copies the grid's attributes station into the parameters so the results carry that
			' station's attributes.
			Me._SearchMediaParams.AttributesStationId = Me._AttributesStationId

			Dim results = Await Me.MyriadDatabase.Media.SearchMediaAsync(Me._SearchMediaParams)

			' When the search returns nothing or has no Items, the previous results stay on
			' screen.
			If results?.Items IsNot Nothing Then
				Dim viewModel = New MediaItemsViewModel

				For Each resultItem In results.Items
					Dim mivm = New MediaItemViewModel(resultItem, False)
					' Each result row is filled from the database using both the playout station
					' and the attributes station.
					DbCoreShared.SetMediaItemViewModelFromDatabase(mivm, Me.MyriadDatabase, Me.StationId, Me.AttributesStationId)

					viewModel.Add(mivm)
				Next

				Me.SearchResultsMediaItemsViewModel = viewModel
			End If
		End Using

		Me.IsSearching = False
		Me.SearchMediaCommand.RaiseCanExecuteChanged()
	End Sub
#End Region

#Region "Jump To Id"

	Public Async Sub ShowJumpToIdAsync()
		If Me._MyriadDatabase?.Media Is Nothing Then Exit Sub

		' The dialog is seeded with the last selected id and given the media store to look ids up
		' in.
		Using jumpWindow = New JumpToMediaWindow(0, Me._LastSelectedMediaId, Me._MyriadDatabase.Media)
			With jumpWindow
				'Need to start jump to from scratch 
				If Me._TilePreferences IsNot Nothing AndAlso Me._TilePreferences.ShowPreviewOnJump Then
					' Show the preview of the selected record
					.SelectionChangedCallback = AddressOf Me.JumpToMedia_SelectionChanged
				End If

				' The dialog's input length comes from the digit count of MaxMediaId; for example,
				' 99999 gives 5.
				.MaxMediaIdLength = Me.MyriadDatabase.MaxMediaId.ToString.Length

				' These are captured before the dialog opens because the preview callback can move
				' the grid while the dialog is open. Cancelling restores them.
				Dim baseLastSelectedMediaId = Me._BaseMediaId
				Dim gridLastSelectedMediaId = Me._AllViewModelItems.SelectedIndex

				HelperWpf.CenterOverElement(jumpWindow, Me)

				If .ShowDialog() Then
					Dim mediaId As Integer = .MediaId

					Me.JumpToMediaId(mediaId)
				Else
					' Reset the Jump to selection
					Me.SetBaseMediaId(baseLastSelectedMediaId, True)
					Await Me.UpdateMediaDisplayAsync(gridLastSelectedMediaId, False)
				End If

			End With
		End Using
	End Sub

	''' <summary>
	''' Swaps the current and previous base ids, so pressing back twice returns to the start. For
	''' example, base 500 with last 100 becomes base 100 with last 500.
	''' </summary>
	Private Async Sub ExecuteNavigationBackAsync()
		Dim baseLastSelectedMediaId = Me._BaseMediaId

		Me.SetBaseMediaId(Me._LastBaseMediaId, False)
		Await Me.UpdateMediaDisplayAsync(MediaItemSelection.PreserveIndex, False)     '  Updates the list and sets the last selected item to the same value as last browsed

		Me._LastBaseMediaId = baseLastSelectedMediaId

		Me.NavigationBackCommand.RaiseCanExecuteChanged()
	End Sub

#End Region

#Region "Delete"

	Private Async Sub ExecuteDeleteItemAsync()
		' Given an ID deletes a media item from the selected category
		Dim callerType = PlayoutCoreShared.GetDelegateCommandCallerType(New StackTrace)

		' The event is logged before the selection check and the confirmation, so abandoned
		' attempts are counted too.
		Me.MetricsWatcher.TrackEvent("DeleteItem",
									 New Dictionary(Of String, String) From
									 {
										 {"callerType", callerType.ToString}
										 }, Nothing)

		If Me._AllViewModelItems Is Nothing OrElse Me._AllViewModelItems.SelectedItem Is Nothing Then Exit Sub

		Dim mivm = Me._AllViewModelItems.SelectedItem

		' The default button is No, so pressing Enter does not delete.
		If MessageBox.Show($"Are you sure you want to delete the item {mivm.MediaId} ('{mivm.ItemTitle}')", GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
			Exit Sub
		End If

		Using New WaitCursor
			Dim progress = Me.AppCallback.RequestDockedProgressBar(Me, IAppCallback.RequestProgressBarStyleEnum.MultiLine)

			If progress IsNot Nothing Then
				progress.MultiLineCaption = $"Deleting Media Item {mivm.MediaId.ToString}"
				Me.AppCallback.DisplayDockedProgressBar(Me, progress)
			End If

			' Task.Run keeps the delete off the UI thread. The progress bar may be Nothing here.
			Dim success = Await Task.Run(Function() Me.MyriadDatabase.Media.DeleteItemAsync(mivm.MediaId, progress, MyriadMedia.WriteMediaItemFlags.None))

			Me.AppCallback.ReleaseDockedProgressBar(Me, progress)
		End Using
	End Sub


#End Region

#Region "Move Media File"

	''' <summary>
	''' When sourceMediaId is not given, the grid selection is used, and an id of 0 is treated as no
	''' selection. When destMediaId is not given, it defaults to the user's last browsed id. The
	''' target is still confirmed through the browse dialog.
	''' </summary>
	Private Async Sub MoveMediaAsync(ByVal sourceMediaId As Integer?, ByVal destMediaId As Integer?)
		If Not sourceMediaId.HasValue Then
			If Me._AllViewModelItems Is Nothing OrElse Me._AllViewModelItems.SelectedItem Is Nothing Then
				Exit Sub
			End If

			sourceMediaId = Me._AllViewModelItems.SelectedMediaId

			If sourceMediaId = 0 Then
				Exit Sub
			End If
		End If

		With Me._MyriadDatabase
			' Permission to edit is checked on the source first and on the destination after it is
			' chosen.
			If Not DbCoreShared.CanEditMediaItem(sourceMediaId.Value, Me._CurrentUser) Then
				MessageBox.Show($"You do not have the correct permissions to move Media Item {sourceMediaId.Value.ToString}", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
				Exit Sub
			End If

			If Not destMediaId.HasValue Then
				destMediaId = Me.CurrentUser.Preferences.MediaItems.LastBrowsedMediaId
			End If

			' Use a browse for media here 
			destMediaId = DbCoreShared.BrowseForMediaId(Me.MyriadDatabase, Me.StationId, Me.CurrentUser, Me, destMediaId.Value, MediaItem.ContentTypesEnum.AudioFile)

			' A destination id of zero or less from the browse ends the move.
			If destMediaId <= 0 Then
				Exit Sub
			End If

			If Not .Media.IsMediaIdValid(destMediaId.Value) Then
				MessageBox.Show($"You must enter a valid ID from 1 to {.DatabaseSettings.Media.MaxMediaId}", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
				Exit Sub
			End If

			If Not DbCoreShared.CanEditMediaItem(destMediaId.Value, Me._CurrentUser) Then
				MessageBox.Show($"You do not have the correct permissions to move this Media Item into {destMediaId.ToString}", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
				Exit Sub
			End If

			Dim myriadMedia = .Media

			' Moving onto the same id is rejected only after the permission and validity checks.
			If destMediaId.Value = sourceMediaId.Value Then
				MessageBox.Show("You cannot move an item onto itself", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
				Exit Sub
			End If

			Dim existingItem = myriadMedia.ReadItem(destMediaId.Value, False)

			' A destination item whose TotalLength is zero or greater counts as occupied.
			' Overwriting it needs a confirmation that defaults to No.
			If existingItem IsNot Nothing AndAlso existingItem.TotalLength >= TimeSpan.Zero Then
				If MessageBox.Show($"Media item {destMediaId.ToString} is already in use by '{existingItem.ToString}'{Environment.NewLine}{Environment.NewLine}Are you sure you want to overwrite it?", GetApplicationTitle,
								   MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
					' Doesn't want to continue, so drop out
					Exit Sub
				End If
			End If

			Dim progress = Me.AppCallback.RequestDockedProgressBar(Me, IAppCallback.RequestProgressBarStyleEnum.MultiLine)

			If progress IsNot Nothing Then
				progress.MultiLineCaption = $"Moving Media Item {sourceMediaId.Value.ToString} to {destMediaId.ToString}"
				Me.AppCallback.DisplayDockedProgressBar(Me, progress)
			End If

			Dim success = Await myriadMedia.MoveItemAsync(sourceMediaId.Value, destMediaId.Value, progress, False)

			If success Then
				' Clear the source media item in the list
				Dim destListIndex = Me._AllViewModelItems.IndexOfMediaId(sourceMediaId.Value)

				If destListIndex >= 0 Then
					With Me._AllViewModelItems(destListIndex)
						.MediaItem = New MediaItem(sourceMediaId.Value)

						.HasOrphanedMedia = False
						.ItemTypeInfo = Nothing
						.CategoryAttribute = Nothing
						.SecondCategoryAttribute = Nothing
						.TypeAttribute = Nothing
						.GenderAttribute = Nothing
						.EraAttribute = Nothing
						.TagAttributes = Nothing
					End With
				End If

				' The destination row is re-read only when it is in the grid; a negative index
				' means it is not listed.
				Dim destItemIndex = Me._AllViewModelItems.IndexOfMediaId(destMediaId.Value)

				If destItemIndex >= 0 Then
					' FirstImage is added to the flags only when tiles show images.
					Dim infoGet As MediaItem.AdditionalInfoEnum = MediaItem.AdditionalInfoEnum.None
					If Me._TilePreferences IsNot Nothing AndAlso Me._TilePreferences.ShowImages Then
						infoGet = infoGet Or MediaItem.AdditionalInfoEnum.FirstImage
					End If

					Me._AllViewModelItems(destItemIndex).MediaItem = myriadMedia.ReadItem(destMediaId.Value, Me._AttributesStationId, infoGet, True, False)
					Me._AllViewModelItems(destItemIndex).HasOrphanedMedia = False

					DbCoreShared.SetMediaItemViewModelFromDatabase(Me._AllViewModelItems(destItemIndex), Me._MyriadDatabase, Me.StationId, Me._AttributesStationId)
				End If

			End If

			' The progress bar is released whether or not the move succeeded.
			Me.AppCallback.ReleaseDockedProgressBar(Me, progress)

		End With

	End Sub
#End Region

End Class
