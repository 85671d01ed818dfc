' Runs media-grid actions on the selected or chosen media item: copying one item onto another ID,
' cueing the selection to a player or to preview, re-importing an orphaned item's own file, and
' mixing the pad list down into the selected item. Each action reads the current selection from
' _AllViewModelItems and works through the Media store of _MyriadDatabase. The copy, orphan fix
' and mixdown each ask AppCallback for a docked progress bar, show it only if one comes back, pass
' it to the async database call and release it afterwards. All the actions are Async Sub, so
' callers start them without waiting for them to finish.
Imports System.Diagnostics.CodeAnalysis
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls.Primitives

Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics

Imports GaldeLio.Multimedia5

Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.Preferences
Imports GaldeLio.MyriadMediaEngineCore5

Imports GaldeLio.MyriadPlayoutCore5.PlayoutCoreShared

Imports GongSolutions.Wpf.DragDrop
Imports GongSolutions.Wpf.DragDrop.Utilities

''' <summary>This is the part of the partial class that controls audio playout</summary>
Partial Public Class MediaGridView
    Inherits System.Windows.Controls.UserControl

    ''' <summary>Copies source Media Item to destination Media Item</summary>
    Private Async Sub CopyMediaAsync(sourceMediaId As Integer?, destMediaId As Integer?)

        ' With no source given, the grid selection supplies it; a SelectedMediaId of 0 means there
        ' is no usable item, so nothing is copied.
        If sourceMediaId Is Nothing Then
            If _AllViewModelItems Is Nothing OrElse _AllViewModelItems.SelectedItem Is Nothing Then Return
            sourceMediaId = _AllViewModelItems.SelectedMediaId
            If sourceMediaId = 0 Then Return
        End If

        Dim db As MyriadDatabase = _MyriadDatabase

        ' With no destination given, the user's last browsed ID seeds the browse dialog below.
        If destMediaId Is Nothing Then
            destMediaId = CurrentUser.Preferences.MediaItems.LastBrowsedMediaId
        End If

        ' The user picks the final destination starting from the seed, restricted to audio file
        ' content; a result of zero or below is treated as a cancelled browse.
        destMediaId = DbCoreShared.BrowseForMediaId(MyriadDatabase, StationId, CurrentUser, Me, destMediaId.Value, MediaItem.ContentTypesEnum.AudioFile)
        If destMediaId <= 0 Then Return

        ' The warning states the accepted range as 1 up to the database's MaxMediaId.
        If Not db.Media.IsMediaIdValid(destMediaId.Value) Then
            MessageBox.Show(String.Format("You must enter a valid ID from 1 to {0}", db.DatabaseSettings.Media.MaxMediaId), GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        If Not DbCoreShared.CanEditMediaItem(destMediaId.Value, _CurrentUser) Then
            MessageBox.Show(String.Format("You do not have the correct permissions to edit Media Item {0}", destMediaId.ToString()), GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        Dim mdb As MyriadMedia = db.Media

        ' This is checked after browsing because the user can pick the source's own ID in the
        ' dialog.
        If destMediaId = sourceMediaId.Value Then
            MessageBox.Show("You cannot copy an item onto itself", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        ' A destination whose TotalLength is zero or more counts as in use and needs confirmation;
        ' the dialog defaults to No, so dismissing it keeps the existing item.
        Dim existingDestMediaItem As MediaItem = mdb.ReadItem(destMediaId.Value, False)
        If existingDestMediaItem IsNot Nothing AndAlso existingDestMediaItem.TotalLength >= TimeSpan.Zero Then
            If MessageBox.Show(String.Format("Media item {0} is already in use by '{1}'{2}{2}Are you sure you want to overwrite it?", destMediaId.ToString(), existingDestMediaItem.ToString(), Environment.NewLine), GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
                Return
            End If
        End If

        ' The progress bar may be Nothing; its caption and display are then skipped, but the
        ' release call after the copy still runs, whether the copy succeeds or fails.
        Dim progress As ProgressClass = AppCallback.RequestDockedProgressBar(Me, IAppCallback.RequestProgressBarStyleEnum.MultiLine)
        If progress IsNot Nothing Then
            progress.MultiLineCaption = String.Format("Copying Media Item {0} to {1}", sourceMediaId.Value.ToString(), destMediaId.ToString())
            AppCallback.DisplayDockedProgressBar(Me, progress)
        End If
        ' On success, the destination's grid row is refreshed only if that ID is currently loaded;
        ' a negative index means it is not in the grid.
        If Await mdb.CopyItemAsync(sourceMediaId.Value, destMediaId.Value, progress, False) Then
            Dim viewModelItemIndex As Integer = _AllViewModelItems.IndexOfMediaId(destMediaId.Value)
            If viewModelItemIndex >= 0 Then
                ' The reread always includes the first category and full attributes; images are
                ' added only when tiles show them, so with ShowImages off the flags are
                ' FirstCategory Or FullAttributes.
                Dim mediaFlags As MediaItem.AdditionalInfoEnum = MediaItem.AdditionalInfoEnum.None Or MediaItem.AdditionalInfoEnum.FirstCategory Or MediaItem.AdditionalInfoEnum.FullAttributes
                If _TilePreferences IsNot Nothing AndAlso _TilePreferences.ShowImages Then mediaFlags = mediaFlags Or MediaItem.AdditionalInfoEnum.AllImages
                Dim newMediaItem As MediaItem = mdb.ReadItem(destMediaId.Value, _AttributesStationId, mediaFlags, True, False)
                _AllViewModelItems(viewModelItemIndex).MediaItem = newMediaItem
                _AllViewModelItems(viewModelItemIndex).HasOrphanedMedia = False
                DbCoreShared.SetMediaItemViewModelFromDatabase(_AllViewModelItems(viewModelItemIndex), _MyriadDatabase, StationId, _AttributesStationId)
            End If

            ' The destination becomes the user's most recent new media item, but only after a
            ' successful copy.
            If _CurrentUser IsNot Nothing Then _CurrentUser.Preferences.MediaItems.MostRecentNewMediaItemId = destMediaId.Value
        End If
        AppCallback.ReleaseDockedProgressBar(Me, progress)
    End Sub

    ''' <summary>Cues whatever is selected in the media grid</summary>
    Private Async Sub CueMedia(playMode As QuickPlayMediaModeEnum?)
        ' A missing play mode falls back to playing the full item.
        If playMode Is Nothing Then playMode = QuickPlayMediaModeEnum.FullItem
        ' The caller type is taken from the current stack trace and logged with the play mode
        ' before cueing.
        Dim callerType As DelegateCommandCallerTypeEnum = GetDelegateCommandCallerType(New StackTrace())
        Dim eventProps As New Dictionary(Of String, String) From {
            {"callerType", callerType.ToString()},
            {"playMode", playMode.ToString()}
        }
        MetricsWatcher.TrackEvent("CueMedia", eventProps, Nothing)
        ' This requires a selected item, since SelectedItem is used with no check; the item type
        ' Empty marks a normal cue rather than a preview.
        Await PlayoutCoreShared.QuickCueMediaItemAsync(_AllViewModelItems.SelectedItem.MediaItem.DeepCopy(), playMode.Value, MediaEngCoreShared.PlayMediaSourceEnum.MediaGrid, PlayerOrderSettings.ItemTypesEnum.Empty, _MediaEngine, _MyriadDatabase, False)
    End Sub

    ''' <summary>Cues whatever is selected in the media grid in preview</summary>
    Private Async Sub CueMediaPreview(playMode As QuickPlayMediaModeEnum?)
        If playMode Is Nothing Then playMode = QuickPlayMediaModeEnum.FullItem
        ' The only differences from CueMedia are the PreviewItem type and the absence of a metrics
        ' event.
        Await PlayoutCoreShared.QuickCueMediaItemAsync(_AllViewModelItems.SelectedItem.MediaItem.DeepCopy(), playMode.Value, MediaEngCoreShared.PlayMediaSourceEnum.MediaGrid, PlayerOrderSettings.ItemTypesEnum.PreviewItem, _MediaEngine, _MyriadDatabase, False)
    End Sub

    ''' <summary>Fixes an orphaned selected item</summary>
    Private Async Sub FixOrphanedItemAsync()
        If _AllViewModelItems Is Nothing OrElse _AllViewModelItems.SelectedItem Is Nothing Then Return
        Dim viewModel As MediaItemViewModel = _AllViewModelItems.SelectedItem
        ' Only items flagged as orphaned are re-imported; any other selection gets a warning.
        If Not viewModel.HasOrphanedMedia Then
            MessageBox.Show("The selected item is not orphaned!", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If
        Dim fileParams As New MyriadMedia.ImportMediaFileParams
        With fileParams
            .Progress = AppCallback.RequestDockedProgressBar(Me, IAppCallback.RequestProgressBarStyleEnum.MultiLine)
            If .Progress IsNot Nothing Then AppCallback.DisplayDockedProgressBar(Me, .Progress)
            ' The import reuses the item's own MediaLocation as the source file for the same ID,
            ' with InhibitWriteToMediaFile set.
            .InhibitWriteToMediaFile = True
        End With
        Await _MyriadDatabase.Media.ImportMediaFileAsync(viewModel.MediaId, viewModel.MediaItem.MediaLocation, fileParams, False)
        ' The bar is released once the import completes, and the reference is cleared from the
        ' parameters.
        AppCallback.ReleaseDockedProgressBar(Me, fileParams.Progress)
        fileParams.Progress = Nothing
    End Sub

    ''' <summary>Executes the PAD MixDown function</summary>
    Private Async Sub ExecuteImportPadMixdown()

        ' The event is tracked before any guard, so it is logged even when the method returns
        ' early.
        Dim callerType As PlayoutCoreShared.DelegateCommandCallerTypeEnum = PlayoutCoreShared.GetDelegateCommandCallerType(New StackTrace())
        Dim eventProps As New Dictionary(Of String, String) From {
            {"callerType", callerType.ToString()}
        }
        MetricsWatcher.TrackEvent("ImportPadMixDown", eventProps, Nothing)

        If _MyriadDatabase Is Nothing OrElse _PadMediaList Is Nothing Then Return

        ' The grid selection is the mixdown target; if it already has playable content, the user
        ' must confirm, with No as the default.
        Dim destViewModelItem As MediaItemViewModel = _AllViewModelItems.SelectedItem
        If destViewModelItem Is Nothing Then Return
        If destViewModelItem.HasPlayableContent Then
            If MessageBox.Show(String.Format("There is already something in Item {0} ('{1}'), are you sure want to overwrite it?", destViewModelItem.MediaId, destViewModelItem.ItemTitle), GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then Return
        End If

        ' make a copy of the Pad list because when it is being enumberated in the dispatcher it is prone to being changed underneath it
        Using newList As MediaList = New MediaList(_PadMediaList, False)

            ' For WAV output, the largest allowed list length is Integer.MaxValue bytes divided by
            ' the format's bytes per second. At 48,000 Hz 16-bit stereo (192,000 bytes per
            ' second), that is about 11,184.8 seconds, roughly 3 hours 6 minutes.
            Dim newAudioFormat As AudioFormat = _MyriadDatabase.DatabaseSettings.Media.NewAudioFormat
            If newAudioFormat.FormatType = AudioFormat.FormatTypeEnum.Wav Then
                Dim totalTimeThreshold As TimeSpan = TimeSpan.FromSeconds((Integer.MaxValue) / newAudioFormat.BytesPerSecond)
                If newList.TotalLength > totalTimeThreshold Then
                    ' The warning is awaited through the dispatcher. Exit Sub leaves the Using
                    ' block, so the copied list is still disposed.
                    Await Dispatcher.InvokeAsync(Sub()
                                                     MessageBox.Show(
                                                     GetApplicationTitle() & " cannot process your Media List as it is too long. The current 'International Standard' for consumer audio is 48,000Hz 16 bit Stereo, which limits the size of any individual file to 4GB due to the fact the FAT file system was never updated for anything over 32-bit byte addressing. To support the size you want, you will by necessity resort to a 64bit Microsoft audio format (which you cannot playout on many non Microsoft broadcast systems).",
                                                     GetApplicationTitle(),
                                                     MessageBoxButton.OK,
                                                     MessageBoxImage.Exclamation,
                                                     MessageBoxResult.OK
                                                     )
                                                 End Sub
                                             )
                    Exit Sub
                End If
            End If

            ' Both AppCallback and the bar it returns may be missing; the import then runs without
            ' a progress display.
            Dim progress As ProgressClass = Nothing
            If AppCallback IsNot Nothing Then
                progress = AppCallback.RequestDockedProgressBar(Me, IAppCallback.RequestProgressBarStyleEnum.MultiLine)
                If progress IsNot Nothing Then
                    progress.MultiLineCaption = "Importing Pad MixDown..."
                    AppCallback.DisplayDockedProgressBar(Me, progress)
                End If
            End If
            Dim listParams As New MyriadMedia.ImportMediaListParams
            With listParams
                .Progress = progress
                .Items = newList
                .HookMode = newList.HookMode
                ' The title counts the copied items and adds a plural s above one, e.g. "Pad
                ' Mixdown - 1 item" or "Pad Mixdown - 3 items".
                .ItemTitleOverride = String.Format("Pad Mixdown - {0} item", .Items.Items.Count) & If(.Items.Items.Count > 1, "s", "")
            End With
            ' The mixdown of the copied list is written into the selected item's ID, and the
            ' progress bar is released once the call returns.
            Await _MyriadDatabase.Media.ImportMediaListMixDownAsync(destViewModelItem.MediaId, listParams)
            If AppCallback IsNot Nothing Then
                AppCallback.ReleaseDockedProgressBar(Me, progress)
                progress = Nothing
            End If
        End Using
    End Sub


End Class
