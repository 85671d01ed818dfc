Imports System.Collections
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports System.Windows.Data
Imports GaldeLio.MyriadPlayoutCore5

''' <summary>
''' The favourite sets of one kind for a station: the set files in the kind's folder (Items, one
''' FavouritesSetListItem each), the view the set pane shows of them (CollectionView), and the set
''' open now (CurrentSet). Items may be changed from a worker thread: the list synchronises
''' bindings to it.
''' </summary>
Public Class FavouriteSetList
    Implements IEnumerable(Of FavouritesSetListItem), INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private ReadOnly _Lock As New Object

    Public Sub New(setType As DbCoreShared.FavouritesTypeEnum, stationId As Integer, folder As Uri)
        _SetType = setType
        _StationId = stationId
        _Folder = folder
        BindingOperations.EnableCollectionSynchronization(_Items, _Lock)
        BindingOperations.EnableCollectionSynchronization(Me, _Lock)
    End Sub

    Private Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#Region "Properties"

    Private _SetType As DbCoreShared.FavouritesTypeEnum
    Public ReadOnly Property SetType As DbCoreShared.FavouritesTypeEnum
        Get
            Return _SetType
        End Get
    End Property

    Private _StationId As Integer
    Public ReadOnly Property StationId As Integer
        Get
            Return _StationId
        End Get
    End Property

    Private _Folder As Uri
    ''' <summary>The folder of the set files.</summary>
    Public ReadOnly Property Folder As Uri
        Get
            Return _Folder
        End Get
    End Property

    ''' <summary>The folder as a local path ("" when there is none).</summary>
    Public ReadOnly Property FolderPath As String
        Get
            Return If(_Folder Is Nothing, "", If(_Folder.IsAbsoluteUri, _Folder.LocalPath, _Folder.OriginalString))
        End Get
    End Property

    ''' <summary>Network sets are read only; the others can be added to and changed.</summary>
    Public ReadOnly Property IsEditable As Boolean
        Get
            Return _SetType <> DbCoreShared.FavouritesTypeEnum.Network
        End Get
    End Property

    Private ReadOnly _Items As New ObservableCollection(Of FavouritesSetListItem)
    ''' <summary>The sets, in file name order.</summary>
    Public ReadOnly Property Items As ObservableCollection(Of FavouritesSetListItem)
        Get
            Return _Items
        End Get
    End Property

    Private _CollectionView As FavouriteSetCollectionView
    ''' <summary>
    ''' The view the set pane shows (made on first use, on the thread that shows it); an editable
    ''' list's view ends with a placeholder for a new set.
    ''' </summary>
    Public ReadOnly Property CollectionView As FavouriteSetCollectionView
        Get
            If _CollectionView Is Nothing Then _CollectionView = New FavouriteSetCollectionView(Me)
            Return _CollectionView
        End Get
    End Property

    Private _CurrentSet As FavouritesSet
    ''' <summary>The set open now, or Nothing.</summary>
    Public Property CurrentSet As FavouritesSet
        Get
            Return _CurrentSet
        End Get
        Set(value As FavouritesSet)
            If _CurrentSet IsNot value Then
                _CurrentSet = value
                NotifyPropertyChanged(NameOf(CurrentSet))
            End If
        End Set
    End Property

#End Region

#Region "Sets"

    ''' <summary>The list's item for a set file, or Nothing.</summary>
    Public Function FindItem(filename As String) As FavouritesSetListItem
        If String.IsNullOrEmpty(filename) Then Return Nothing
        Dim full As String = NormalisePath(filename)
        SyncLock _Lock
            Return _Items.FirstOrDefault(Function(i) String.Equals(NormalisePath(i.Filename), full, StringComparison.OrdinalIgnoreCase))
        End SyncLock
    End Function

    ''' <summary>Opens the item's set as the current set.</summary>
    Public Sub SetCurrentList(item As FavouritesSetListItem)
        If item Is Nothing Then Return
        CurrentSet = New FavouritesSet(_SetType, NormalisePath(item.Filename), _StationId)
    End Sub

    ''' <summary>The item of a set file, added to the list (in name order) when it is not there yet.</summary>
    Public Function Add(filename As String) As FavouritesSetListItem
        If String.IsNullOrWhiteSpace(filename) Then Return Nothing
        Dim existing As FavouritesSetListItem = FindItem(filename)
        If existing IsNot Nothing Then Return existing
        Dim item As New FavouritesSetListItem(NormalisePath(filename), _SetType, IsEditable)
        SyncLock _Lock
            Dim index As Integer = 0
            While index < _Items.Count AndAlso String.Compare(_Items(index).Title, item.Title, StringComparison.CurrentCultureIgnoreCase) <= 0
                index += 1
            End While
            _Items.Insert(index, item)
        End SyncLock
        Return item
    End Function

    ''' <summary>
    ''' Reads the sets again from the folder of the kind and station (empty when the filter does
    ''' not take the kind); the current set stays open when its file is still there, otherwise the
    ''' first set opens. statusCallback is called after each set; a cancelled token stops the read.
    ''' </summary>
    Public Sub Update(setType As DbCoreShared.FavouritesTypeEnum, stationId As Integer, features As LibraryFilters.FilterFeatures,
                      statusCallback As Action, cancelToken As CancellationToken?)
        If setType <> _SetType OrElse stationId <> _StationId Then
            _SetType = setType
            _StationId = stationId
            _Folder = DbCoreShared.GetFavouritesUri(stationId, setType)
            CurrentSet = Nothing
        End If
        Dim filenames = If(LibraryFilters.Includes(features, setType), FavouritesSet.GetAllSetsFilenames(FolderPath, True), Nothing)
        SyncLock _Lock
            _Items.Clear()
            If filenames IsNot Nothing Then
                For Each filename In filenames
                    If cancelToken.HasValue AndAlso cancelToken.Value.IsCancellationRequested Then Exit For
                    _Items.Add(New FavouritesSetListItem(filename, setType, IsEditable))
                    statusCallback?.Invoke()
                Next
            End If
        End SyncLock
        If _CurrentSet IsNot Nothing AndAlso FindItem(_CurrentSet.Filename) IsNot Nothing Then Return
        SetCurrentList(_Items.FirstOrDefault())
        If _Items.Count = 0 Then CurrentSet = Nothing
    End Sub

    ''' <summary>Empties the list.</summary>
    Public Sub Clear()
        SyncLock _Lock
            _Items.Clear()
        End SyncLock
    End Sub

    ''' <summary>Lets go of the sets and the open set, before the list is dropped.</summary>
    Public Sub Cleanup()
        Clear()
        CurrentSet = Nothing
        BindingOperations.DisableCollectionSynchronization(_Items)
    End Sub

    ''' <summary>
    ''' A set file's path as a local path: a path taken from a folder's URI (its AbsolutePath,
    ''' escaped and with a leading slash before the drive) is turned back.
    ''' </summary>
    Public Shared Function NormalisePath(filename As String) As String
        If String.IsNullOrEmpty(filename) Then Return ""
        Dim path As String = Uri.UnescapeDataString(filename)
        If path.Length > 2 AndAlso path(0) = "/"c AndAlso path(2) = ":"c Then path = path.Substring(1).Replace("/"c, IO.Path.DirectorySeparatorChar)
        Return path
    End Function

#End Region

    Public Function GetEnumerator() As IEnumerator(Of FavouritesSetListItem) Implements IEnumerable(Of FavouritesSetListItem).GetEnumerator
        Return _Items.GetEnumerator()
    End Function

    Private Function GetEnumeratorOfObjects() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _Items.GetEnumerator()
    End Function

End Class

''' <summary>
''' The view of a FavouriteSetList that the set pane shows: its items in order, with a placeholder
''' for a new set at the end of an editable list.
''' </summary>
Public Class FavouriteSetCollectionView
    Inherits ListCollectionView

    Public Sub New(list As FavouriteSetList)
        MyBase.New(list.Items)
        InnerList = list
        If list.IsEditable AndAlso CanAddNew Then NewItemPlaceholderPosition = System.ComponentModel.NewItemPlaceholderPosition.AtEnd
    End Sub

    ''' <summary>The list viewed.</summary>
    Public ReadOnly Property InnerList As FavouriteSetList

    ''' <summary>Takes the new-set placeholder away (before the list is dropped).</summary>
    Public Sub RemoveNewItemPlaceholder()
        If NewItemPlaceholderPosition <> System.ComponentModel.NewItemPlaceholderPosition.None Then NewItemPlaceholderPosition = System.ComponentModel.NewItemPlaceholderPosition.None
    End Sub

End Class
