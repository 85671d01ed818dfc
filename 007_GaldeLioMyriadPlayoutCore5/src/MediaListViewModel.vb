' A view model that exposes a MediaList as an observable collection of MediaItemViewModel objects
' for a list control, and acts as a GongSolutions drag-drop target for it. DragOver only picks the
' effect to show, and Drop writes every change into the underlying list's Items: a move for an
' entry already in this list, a deep copy for Ctrl-drops and for anything dropped from outside.
' The MediaList's ListChangedEvent then updates Items to match and is passed on as
' MediaListChangedEvent. Outside data is turned into media items through
' DbCoreShared.GetMediaItemFromObject, and each new entry becomes a Hook entry when the item's
' hook has length and the list is in hook mode.
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GongSolutions.Wpf.DragDrop
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Runtime.ExceptionServices
Imports System.Windows
Imports DevComponents.WPF.Controls

''' <summary>
''' Mirrors MediaList.Items as MediaItemViewModel entries in the same order. Drops edit
''' _MediaList.Items, and in this class Items changes only in the constructor, in the
''' MediaList setter and in _MediaList_ListChangedEvent.
''' </summary>
Public Class MediaListViewModel
    Implements INotifyPropertyChanged
    Implements IDropTarget

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#Region "DropTargetPartial Members"
    ''' <summary>
    ''' Decides the cursor effect only; nothing is changed until Drop, and with no MediaList every
    ''' drag shows None.
    ''' </summary>
    Public Sub DragOver(dropInfo As IDropInfo) Implements IDropTarget.DragOver
        If dropInfo Is Nothing OrElse dropInfo.Data Is Nothing Then
            dropInfo.NotHandled = True
            Exit Sub
        End If
        With dropInfo
            .DropTargetAdorner = GongSolutions.Wpf.DragDrop.DropTargetAdorners.Insert
            If _MediaList Is Nothing Then
                .Effects = DragDropEffects.None
            Else
                ' A list of view models, such as a multi-selection dragged from another view, is
                ' always offered as a copy, even before each item is checked.
                Dim dragItems = TryCast(.Data, List(Of MediaItemViewModel))
                If dragItems IsNot Nothing AndAlso dragItems.Count > 0 Then
                    .Effects = DragDropEffects.Copy
                Else
                    If TypeOf .Data Is MediaItemViewModel Then
                        ' An entry that already belongs to this list is offered as a move.
                        If Items.Contains(.Data) Then
                            .Effects = DragDropEffects.Move
                            .NotHandled = True
                            Exit Sub
                        End If
                        ' Other view models are copyable only if they can be turned into a media
                        ' item.
                        If DbCoreShared.GetMediaItemFromObject(.Data) Is Nothing Then
                            .Effects = DragDropEffects.None
                        Else
                            .Effects = DragDropEffects.Copy
                        End If
                    Else
                        .Effects = If(DbCoreShared.GetMediaItemFromObject(.Data) Is Nothing, DragDropEffects.None, DragDropEffects.Copy)
                    End If
                End If
            End If
        End With
    End Sub
    Public Sub Drop(dropInfo As IDropInfo) Implements IDropTarget.Drop
        If dropInfo Is Nothing OrElse dropInfo.Data Is Nothing Then
            dropInfo.NotHandled = True
            Exit Sub
        End If

        With dropInfo
            If _MediaList Is Nothing Then
                .Effects = DragDropEffects.None
                .NotHandled = True
            Else
                If TypeOf .Data Is MediaItemViewModel AndAlso Items.Contains(.Data) Then
                    ' The comparison is for equality, so the copy branch runs only when ControlKey
                    ' is the only key state reported.
                    If .KeyStates = DragDropKeyStates.ControlKey Then
                        .NotHandled = False
                        .Effects = DragDropEffects.Copy
                        Dim insertAt As Integer = .InsertIndex
                        If .DragInfo.SourceIndex < insertAt Then insertAt -= 1
                        ' The deep copy keeps the new entry from sharing its media item with the
                        ' entry it was copied from.
                        Dim newItem = DirectCast(.Data, MediaItemViewModel).MediaItem.DeepCopy()
                        Dim listItemType As MediaListItem.ListItemTypeEnum = MediaListItem.ListItemTypeEnum.Full
                        ' Hook type needs both conditions; And evaluates both sides, unlike
                        ' AndAlso.
                        If newItem.Hook.HasLength And _MediaList.HookMode Then listItemType = MediaListItem.ListItemTypeEnum.Hook
                        _MediaList.Items.Insert(.InsertIndex, New MediaListItem(listItemType, newItem))
                    Else
                        .NotHandled = False
                        .Effects = DragDropEffects.Move
                        Dim insertAt As Integer = .InsertIndex
                        ' Removing the source first shifts later entries down by one, e.g.
                        ' dragging from index 2 to insert index 5 moves it to 4; IndexOf on Items
                        ' gives the list index because Items keeps the same order as the list.
                        If .DragInfo.SourceIndex < insertAt Then insertAt -= 1
                        _MediaList.Items.Move(Items.IndexOf(.Data), insertAt)
                    End If

                Else
                    Dim dragItems = TryCast(.Data, List(Of MediaItemViewModel))

                    If dragItems IsNot Nothing AndAlso dragItems.Count > 0 Then
                        ' Each item is inserted at the same index, so going through them
                        ' last-to-first keeps their order, e.g. A,B,C reversed to C,B,A and
                        ' inserted at 3 ends as A,B,C at 3,4,5; Reverse changes the dragged list
                        ' itself.
                        dragItems.Reverse()
                        For Each item In dragItems
                            ' Items that cannot be turned into a media item are skipped without
                            ' affecting the others.
                            Dim newMediaItem = DbCoreShared.GetMediaItemFromObject(item)
                            If newMediaItem IsNot Nothing Then
                                newMediaItem = newMediaItem.DeepCopy()
                                Dim listItemType As MediaListItem.ListItemTypeEnum = MediaListItem.ListItemTypeEnum.Full
                                If newMediaItem.Hook.HasLength And _MediaList.HookMode Then listItemType = MediaListItem.ListItemTypeEnum.Hook
                                _MediaList.Items.Insert(.InsertIndex, New MediaListItem(listItemType, newMediaItem))
                            End If
                        Next
                    Else
                        Dim newItem = DbCoreShared.GetMediaItemFromObject(.Data)
                        ' Data that cannot become a media item is refused without any change to
                        ' the list.
                        If newItem Is Nothing Then .Effects = DragDropEffects.None : Exit Sub
                        'NOTE: in this scenario.Data may come from another library and we need to do a copy here. So long as _every_ time we drop an item, the INSERT source is a ViewModel this is preferable,
                        '      otherwise we could drop a ClipItem's MediaItem> in which case we would mot want a copy.
                        newItem = newItem.DeepCopy()
                        Dim listItemType As MediaListItem.ListItemTypeEnum = MediaListItem.ListItemTypeEnum.Full
                        If newItem.Hook.HasLength And _MediaList.HookMode Then listItemType = MediaListItem.ListItemTypeEnum.Hook
                        _MediaList.Items.Insert(.InsertIndex, New MediaListItem(listItemType, newItem))
                    End If
                End If
            End If
        End With
    End Sub
#End Region

    ''' <summary>
    ''' WithEvents moves the ListChangedEvent handler to whichever list this field holds, including
    ''' when the constructor assigns it.
    ''' </summary>
    Private WithEvents _MediaList As MediaList
    Public Property MediaList As MediaList
        Get
            Return _MediaList
        End Get
        Set(value As MediaList)
            ' A new list rebuilds Items from scratch; setting Nothing clears Items and still
            ' raises PropertyChanged.
            If _MediaList Is Nothing OrElse Not _MediaList.Equals(value) Then
                _MediaList = value
                Items.Clear()
                If value IsNot Nothing Then
                    For Each item As MediaListItem In value.Items
                        Items.Add(New MediaItemViewModel(item.MediaItem, True))
                    Next
                End If
                NotifyPropertyChanged("MediaList")
            End If
        End Set
    End Property

    Public Event MediaListChangedEvent(mediaList As MediaList, e As NotifyCollectionChangedEventArgs)
    ''' <summary>
    ''' Keeps Items in step with the list, one case per collection action, so Drop can edit only the
    ''' model.
    ''' </summary>
    Private Sub _MediaList_ListChangedEvent(sender As MediaList, e As NotifyCollectionChangedEventArgs) Handles _MediaList.ListChangedEvent
        Select Case e.Action
            Case NotifyCollectionChangedAction.Add
                For Each item As MediaListItem In e.NewItems
                    ' Every new item is inserted at the one NewStartingIndex.
                    Items.Insert(e.NewStartingIndex, New MediaItemViewModel(item.MediaItem, True))
                Next
            Case NotifyCollectionChangedAction.Move
                Items.Move(e.OldStartingIndex, e.NewStartingIndex)
            Case NotifyCollectionChangedAction.Remove
                Items.RemoveAt(e.OldStartingIndex)
            Case NotifyCollectionChangedAction.Replace
                ' Replace keeps the existing view model and only swaps its media item, so bindings
                ' to that row stay in place.
                Items(e.NewStartingIndex).MediaItem = CType(e.NewItems(0), MediaListItem).MediaItem
            Case NotifyCollectionChangedAction.Reset
                ' Reset only empties Items; it is not refilled from the list here.
                Items.Clear()
        End Select

        ' Raised after Items has been updated, so subscribers see the mirror already in step with
        ' the list.
        RaiseEvent MediaListChangedEvent(sender, e)
    End Sub

    ''' <summary>
    ''' The collection instance never changes, only its contents, so bindings to Items stay valid
    ''' when the list is replaced.
    ''' </summary>
    Private ReadOnly _Items As New ObservableCollection(Of MediaItemViewModel)
    Public ReadOnly Property Items As ObservableCollection(Of MediaItemViewModel)
        Get
            Return _Items
        End Get
    End Property

    ''' <summary>
    ''' Private, so outside code must supply a MediaList.
    ''' </summary>
    Private Sub New()

    End Sub
    ''' <summary>
    ''' Assigns the field directly, so no PropertyChanged is raised here, while the WithEvents
    ''' handler is still attached to the list.
    ''' </summary>
    Public Sub New(ByVal mediaList As MediaList)
        _MediaList = mediaList
        For Each item As MediaListItem In Me.MediaList.Items
            Items.Add(New MediaItemViewModel(item.MediaItem, True))
        Next
    End Sub
End Class
