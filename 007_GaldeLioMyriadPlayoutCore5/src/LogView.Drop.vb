' Handles items dropped onto the log view. Each drop either deletes a log item or inserts or moves
' items in the log. The single Drop handler tests the dropped data in a fixed order: the trash can
' target first, then an existing log item to move or copy, a list of media items, a news
' favourite, and finally a single media item. The first type that matches does its work and exits.
' Every insert asks `_Log` for a sequence before or after the target row, and treats a
' SequenceBase of 0 as "no slot available". Successful writes set the drag effect to Copy or Move,
' and some paths refresh the display.
Imports GongSolutions.Wpf.DragDrop
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.DbCoreShared
Imports GaldeLio.MyriadDatabaseCore5.MyriadDatabaseBasic
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadDatabaseCore5.MyriadDatabaseConnection
Imports System.Management
Imports GaldeLio.HardwareServiceCore5.PlayoutDeviceListCollectionShared
Imports GaldeLio.MyriadCore5
Imports System.Web
Imports System.Windows.Markup
Imports GaldeLio.MyriadDatabaseCore5.Ui
Imports ___BRGeneral.GaldeLio.Licensing5.WPF

Partial Public Class LogView
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' It is an Async Sub because it implements the library's drop callback. Callers therefore
    ''' cannot await it, and everything after an Await runs later on the UI thread. Scrolling is
    ''' cleared and user activity is stamped before the data is checked, so even rejected drops
    ''' count as activity.
    ''' </summary>
    Public Async Sub Drop(dropInfo As IDropInfo) Implements IDropTarget.Drop
        ClearLogScrolling()
        UpdateUserLastActive()
        If dropInfo?.Data Is Nothing Then
            dropInfo.NotHandled = True
            Exit Sub
        End If
        Dim myDropInfo = dropInfo
        ' The trash can is matched by reference against the visual element under the cursor. Only
        ' log rows can be deleted there; any other payload exits without setting an effect.
        If myDropInfo.VisualTargetItem Is TrashCanButton Then
            Dim qae = TryCast(myDropInfo.Data, QaeLogItemViewModel)
            If qae?.LogItem Is Nothing Then
                Exit Sub
            End If
            Dim trashedLogItem As LogItem = qae.LogItem
            If Not CanDeleteItem(qae) Then
                MessageBox.Show("You do not have the correct permissions to remove this item from the Log!", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
                Exit Sub
            End If

            ' LastTrashedLogItem is captured before the await but assigned only if the delete
            ' reports success. A failed delete leaves the previous trashed item in place.
            If Await DeleteItemAsync(qae) Then
                LastTrashedLogItem = trashedLogItem
            End If
        Else
            Dim myInsertSequence As LogItemSequence

            ' Every non-trash path needs a log row under the cursor, because its sequence and
            ' estimated times anchor the insert. Dropping onto empty space is reported as not
            ' handled.
            Dim myQaeData = TryCast(myDropInfo.TargetItem, QaeLogItemViewModel)
            If myQaeData?.LogItem Is Nothing Then
                myDropInfo.NotHandled = True
                Exit Sub
            End If
            myInsertSequence = myQaeData.LogItem.ItemSequence

            ' VB evaluates the comparison before the bitwise And. The test is therefore (position
            ' has BeforeTargetItem) and (SequenceIndex is 0). Take a drop before index 0 of the
            ' row whose SequenceBase maps to 14:00. The edit-permission check is then made for
            ' 13:00, one hour earlier.
            Dim myInsertDate = LogItemSequence.GetUtcDateTimeFromSequenceBase(myInsertSequence.SequenceBase)
            If myDropInfo.InsertPosition And RelativeInsertPosition.BeforeTargetItem And myInsertSequence.SequenceIndex = 0 Then
                myInsertDate = myInsertDate.AddHours(-1)
            End If
            ' Any hour result other than NoChangesNeeded aborts quietly. The effect is left unset,
            ' so nothing is inserted.
            If PlayoutCoreShared.CanEditHourResult(_Log, myInsertDate, False) <> PlayoutCoreShared.CanEditHourResultEnum.NoChangesNeeded Then
                Exit Sub
            End If

            ' If the user, permissions or log section is missing, this falls back to False. The
            ' flag is passed to every sequence lookup and write below, except the bound-item
            ' placement, which always passes False.
            Dim myCanEdit As Boolean = If(CurrentUser?.MyriadPermissions?.Log?.CanMassEditLog, False)

            Dim myLogItem = GetLogItemFromObject(myDropInfo.Data)
            If myLogItem IsNot Nothing Then
                'There is no point in moving an item onto itself
                If myLogItem.Reference = myQaeData.LogItem.Reference Then
                    myDropInfo.Effects = DragDropEffects.None
                    Exit Sub
                End If

                ' Holding Ctrl copies the item instead of moving it. The copy goes to the target's
                ' own sequence, whatever the before/after position.
                If (myDropInfo.KeyStates And DragDropKeyStates.ControlKey) = DragDropKeyStates.ControlKey Then
                    Using New WaitCursor
                        If _Log.CopyItem(myLogItem.Reference, myQaeData.LogItem.ItemSequence, myCanEdit, False) Then
                            myDropInfo.Effects = DragDropEffects.Copy
                        Else
                            myDropInfo.Effects = DragDropEffects.None
                        End If
                    End Using
                    Exit Sub
                End If

                Using New WaitCursor
                    ' By default the moved item takes the target's sequence, which places it
                    ' before the target. An After position asks the log for the next free sequence
                    ' instead. MoveLogItem returns the resulting sequence, and a base of 0 there
                    ' means the move failed.
                    myInsertSequence = myQaeData.LogItem.ItemSequence
                    If myDropInfo.InsertPosition And RelativeInsertPosition.AfterTargetItem Then
                        myInsertSequence = _Log.GetInsertSequenceAfter(myQaeData.LogItem.ItemSequence, myCanEdit, False)
                    End If
                    If myInsertSequence.SequenceBase = 0 Then
                        myDropInfo.Effects = DragDropEffects.None
                    ElseIf _Log.MoveLogItem(myLogItem.ItemSequence, myInsertSequence, myCanEdit, False).SequenceBase > 0 Then
                        myDropInfo.Effects = DragDropEffects.Move
                    Else
                        myDropInfo.Effects = DragDropEffects.None
                    End If
                End Using
                Exit Sub
            End If

            Dim myDropList = TryCast(myDropInfo.Data, List(Of MediaItemViewModel))
            If myDropList IsNot Nothing AndAlso myDropList.Count > 0 Then
                Dim myDropCount = myDropList.Count
                ' Lists over 20 items are refused outright, with a warning. Nothing is inserted.
                If myDropCount > 20 Then
                    MessageBox.Show("You cannot drop more than 20 items at a time into the Log", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
                    myDropInfo.Effects = DragDropEffects.None
                    Exit Sub
                End If

                Using New WaitCursor
                    ' The effect starts at None and becomes Copy once any write succeeds. A partly
                    ' failed batch still reports Copy.
                    myDropInfo.Effects = DragDropEffects.None
                    ' myNextSequence is the chain anchor. It moves to each newly written item, so
                    ' later items land after the previous successful one and keep the list order.
                    Dim myNextSequence As LogItemSequence = myQaeData.LogItem.ItemSequence

                    Using BulkChangeManager = _Log.GetBulkChangeManager
                        For Each myDropItem In myDropList
                            Dim myMediaItem = GetMediaItemFromObject(myDropItem)
                            If myMediaItem IsNot Nothing Then
                                Dim myNewLogItem = _Log.GetNewLogItemFromMediaItem(myMediaItem)
                                ' VB groups this as (position has AfterTargetItem) Or (index > 0).
                                ' For a Before drop of items A, B and C: A goes before the target,
                                ' B after A, and C after B. Their estimated starts all take the
                                ' target's start. After a drop, each item's estimated start is the
                                ' target's end.
                                If myDropInfo.InsertPosition And RelativeInsertPosition.AfterTargetItem Or myDropList.IndexOf(myDropItem) > 0 Then
                                    myInsertSequence = _Log.GetInsertSequenceAfter(myNextSequence, myCanEdit, False)
                                    If myDropInfo.InsertPosition And RelativeInsertPosition.AfterTargetItem Then
                                        myNewLogItem.EstimatedStartDateTimeUtc = myQaeData.LogItem.EstimatedEndUtc
                                    Else
                                        myNewLogItem.EstimatedStartDateTimeUtc = myQaeData.LogItem.EstimatedStartDateTimeUtc
                                    End If
                                Else
                                    myInsertSequence = _Log.GetInsertSequenceBefore(myNextSequence, myCanEdit, False)
                                    myNewLogItem.EstimatedStartDateTimeUtc = myQaeData.LogItem.EstimatedStartDateTimeUtc
                                End If
                                ' Exit Sub inside the Using blocks still disposes the bulk change
                                ' manager and the wait cursor. Items written earlier in this loop
                                ' stay in the log.
                                If myInsertSequence.SequenceBase = 0 Then
                                    myDropInfo.Effects = DragDropEffects.None
                                    Exit Sub
                                End If
                                myNewLogItem.ItemSequence = myInsertSequence
                                If _Log.WriteNewItem(myNewLogItem, False) Then
                                    myDropInfo.Effects = DragDropEffects.Copy
                                    myNextSequence = myNewLogItem.ItemSequence
                                End If
                            End If
                        Next
                    End Using

                    ' This list path refreshes only in RemoteMode. The news and single-media paths
                    ' refresh after every successful write.
                    If RemoteMode Then
                        Await RefreshDisplayAsync()
                    End If
                End Using
                Exit Sub
            End If

            Dim myFavouriteItem = TryCast(myDropInfo.Data, FavouriteItemViewModel)
            ' Favourites of any other set type fall through to the single media item path below.
            If myFavouriteItem IsNot Nothing AndAlso myFavouriteItem.SetType = FavouritesTypeEnum.News Then
                Using New WaitCursor
                    Dim myNewLogItem As New LogItem With {.ItemType = MyriadItemTypes.News}
                    ' The news item's length is taken from where the favourite media's extro
                    ' starts, not from its full duration.
                    myNewLogItem.ActualLength = myFavouriteItem.MediaItem.Extro.Start
                    myNewLogItem.ItemTitle = myFavouriteItem.ItemTitle
                    ' A sweeper always chains as CaptionSweep. Other stories follow the station's
                    ' NewItemsStopAtEnd setting: EndOfStory when it is set, Story otherwise.
                    If myFavouriteItem.IsSweeper Then
                        myNewLogItem.ChainType = LogItemChainTypeEnum.CaptionSweep
                    Else
                        If _Log.StationSettings.LogEditing.NewItemsStopAtEnd Then
                            myNewLogItem.ChainType = LogItemChainTypeEnum.EndOfStory
                        Else
                            myNewLogItem.ChainType = LogItemChainTypeEnum.Story
                        End If
                    End If
                    myNewLogItem.ItemStatus = LogItemStatusEnum.NewsEditing
                    ' The favourite's reference is stored in the item's information, and the item
                    ' is marked NewsEditing.
                    myNewLogItem.Information(InformationEnum.ItemReference) = myFavouriteItem.ItemReference
                    If myDropInfo.InsertPosition And RelativeInsertPosition.AfterTargetItem Then
                        myInsertSequence = _Log.GetInsertSequenceAfter(myQaeData.LogItem.ItemSequence, myCanEdit, False)
                        myNewLogItem.EstimatedStartDateTimeUtc = myQaeData.LogItem.EstimatedEndUtc
                    Else
                        myInsertSequence = _Log.GetInsertSequenceBefore(myQaeData.LogItem.ItemSequence, myCanEdit, False)
                        myNewLogItem.EstimatedStartDateTimeUtc = myQaeData.LogItem.EstimatedStartDateTimeUtc
                    End If
                    If myInsertSequence.SequenceBase = 0 Then
                        myDropInfo.Effects = DragDropEffects.None
                        Exit Sub
                    End If

                    myNewLogItem.ItemSequence = myInsertSequence

                    If _Log.WriteNewItem(myNewLogItem, False) Then
                        myDropInfo.Effects = DragDropEffects.Copy
                        Await RefreshDisplayAsync()
                    Else
                        myDropInfo.Effects = DragDropEffects.None
                    End If
                End Using
                Exit Sub
            End If

            Dim myDropMediaItem = GetMediaItemFromObject(myDropInfo.Data)
            If myDropMediaItem IsNot Nothing Then
                ' Items with a database id are re-read from the database, asking for bound media
                ' info. This picks up the latest data and binding. If the read returns Nothing,
                ' the dragged copy is used as is.
                If myDropMediaItem.MediaId > 0 Then
                    Dim myLatestMediaItem = _MyriadDatabaseBasic.MediaBasic.ReadItem(myDropMediaItem.MediaId, AttributesStationId, MediaItem.AdditionalInfoEnum.BoundMediaId, True, False)
                    If myLatestMediaItem IsNot Nothing Then
                        myDropMediaItem = myLatestMediaItem
                    End If
                End If

                Using New WaitCursor
                    Dim myBoundLogItem As LogItem = Nothing

                    ' A bound item is prepared only when the media names a bound media id and a
                    ' position other than None. If that media cannot be read, only the main item
                    ' is written.
                    If myDropMediaItem.BoundItemMediaId <> 0 AndAlso myDropMediaItem.BoundItemPosition <> MediaItem.BoundItemPositionEnum.None Then
                        Dim myBoundMediaItem = _MyriadDatabaseBasic.MediaBasic.ReadItem(myDropMediaItem.BoundItemMediaId, True)
                        If myBoundMediaItem IsNot Nothing Then
                            myBoundLogItem = _Log.GetNewLogItemFromMediaItem(myBoundMediaItem)
                        End If
                    End If

                    Dim myNewLogItem As LogItem
                    myNewLogItem = _Log.GetNewLogItemFromMediaItem(myDropMediaItem)
                    If myDropInfo.InsertPosition And RelativeInsertPosition.AfterTargetItem Then
                        myInsertSequence = _Log.GetInsertSequenceAfter(myQaeData.LogItem.ItemSequence, myCanEdit, False)
                        myNewLogItem.EstimatedStartDateTimeUtc = myQaeData.LogItem.EstimatedEndUtc
                    Else
                        myInsertSequence = _Log.GetInsertSequenceBefore(myQaeData.LogItem.ItemSequence, myCanEdit, False)
                        myNewLogItem.EstimatedStartDateTimeUtc = myQaeData.LogItem.EstimatedStartDateTimeUtc
                    End If
                    If myInsertSequence.SequenceBase = 0 Then
                        myDropInfo.Effects = DragDropEffects.None
                        Exit Sub
                    End If
                    myNewLogItem.ItemSequence = myInsertSequence
                    If _Log.WriteNewItem(myNewLogItem, False) Then
                        myDropInfo.Effects = DragDropEffects.Copy
                        ' The bound item is written only after the main item succeeds. It shares
                        ' the main item's estimated start and sits directly before or after it, as
                        ' BoundItemPosition says. Its own write result does not change the
                        ' reported effect.
                        If myBoundLogItem IsNot Nothing Then
                            myBoundLogItem.EstimatedStartDateTimeUtc = myNewLogItem.EstimatedStartDateTimeUtc
                            Select Case myDropMediaItem.BoundItemPosition
                                Case MediaItem.BoundItemPositionEnum.AtBeginning
                                    myBoundLogItem.ItemSequence = _Log.GetInsertSequenceBefore(myNewLogItem.ItemSequence, False, False)
                                Case MediaItem.BoundItemPositionEnum.AtEnd
                                    myBoundLogItem.ItemSequence = _Log.GetInsertSequenceAfter(myNewLogItem.ItemSequence, False, False)
                            End Select
                            ' A zero SequenceBase means no slot was found next to the new item, so
                            ' the bound item is skipped.
                            If myBoundLogItem.ItemSequence.SequenceBase > 0 Then
                                _Log.WriteNewItem(myBoundLogItem, False)
                            End If
                        End If
                        Await RefreshDisplayAsync()
                    Else
                        myDropInfo.Effects = DragDropEffects.None
                    End If
                End Using
                Exit Sub
            End If

        End If

    End Sub

End Class
