' Handles two item commands for the log view: previewing the highlighted log item and deleting one
' or more log items. Preview sends AutoHook items straight to a player in preview mode. Any other
' media item goes through the application's quick play or quick cue callback, depending on the
' user's auto-start preference. Delete either removes the whole multi-selection inside one bulk
' change or removes a single item, which may be an entire hour. Both commands record a metrics
' event naming the caller type before doing any work.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports GaldeLio.Common5
Imports GaldeLio.Common5.EnumsAndExtensions
Imports GaldeLio.Licensing5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.EnumExtensions
Imports GaldeLio.MyriadDatabaseCore5.LogView
Imports GaldeLio.MyriadDatabaseCore5.MyriadLog
Imports GaldeLio.MyriadDatabaseCore5.MyriadLog.DeleteHoursParams
Imports GaldeLio.MyriadDatabaseCore5.MyriadLog.MyriadLogColumnsDefinition
Imports GaldeLio.MyriadDatabaseCore5.MyriadLog.MyriadLogRow
Imports GaldeLio.MyriadDatabaseCore5.PlaylistItemLibraryConstants
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.MediaEngine.PlaylistFluxCapacitor
Imports GaldeLio.MyriadMediaEngineCore5.MediaPlayerBase
Imports GaldeLio.MyriadMediaEngineCore5.MediaPlayerState
Imports GaldeLio.MyriadMediaEngineCore5.PlayerOrderSettings
Imports DevComponents.WPF.Controls
Imports DevComponents.WpfEditors
Imports GongSolutions.Wpf.DragDrop
Imports GongSolutions.Wpf.DragDrop.Utilities
Imports Microsoft.AspNet.SignalR.Client
Imports Prism.Events

Partial Public Class LogView
    Inherits UserControl
    Implements INotifyPropertyChanged, IDragSource, IDropTarget, IViewTileSmartInfoSource, GaldeLio.MyriadDatabaseCore5.IViewTileDatabase, GaldeLio.MyriadDatabaseCore5.IViewTileDatabaseBasic, GaldeLio.MyriadDatabaseCore5.IViewTileStation, IViewTilePlayout, IViewTileEngine, IViewTileQae, IViewTileHardware, IViewTileScheduledLog, IViewTileNotification, IViewTilePreferences, IJogable

#Region "event handlers"

