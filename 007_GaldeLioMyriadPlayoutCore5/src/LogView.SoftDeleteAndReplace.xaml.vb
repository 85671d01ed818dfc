' Toggles the soft-deleted state of log items and swaps a media log item for one picked from the
' library. SoftDeleteRestoreItemAsync works either on a multiple selection, through one bulk
' change manager, or on a single item, falling back to the highlighted row. ReplaceItemAsync
' re-reads the item from the log and opens a library browser preset from the old media. It refills
' the item from the chosen media, keeps the old attributes that the new media also has, and writes
' it back. It then updates the view model and the cached sequence list under
' _CurrentSequenceLogDisplayItemsLock.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5.MediaEngCoreShared
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.DbCoreShared
Imports WriteableBitmapEx
Imports GaldeLio.MyriadMediaEngineCore5
Imports Microsoft.VisualBasic.Strings
Imports System.IO.Ports
Imports Microsoft.AspNet.SignalR.Client
Imports System.Device.Location
Imports Xceed.Wpf.DataGrid
Imports GongSolutions.Wpf

Partial Public Class LogView
    Inherits System.Windows.Controls.UserControl
    Implements System.ComponentModel.INotifyPropertyChanged
    Implements GongSolutions.Wpf.DragDrop.IDragSource
    Implements GongSolutions.Wpf.DragDrop.IDropTarget
    Implements IViewTileSmartInfoSource
    Implements IViewTileDatabase
    Implements IViewTileDatabaseBasic
    Implements IViewTileStation
    Implements IViewTilePlayout
    Implements IViewTileEngine
    Implements IViewTileQae
    Implements IViewTileHardware
    Implements IViewTileScheduledLog
    Implements IViewTileNotification
    Implements IViewTilePreferences
    Implements IJogable

#Region "Public Functions"

    ''' <summary>
    ''' Async Sub entry point for user actions; callers cannot await it, so code that needs
    ''' completion should call SoftDeleteRestoreItemAsync directly.
    ''' </summary>
    Public Async Sub SoftDeleteRestoreItemByUserAsync(ByVal item As QaeLogItemViewModel)

        Await SoftDeleteRestoreItemAsync(item)

    End Sub

    Public Async Function SoftDeleteRestoreItemAsync(ByVal item As QaeLogItemViewModel) As Task

        MetricsWatcher.TrackEvent("SoftDeleteRestoreItem", New Dictionary(Of String, String) From {{"callerType", GetDelegateCommandCallerType(New StackTrace()).ToString()}, {"HasMultipleSelection", HasMultipleSelection.ToString()}}, Nothing)
        UpdateUserLastActive()

        ' With no explicit item and a multiple selection, the whole selection is handled in bulk
        ' and the single-item path below is skipped.
        If item Is Nothing And HasMultipleSelection Then

            Dim editableLogItems = IsSelectionFullyEditable("delete", False)
            If editableLogItems Is Nothing OrElse editableLogItems.Count = 0 Then Exit Function

            Using wc = New WaitCursor
                Using bcm = _Log.GetBulkChangeManager
                    ' The first item's state picks the direction for the whole batch: for a
                    ' selection of [deleted, live, deleted], items 1 and 3 are restored and item 2
                    ' is left untouched.
                    Dim doRestore = (editableLogItems.FirstOrDefault.ItemStatus And LogItemStatusEnum.SoftDeleted) <> 0
                    For Each itm In editableLogItems
                        If doRestore Then
                            If (itm.ItemStatus And LogItemStatusEnum.SoftDeleted) <> 0 Then
                                ' On the first failed call the loop stops; items already changed
                                ' keep their new state, and leaving the Using blocks disposes the
                                ' bulk manager and wait cursor.
                                If Await _Log.RestoreItemAsync(itm.Reference, False) Then
                                    itm.ItemStatus = itm.ItemStatus And Not CInt(LogItemStatusEnum.SoftDeleted)
                                Else
                                    'Abort if any error
                                    Exit Function
                                End If
                            End If
                        Else
                            If (itm.ItemStatus And LogItemStatusEnum.SoftDeleted) = 0 Then
                                If Await _Log.DeleteItemAsync(itm.Reference, True, False, False) Then
                                    itm.ItemStatus = itm.ItemStatus Or LogItemStatusEnum.SoftDeleted
                                Else
                                    'Abort if any error
                                    Exit Function
                                End If
                            End If
                        End If
                    Next
                End Using
                ' Leaves before the single-item path, so _LastSelectedItemSequence is not cleared
                ' after a bulk change.
                Exit Function
            End Using

        ElseIf item Is Nothing Then

            ' A HighlitIndex below zero means no row is highlighted, so there is nothing to act
            ' on.
            If _VisibleLogViewItems Is Nothing OrElse _VisibleLogViewItems.HighlitIndex < 0 Then Exit Function

            item = _VisibleLogViewItems(_VisibleLogViewItems.HighlitIndex)

        End If

        ' Applies to both an explicit item and the highlighted fallback; CanSoftDeleteItem decides
        ' whether the toggle is allowed.
        If item Is Nothing OrElse item.LogItem Is Nothing OrElse Not CanSoftDeleteItem(item) Then Exit Function

        Dim itmSelected = item.LogItem

        Using wc = New WaitCursor

            ' A nonzero SoftDeleted bit converts to True, so an already soft-deleted item is
            ' restored and any other item is soft-deleted.
            If (itmSelected.ItemStatus And LogItemStatusEnum.SoftDeleted) Then

                If Await _Log.RestoreItemAsync(itmSelected.Reference, False) Then

                    itmSelected.ItemStatus = itmSelected.ItemStatus And Not CInt(LogItemStatusEnum.SoftDeleted)

                    ' In remote mode the display is re-read from the log, preserving the selected
                    ' index, with a delayed restart notification.
                    If RemoteMode Then

                        Await ReadAndUpdateLogDisplayAsync(PreserveLogViewSelection.PreserveIndex, True, RestartNotificationEnum.Delayed, False)

                    End If

                Else

                    Exit Function

                End If

            Else

                If Await _Log.DeleteItemAsync(itmSelected.Reference, True, False, False) Then

                    itmSelected.ItemStatus = itmSelected.ItemStatus Or LogItemStatusEnum.SoftDeleted

                    If RemoteMode Then

                        Await ReadAndUpdateLogDisplayAsync(PreserveLogViewSelection.PreserveIndex, True, RestartNotificationEnum.Delayed, False)

                    End If

                Else

                    Exit Function

                End If

            End If

        End Using

        ' Cleared so the cached last-selected sequence is worked out again after the item's status
        ' changed.
        _LastSelectedItemSequence = Nothing

    End Function

