' Handles two actions on the media library's selected item: deleting it from the database, and
' cueing it for preview playback. Each action first gets a caller type from the current stack
' trace and sends it with a metrics event. Both read the selection from
' _ViewModel.FilteredDisplayItems. Delete asks for confirmation, shows a docked progress bar while
' the database call runs, and removes the item from the local list only when that call reports
' success.
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports GaldeLio.Common5
Imports GaldeLio.Common5.PlaylistItems
Imports GaldeLio.Common5.SearchOrderByItems
Imports GaldeLio.Common5.SearchWhereItems
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.CustomReportsData
Imports GaldeLio.MyriadDatabaseCore5.MusicDataLoadFlags
Imports GaldeLio.HardwareServiceCore5
Imports GaldeLio.Common5.Expressions
Imports HtmlAgilityPack
Imports System.Xml.Serialization
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadDatabaseCore5.MyriadMedia
Imports GaldeLio.MyriadDatabaseCore5.Ui
Imports FluentFTP
Imports System.Windows.Media.Animation

Imports TraceSource = GaldeLio.Common5.TraceSource
Imports Xceed.Wpf.Toolkit
Imports Xceed.Wpf.DataGrid
Imports Xceed.Wpf.DataGrid.Export
Imports Xceed.Wpf.DataGrid.Views
Imports PlaylistItem = GaldeLio.Common5.PlaylistItems.PlaylistItem
Imports GaldeLio.MyriadPlayoutCore5.PlayoutCoreShared

Partial Public Class MediaLibraryView
    Inherits UserControl

#Region "METADATA CONSTRUCTOR"

    Public Class MediaItemLeftDoubleClickedArgs
        Public MediaItemViewModel As MediaItemViewModel
    End Class

#End Region

#Region "CLICK EVENTS - REPORTS"


    Private Async Sub ExecuteDeleteMediaAsync()
        ' The caller type is worked out from a fresh stack trace, so the metric records which
        ' command path started the delete.
        Dim callerType = GetDelegateCommandCallerType(New StackTrace())

        Dim props = New Dictionary(Of String, String) From {
            {"callerType", callerType.ToString()}
        }
        MetricsWatcher.TrackEvent("DeleteItem", props, Nothing)

        Dim mediaItemViewModel = _ViewModel?.FilteredDisplayItems?.SelectedItem
        ' The metric is already sent before this check, so a delete attempt with nothing selected
        ' is still counted.
        If mediaItemViewModel Is Nothing Then Return

        ' No is the default button, so pressing Enter in the dialog cancels the delete.
        If System.Windows.MessageBox.Show($"Are you sure you want to delete the item {mediaItemViewModel.MediaId} ('{mediaItemViewModel.ItemTitle}')", GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then Return

        ' prog can be Nothing here and is still passed to DeleteItemAsync and
        ' ReleaseDockedProgressBar.
        Dim prog = AppCallback.RequestDockedProgressBar(Me, IAppCallback.RequestProgressBarStyleEnum.MultiLine)
        If prog IsNot Nothing Then
            prog.MultiLineCaption = $"Deleting Media Item {mediaItemViewModel.MediaId.ToString()}"
            AppCallback.DisplayDockedProgressBar(Me, prog)
        End If

        Dim result = Await _ViewModel.MyriadDatabaseBasic.MediaBasic.DeleteItemAsync(mediaItemViewModel.MediaId, prog, WriteMediaItemFlags.None)
        ' The bar is released straight after the await, whether or not the delete succeeded.
        AppCallback.ReleaseDockedProgressBar(Me, prog)

        ' When the result is False, the item stays in the grid.
        If result Then
            ' item has been successfully deleted
            ' locate and remove item from local cache
            Try
                Dim mediaItems = _ViewModel.FilteredDisplayItems
                ' This removes the deleted item's own entry so the grid drops the deleted
                ' item without reloading the catalogue.
                mediaItems.Remove(mediaItemViewModel)

            Catch ex As Exception

            End Try

        End If


    End Sub

#End Region

#Region "CLICK EVENTS - MEDIA PREVIEW"
    Private Async Sub CueMediaPreview(playMode As QuickPlayMediaModeEnum?)
        Dim callerType = GetDelegateCommandCallerType(New StackTrace())
        ' A Nothing mode falls back to PreviewMedia, so playMode.Value below always has a value.
        If playMode Is Nothing Then playMode = QuickPlayMediaModeEnum.PreviewMedia
        Dim mediaItem = _ViewModel.FilteredDisplayItems?.SelectedItem?.MediaItem
        If mediaItem Is Nothing Then Return
        ' Unlike the delete path, no metric is sent when there is no selection.
        Dim props = New Dictionary(Of String, String) From {
            {"callerType", callerType.ToString()},
            {"playMode", playMode.ToString()}
        }
        MetricsWatcher.TrackEvent(NameOf(MediaLibraryView.CueMediaPreview), props, Nothing)

        ' The item is cued from its DeepCopy rather than passed as the grid's own instance.
        Await QuickCueMediaItemAsync(mediaItem.DeepCopy(), playMode.Value, MediaEngCoreShared.PlayMediaSourceEnum.MediaLibrary, PlayerOrderSettings.ItemTypesEnum.PreviewItem, _MediaEngine, _ViewModel.MyriadDatabaseBasic, False)
    End Sub


#End Region

End Class