#Region "item commands"

    ''' <summary>
    ''' Nothing is returned and callers cannot await the outcome, so every failure path simply
    ''' leaves the method and reports nothing to the user.
    ''' </summary>
    Private Async Sub PreviewItemAsync(ByVal playMode As QuickPlayMediaModeEnum?)
        If _MediaEngine Is Nothing Then
            Exit Sub
        End If

        ' A missing mode falls back to previewing the item on its own.
        If Not playMode.HasValue Then
            playMode = QuickPlayMediaModeEnum.Item
        End If

        If playMode = PlayerOrderSettings.ItemTypesEnum.Jingle AndAlso RemoteMode Then
            Exit Sub
        End If

        ' The caller type comes from the current stack trace and is recorded only for metrics.
        Dim delegateCommandCaller As PlayoutCoreShared.DelegateCommandCallerTypeEnum = PlayoutCoreShared.GetDelegateCommandCallerType(New StackTrace)

        Dim metricsData = New Dictionary(Of String, String) From {
                {"callerType", delegateCommandCaller.ToString},
                {"playMode", playMode.ToString}
            }
        MetricsWatcher.TrackEvent("PreviewItem", metricsData, Nothing)

        ' Metrics are tracked even when no item ends up being previewed.
        If _VisibleLogViewItems.HighlitItem.LogItem Is Nothing Then
            Exit Sub
        End If

        Dim qaeItemViewModel As QaeLogItemViewModel = _VisibleLogViewItems.HighlitItem

        Dim itemToPreview As LogItem = qaeItemViewModel.LogItem

        Dim logItemType As MyriadItemTypes = itemToPreview.ItemType

        ' AutoHook items bypass the quick-play callback and are cued straight onto a player picked
        ' from the engine settings.
        If logItemType = MyriadItemTypes.AutoHook Then

            ' The copy is filled in by PopulateAutoHookLogItem, so the visible log item keeps its
            ' original contents.
            itemToPreview = itemToPreview.DeepCopy

            If itemToPreview.MediaItem Is Nothing AndAlso
                itemToPreview.MediaList Is Nothing AndAlso
                Not _Log.PopulateAutoHookLogItem(itemToPreview, False) Then
                Exit Sub
            End If

            ' Population can succeed and still leave both media fields empty, so they are checked
            ' again.
            If itemToPreview.MediaItem Is Nothing AndAlso
                itemToPreview.MediaList Is Nothing Then
                Exit Sub
            End If

            Dim engine As MediaEngine = MediaEngine
            ' The player is taken from the player order for the Empty item type. After ToRange
            ' bounds it against 0 and the player count, an index of 0 or less ends the preview.
            ' For example, a FirstPlayer of 0 stops here.
            Dim playerIndex As Integer = engine.Settings.PlayerOrders.GetByItemType(PlayerOrderSettings.ItemTypesEnum.Empty).FirstPlayer
            playerIndex = ToRange(playerIndex, 0, engine.Settings.Players.Count)

            If playerIndex <= 0 Then
                Exit Sub
            End If

            Dim player As MediaPlayerBase = engine.MediaPlayers.Players(playerIndex)

            If player Is Nothing Then
                Exit Sub
            End If

            ' A player that is still holding an earlier preview is closed first, so it can fall
            ' below open and be cued again.
            If player.State.Status > StatusEnum.Closed And player.PreviewMode Then
                Await player.CloseAsync(PlayerEventArgs.ActionSourceEnum.Unknown)
            End If

            ' Only a player below open is cued. A player still open with another item is left as
            ' it is, and is not played.
            If player.State.Status < StatusEnum.Open Then
                ' Preview mode is set before cueing and reset when cueing fails, so a failed
                ' attempt does not leave the player flagged as previewing.
                player.PreviewMode = True

                ' A media list is cued in preference to a single media item when both are present.
                If itemToPreview.MediaList IsNot Nothing Then
                    If Await player.CueListAsync(itemToPreview.MediaList, Nothing) = False Then
                        player.PreviewMode = False
                        Exit Sub
                    End If
                ElseIf itemToPreview.MediaItem IsNot Nothing Then
                    If Await player.CueItemAsync(itemToPreview.MediaItem, Nothing) = False Then
                        player.PreviewMode = False
                        Exit Sub
                    End If
                End If
            Else
                Exit Sub
            End If

            ' When any link in the preference chain is Nothing, the nullable result counts as
            ' False, so the item stays cued without being played.
            If CurrentUser?.Preferences?.Players?.AutoStartPreviewedItems Then
                Await player.PlayAsync(PlayerEventArgs.ActionSourceEnum.Unknown)
            End If

            player = Nothing
            engine = Nothing

            Exit Sub
        End If

        ' The type check uses the highlighted item's type. Only Myriad media item types with a
        ' media item go on to quick play.
        If itemToPreview.MediaItem Is Nothing OrElse Not MediaEngCoreShared.IsMyriadTypeMediaItem(_VisibleLogViewItems.HighlitItem.ItemType) Then
            Exit Sub
        End If

        ' The estimated start time and the sequence index are passed along with the media item,
        ' which lets the player resolve it for that slot and seed any random choice the same way
        ' each time.
        Dim quickPlayParams = New QuickPlayParams(itemToPreview.MediaItem.DeepCopy, playMode.Value, MediaEngCoreShared.PlayMediaSourceEnum.Preview, PlayerOrderSettings.ItemTypesEnum.Empty) With {.ValidForDateTimeUtc = itemToPreview.EstimatedStartDateTimeUtc, .RandomGeneratorSeed = itemToPreview.SequenceIndex}

        If CurrentUser?.Preferences?.Players?.AutoStartPreviewedItems Then
            Await AppCallback.QuickPlayMediaItemAsync(Me, quickPlayParams, False)
        Else
            Await AppCallback.QuickCueMediaItemAsync(Me, quickPlayParams, False)
        End If

    End Sub

    ''' <summary>
    ''' Wrapper for user commands that discards the Boolean result of DeleteItemAsync.
    ''' </summary>
    Private Async Sub DeleteItemByUserAsync(ByVal item As QaeLogItemViewModel)
        Await DeleteItemAsync(item)
    End Sub

    ''' <summary>
    ''' Returns True when the requested deletion went ahead. It returns False when there is nothing
    ''' to delete, when the user declines a confirmation, or when a single delete fails.
    ''' </summary>
    Public Async Function DeleteItemAsync(ByVal item As QaeLogItemViewModel) As Task(Of Boolean)
        Dim delegateCommandCaller As PlayoutCoreShared.DelegateCommandCallerTypeEnum = PlayoutCoreShared.GetDelegateCommandCallerType(New StackTrace)

        Dim metricsData = New Dictionary(Of String, String) From {
                {"callerType", delegateCommandCaller.ToString},
                {"HasMultipleSelection", HasMultipleSelection.ToString} ' would it even be possible to have a menu selection on multipul items?
            }
        MetricsWatcher.TrackEvent("DeleteItem", metricsData, Nothing)

        ' Deleting counts as user activity, even if the user later cancels the confirmation.
        UpdateUserLastActive()

        ' The multi-selection path runs only when no specific item was passed in.
        If item Is Nothing And HasMultipleSelection Then
            ' The selection is checked as a whole for edit rights. A Nothing or empty list ends
            ' the command without asking the user anything.
            Dim items As List(Of LogItem) = IsSelectionFullyEditable("delete", False)

            If items Is Nothing OrElse items.Count = 0 Then
                Return False
            End If

            If MessageBox.Show(String.Format("Are you sure you want to delete all {0} items?", items.Count), ___BRGeneral.GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then Return False

            Using New WaitCursor
                ' All deletes run inside one bulk change that is closed when the Using block ends.
                ' The loop stops at the first delete that fails, so the remaining items are left
                ' in the log.
                Using bulkChangeManager As GaldeLio.MyriadDatabaseCore5.ILog.BulkChangeManager = _Log.GetBulkChangeManager

                    For Each selectedLogItem As LogItem In items
                        Dim deleted As Boolean = Await _Log.DeleteItemAsync(selectedLogItem.Reference, False, True, False)
                        If Not deleted Then
                            Exit For
                        End If
                    Next
                End Using


            End Using

            ' The log display is re-read once after the bulk change has ended, keeping the
            ' selection at the same index.
            Await ReadAndUpdateLogDisplayAsync(PreserveLogViewSelection.PreserveIndex, True, RestartNotificationEnum.Delayed, False)
            Return True
        End If

        ' With no usable item passed in, the highlighted row is deleted instead. A negative
        ' HighlitIndex means no row is highlighted.
        If item?.LogItem Is Nothing Then
            If (_VisibleLogViewItems Is Nothing OrElse _VisibleLogViewItems.HighlitIndex < 0) Then
                Return False
            End If

            item = _VisibleLogViewItems.Item(_VisibleLogViewItems.HighlitIndex)

            If item?.LogItem Is Nothing Then
                Return False
            End If
        End If

        Dim logItemType As LogItem = item.LogItem

        Select Case logItemType.ItemType
            ' Deleting an hour needs a local MyriadLog. It is refused in remote mode or for any
            ' other log type, and needs two confirmations because it cannot be undone.
            Case MyriadItemTypes.Hour
                If RemoteMode OrElse Not TypeOf _Log Is MyriadLog Then
                    MessageBox.Show("You cannot delete entire Hours when connected remotely", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Return False
                End If

                If MessageBox.Show(String.Format("Are you sure you want to permanently delete the hour {0} from the Log?", logItemType.SequenceBaseDateTimeUtc.ToLocalTime.ToString), ___BRGeneral.GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then Return False

                If MessageBox.Show(String.Format("Are you ABSOLUTELY sure you want to PERMANENTLY delete the hour {0} from the Log?" & vbLf & vbLf & "This CANNOT be undone!", logItemType.SequenceBaseDateTimeUtc.ToLocalTime.ToString), ___BRGeneral.GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then Return False

                Using New WaitCursor
                    ' The hour is found by its SequenceBaseDateTimeUtc and deleted with the Other
                    ' reason on behalf of the current user.
                    If Not Await CType(_Log, MyriadLog).DeleteHourAsync(logItemType.SequenceBaseDateTimeUtc, CurrentUser, DeleteHoursReasonEnum.Other, False) Then Return False
                End Using

            Case Else
                Using New WaitCursor
                    ' Any other item type is deleted by its reference, with the same flags the
                    ' bulk path uses.
                    If Not Await _Log.DeleteItemAsync(logItemType.Reference, False, True, False) Then Return False
                End Using
        End Select

        Return True

    End Function

#End Region

#End Region

End Class