#End Region


    ''' <summary>
    ''' Async Sub used as a command handler; with no item it falls back to the highlighted row.
    ''' </summary>
    Private Async Sub ReplaceItemAsync(ByVal itemVm As QaeLogItemViewModel)

        If itemVm Is Nothing Then
            If _VisibleLogViewItems Is Nothing Then Exit Sub
            itemVm = _VisibleLogViewItems.HighlitItem
        End If

        If itemVm Is Nothing Then Exit Sub

        MetricsWatcher.TrackEvent("ReplaceItem", New Dictionary(Of String, String) From {{"callerType", GetDelegateCommandCallerType(New StackTrace()).ToString()}, {"itemType", itemVm.LogItem.ItemType.ToString()}}, Nothing)

        If _MyriadDatabaseBasic Is Nothing Then Exit Sub

        Dim itmToReplace = itemVm.LogItem
        ' Only Myriad media item types can be replaced from the library.
        If Not IsMyriadTypeMediaItem(itmToReplace.ItemType) Then Exit Sub

        ' The replacement starts from a fresh copy read from the log, with its media item loaded,
        ' rather than from the displayed copy.
        Dim liNew = _Log.ReadItem(itmToReplace.Reference, LogItem.AdditionalInfoEnum.MediaItem)
        If liNew Is Nothing Then Exit Sub

        liNew.ParentSectionHourMode = itmToReplace.ParentSectionHourMode
        itmToReplace = Nothing

        ' liOld and liNew refer to the same object, so the attribute edits below apply to the item
        ' that is written back.
        Dim liOld = liNew

        Dim bi = New PlayoutCoreShared.BrowseForLibraryItemParams(itemVm.LogItem) With {
            .StationId = StationId,
            .LogItemDateTimeLocal = liNew.EstimatedStartDateTimeUtc.ToLocalTime,
            .UseOrderByMostRested = True,
            .LibraryTilePreferences = LogTilePreferences?.LibraryViewPreferences
        }
        With bi
            .MyriadItemType = liOld.ItemType
            ' The browser's default topic comes from the old media's first topic attribute, or
            ' else from Information(2) when no media item was loaded.
            If liOld.MediaItem IsNot Nothing Then
                Dim mediaItemOld = liOld.MediaItem
                .RequiredContentType = mediaItemOld.ContentType
                Dim attrTopicId = mediaItemOld.GetFirstAttribute(_AttributesStationId, AttributeTypeInfo.AttributesTypeEnum.Topic)
                If attrTopicId <> 0 Then
                    .DefaultSelectedAttribute = New StationAttribute(_AttributesStationId, mediaItemOld.ItemType, AttributeTypeInfo.AttributesTypeEnum.Topic, attrTopicId, "")
                End If
                mediaItemOld = Nothing
            Else
                If liOld.Information(2) > 0 Then
                    .DefaultSelectedAttribute = New StationAttribute(_AttributesStationId, liOld.ItemType, AttributeTypeInfo.AttributesTypeEnum.Topic, liOld.Information(2), "")
                End If
            End If
        End With

        ' Nothing means no library item was chosen, and the log item stays unchanged.
        Dim media = Await PlayoutCoreShared.BrowseForLibraryItemAsync(Me, MyriadDatabaseBasic, CurrentUser, MediaEngine, Qae, AppCallback, StationRecentInfo, bi)
        If media Is Nothing Then Exit Sub

        Using wc = New WaitCursor

            ' Information(2) to (5) hold the four attribute types; they are saved and blanked so
            ' that only values set by the fill or restored below remain.
            Dim orgAttrs(6) As Integer
            With liOld
                For attrType = 1 To 4
                    orgAttrs(1 + attrType) = CInt(.Information(1 + attrType))
                    .Information(1 + attrType) = 0
                    .InformationString(1 + attrType) = ""
                Next
            End With

            ' Sweepers are filled with no chain handling, while other media use ReplaceSingle; a
            ' failed fill abandons the replace before anything is written.
            If Not MyriadLog.FillLogItemFromMediaItem(liNew, media, media.ItemType, If(media.IsSweeper, MyriadLog.FillLogItemChainTypeEnum.None, MyriadLog.FillLogItemChainTypeEnum.ReplaceSingle), _MyriadDatabaseBasic, StationId, AttributesStationId) Then Exit Sub

            With liOld
                For attrType = 1 To 4
                    Dim idx = 1 + attrType
                    ' For example, with attrType 3 (idx 4) and a saved value of 17, 17 and its
                    ' description are put back only if the new media also has attribute 17 of type
                    ' 3; otherwise the slot stays 0.
                    If orgAttrs(idx) Then
                        If media.HasAttribute(AttributesStationId, attrType, orgAttrs(idx)) Then
                            .Information(idx) = orgAttrs(idx)
                            If .Information(idx) Then
                                Dim attrNew = _MyriadDatabaseBasic.GetStationAttribute(AttributesStationId, .ItemType, attrType, .Information(idx))
                                If attrNew IsNot Nothing Then
                                    .InformationString(idx) = attrNew.Description
                                End If
                            End If
                        End If
                    End If
                Next
                ' Volume points are dropped along with the previous media, and the edit is stamped
                ' as a replace made from this location.
                .VolumePoints.Clear()
                .LastMajorEditAction = LogItem.LastMajorEditActionEnum.ReplaceItem
                If SharedSettings IsNot Nothing Then .LastEditLocationId = SharedSettings.LocationId
            End With

            ' If the write fails, the view model keeps its old log item.
            If Not _Log.WriteItem(liOld, False) Then Exit Sub
            itemVm.LogItem = liOld

            SetLogItemViewModelFromDatabase(itemVm, _MyriadDatabaseBasic, _AttributesStationId)

            ' The shared sequence list is guarded by its lock; the cached entry with the same
            ' reference is swapped for the rewritten item.
            SyncLock _CurrentSequenceLogDisplayItemsLock
                Dim idx = _CurrentSequenceLogDisplayItems.IndexOfReference(liOld.Reference)
                If idx >= 0 Then _CurrentSequenceLogDisplayItems(idx) = liOld
            End SyncLock

            _LastSelectedItemSequence = Nothing
            ' Clearing the cached sequence and raising the highlight change make dependent views
            ' pick up the new item before the display refreshes.
            _VisibleLogViewItems?.TriggerHighlitItemChanged()
            Await RefreshDisplayAsync()

        End Using

    End Sub


End Class
