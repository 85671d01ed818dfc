Imports System.IO
Imports System.Threading
Imports System.Windows.Data
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' Keeps three favourite set lists (personal, shared and network) with their folder URIs, exposes
''' the one matching CurrentSetType as ActiveSetList, and tracks the selected FavouritesSet. Views
''' bind to it through PropertyNotifier notifications and listen to CurrentSetChanged to rebuild
''' their item grids.
''' </summary>
Public Class FavouritesModel
    Inherits PropertyNotifier

    ''' <summary>
    ''' Writes the backing field directly, so no notifications are raised and CurrentSet is not
    ''' taken from any list here; it stays Nothing until a set is selected, created or the type is
    ''' changed.
    ''' </summary>
    Public Sub New(initialType As DbCoreShared.FavouritesTypeEnum)
        _CurrentSetType = initialType
    End Sub

#Region "Properties"

    Private _CurrentSetType As DbCoreShared.FavouritesTypeEnum = DbCoreShared.FavouritesTypeEnum.Personal

    Public Property Loaded As Boolean

    ''' <summary>
    ''' A changed type re-notifies the type and ActiveSetList, then copies the new active list's
    ''' CurrentSet into CurrentSet, which can raise CurrentSetChanged. ActiveSetList.CurrentSet is
    ''' read without a null check, so the list for the new type must already exist, as it does after
    ''' UpdateSetLists.
    ''' </summary>
    Public Property CurrentSetType As DbCoreShared.FavouritesTypeEnum
        Get
            Return _CurrentSetType
        End Get
        Set(value As DbCoreShared.FavouritesTypeEnum)
            If Not _CurrentSetType.Equals(value) Then
                _CurrentSetType = value
                NotifyPropertyChanged(NameOf(CurrentSetType))
                NotifyPropertyChanged(NameOf(ActiveSetList))
                NotifyPropertyChanged(NameOf(CurrentSetType))
                CurrentSet = ActiveSetList.CurrentSet
            End If
        End Set
    End Property

    Public Property PersonalSetsUri As Uri

    Public Property SharedSetsUri As Uri

    Public Property NetworkSetsUri As Uri

    ''' <summary>
    ''' Personal and Shared map to their own URIs, and every other type falls through to the network
    ''' URI. All three URIs are Nothing until UpdateSetLists has computed them.
    ''' </summary>
    Public ReadOnly Property CurrentSetUri As Uri
        Get
            Select Case CurrentSetType
                Case DbCoreShared.FavouritesTypeEnum.Personal
                    Return PersonalSetsUri
                Case DbCoreShared.FavouritesTypeEnum.Shared
                    Return SharedSetsUri
                Case Else
                    Return NetworkSetsUri
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Uses the same type-to-URI mapping as CurrentSetUri.
    ''' </summary>
    Public ReadOnly Property ActiveSetListUri As Uri
        Get
            Select Case CurrentSetType
                Case DbCoreShared.FavouritesTypeEnum.Personal
                    Return PersonalSetsUri
                Case DbCoreShared.FavouritesTypeEnum.Shared
                    Return SharedSetsUri
                Case Else
                    Return NetworkSetsUri
            End Select
        End Get
    End Property

    Private _PersonalSets As FavouriteSetList
    ''' <summary>
    ''' The setter first tears down whatever list it currently holds: it removes the new-item
    ''' placeholder, clears and cleans the inner list, cleans the list and turns off WPF collection
    ''' synchronization. The teardown runs even when the same instance is assigned again, but
    ''' notifications are raised only when the reference actually changes. ActiveSetList and
    ''' CurrentSet are re-notified because either may depend on this list.
    ''' </summary>
    Public Property PersonalSets As FavouriteSetList
        Get
            Return _PersonalSets
        End Get
        Set(value As FavouriteSetList)
            _PersonalSets?.CollectionView?.RemoveNewItemPlaceholder()
            _PersonalSets?.CollectionView?.InnerList?.Clear()
            _PersonalSets?.CollectionView?.InnerList?.Cleanup()
            _PersonalSets?.Cleanup()
            If _PersonalSets IsNot Nothing Then BindingOperations.DisableCollectionSynchronization(_PersonalSets)
            If _PersonalSets IsNot value Then
                _PersonalSets = value
                NotifyPropertyChanged(NameOf(PersonalSets))
                NotifyPropertyChanged(NameOf(ActiveSetList))
                NotifyPropertyChanged(NameOf(CurrentSet))
            End If
        End Set
    End Property

    Private _SharedSets As FavouriteSetList
    ''' <summary>
    ''' Follows the same teardown-then-replace steps as PersonalSets, for the shared list.
    ''' </summary>
    Public Property SharedSets As FavouriteSetList
        Get
            Return _SharedSets
        End Get
        Set(value As FavouriteSetList)
            _SharedSets?.CollectionView?.RemoveNewItemPlaceholder()
            _SharedSets?.CollectionView?.InnerList?.Clear()
            _SharedSets?.CollectionView?.InnerList?.Cleanup()
            _SharedSets?.Cleanup()
            If _SharedSets IsNot Nothing Then BindingOperations.DisableCollectionSynchronization(_SharedSets)
            If _SharedSets IsNot value Then
                _SharedSets = value
                NotifyPropertyChanged(NameOf(SharedSets))
                NotifyPropertyChanged(NameOf(ActiveSetList))
                NotifyPropertyChanged(NameOf(CurrentSet))
            End If
        End Set
    End Property

    Private _NetworkSets As FavouriteSetList
    ''' <summary>
    ''' Follows the same teardown-then-replace steps as PersonalSets, for the network list.
    ''' </summary>
    Public Property NetworkSets As FavouriteSetList
        Get
            Return _NetworkSets
        End Get
        Set(value As FavouriteSetList)
            _NetworkSets?.CollectionView?.RemoveNewItemPlaceholder()
            _NetworkSets?.CollectionView?.InnerList?.Clear()
            _NetworkSets?.CollectionView?.InnerList?.Cleanup()
            _NetworkSets?.Cleanup()
            If _NetworkSets IsNot Nothing Then BindingOperations.DisableCollectionSynchronization(_NetworkSets)
            If _NetworkSets IsNot value Then
                _NetworkSets = value
                NotifyPropertyChanged(NameOf(NetworkSets))
                NotifyPropertyChanged(NameOf(ActiveSetList))
                NotifyPropertyChanged(NameOf(CurrentSet))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The station id is stored on MyriadUser rather than in this model, so it is shared with
    ''' anything else reading FavouritesStationId. Changing it only raises notifications; the lists
    ''' are not reloaded until UpdateSetLists runs again with the new id.
    ''' </summary>
    Public Property StationId As Integer
        Get
            Return MyriadUser.FavouritesStationId
        End Get
        Set(value As Integer)
            If StationId <> value Then
                MyriadUser.FavouritesStationId = value
                NotifyPropertyChanged(NameOf(StationId))
                NotifyPropertyChanged(NameOf(CurrentSet))
                NotifyPropertyChanged(NameOf(PersonalSets))
                NotifyPropertyChanged(NameOf(SharedSets))
                NotifyPropertyChanged(NameOf(NetworkSets))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Picks the list by CurrentSetType using the same fall-through as CurrentSetUri, and returns
    ''' Nothing for a type whose list has not been created yet.
    ''' </summary>
    Public ReadOnly Property ActiveSetList As FavouriteSetList
        Get
            Select Case CurrentSetType
                Case DbCoreShared.FavouritesTypeEnum.Personal
                    Return PersonalSets
                Case DbCoreShared.FavouritesTypeEnum.Shared
                    Return SharedSets
                Case Else
                    Return NetworkSets
            End Select
        End Get
    End Property

    Private _CurrentSet As FavouritesSet
    ''' <summary>
    ''' Compares by reference. The previous value is captured before the swap so that
    ''' CurrentSetChangedEventArgs can carry both sets. The event is raised before the
    ''' PropertyChanged notification.
    ''' </summary>
    Public Property CurrentSet As FavouritesSet
        Get
            Return _CurrentSet
        End Get
        Set(value As FavouritesSet)
            If _CurrentSet IsNot value Then
                Dim Prev As FavouritesSet = _CurrentSet
                _CurrentSet = value
                RaiseEvent CurrentSetChanged(Me, New CurrentSetChangedEventArgs(Prev, value))
                NotifyPropertyChanged(NameOf(CurrentSet))
            End If
        End Set
    End Property

#End Region

#Region "Set List + Current Set Events"

    Public Delegate Sub CurrentSetChangedEventHandler(sender As FavouritesModel, e As CurrentSetChangedEventArgs)
    Public Event CurrentSetChanged As CurrentSetChangedEventHandler

    ''' <summary>
    ''' Carries the set that was replaced (possibly Nothing) together with the newly selected set.
    ''' </summary>
    Public Class CurrentSetChangedEventArgs
        Inherits EventArgs

        Public Sub New(prev As FavouritesSet, cur As FavouritesSet)
            PreviousSet = prev
            CurrentSet = cur
        End Sub
        Public Property PreviousSet As FavouritesSet
        Public Property CurrentSet As FavouritesSet
    End Class

#End Region

#Region "Set List + Current Set Methods"

    ''' <summary>
    ''' Runs all work on a thread pool thread. The URIs are recomputed from the user's station id on
    ''' every call. Each list is created on the first call and updated in place on later calls, in
    ''' the order personal, shared, network. Creation goes through the property setters, so their
    ''' notifications are raised from that background thread. The status callback and the optional
    ''' cancellation token are passed unchanged to every list.
    ''' </summary>
    Public Async Function UpdateSetLists(statusCallback As Action, cancelToken As CancellationToken?) As Task
        Await Task.Run(Sub()
                           PersonalSetsUri = DbCoreShared.GetFavouritesUri(MyriadUser.FavouritesStationId, DbCoreShared.FavouritesTypeEnum.Personal)
                           SharedSetsUri = DbCoreShared.GetFavouritesUri(MyriadUser.FavouritesStationId, DbCoreShared.FavouritesTypeEnum.Shared)
                           NetworkSetsUri = DbCoreShared.GetFavouritesUri(MyriadUser.FavouritesStationId, DbCoreShared.FavouritesTypeEnum.Network)

                           '--- Personal Set List ---'
                           If PersonalSets Is Nothing Then
                               PersonalSets = DbCoreShared.CreateFavouriteSetList(DbCoreShared.FavouritesTypeEnum.Personal, MyriadUser.FavouritesStationId, LibraryFilters.FilterFeatures.Favourites_All, PersonalSetsUri, statusCallback, cancelToken)
                           Else
                               PersonalSets.Update(DbCoreShared.FavouritesTypeEnum.Personal, MyriadUser.FavouritesStationId, LibraryFilters.FilterFeatures.Favourites_All, statusCallback, cancelToken)
                           End If

                           '--- Shared Set List ---'
                           If SharedSets Is Nothing Then
                               SharedSets = DbCoreShared.CreateFavouriteSetList(DbCoreShared.FavouritesTypeEnum.Shared, MyriadUser.FavouritesStationId, LibraryFilters.FilterFeatures.Favourites_All, SharedSetsUri, statusCallback, cancelToken)
                           Else
                               SharedSets.Update(DbCoreShared.FavouritesTypeEnum.Shared, MyriadUser.FavouritesStationId, LibraryFilters.FilterFeatures.Favourites_All, statusCallback, cancelToken)
                           End If

                           '-- Network Set List --'
                           If NetworkSets Is Nothing Then
                               NetworkSets = DbCoreShared.CreateFavouriteSetList(DbCoreShared.FavouritesTypeEnum.Network, MyriadUser.FavouritesStationId, LibraryFilters.FilterFeatures.Favourites_All, NetworkSetsUri, statusCallback, cancelToken)
                           Else
                               NetworkSets.Update(DbCoreShared.FavouritesTypeEnum.Network, MyriadUser.FavouritesStationId, LibraryFilters.FilterFeatures.Favourites_All, statusCallback, cancelToken)
                           End If
                       End Sub)
    End Function

    ''' <summary>
    ''' Moves the active list's own current pointer first and then mirrors it into CurrentSet, so
    ''' the two stay in step. Preferences are saved afterwards. A Nothing item is ignored entirely.
    ''' </summary>
    Public Sub SelectSet(Item As FavouritesSetListItem)
        If Item IsNot Nothing Then
            ActiveSetList.SetCurrentList(Item)
            CurrentSet = ActiveSetList.CurrentSet
            MyriadUser.UpdatePreferences()
        End If
    End Sub

    ''' <summary>
    ''' CurrentSet changes only when CreateSet hands back a set. The result of CreateSet is returned
    ''' whether or not a set was produced.
    ''' </summary>
    Public Function NewSet() As BooleanResult
        Dim CreatedSet As FavouritesSet = Nothing
        Dim CreateResult As BooleanResult = DbCoreShared.CreateSet(CurrentSetType, CreatedSet)
        If CreatedSet IsNot Nothing Then
            CurrentSet = CreatedSet
        End If
        Return CreateResult
    End Function

    ''' <summary>
    ''' The new filename comes back in NewFilename.Message. It is combined with the current set's
    ''' folder path, added to the active list and, when the list returns an item, selected through
    ''' SelectSet.
    ''' </summary>
    Public Function DuplicateSet() As SimpleResult
        Dim NewFilename As SimpleResult = Nothing
        Dim Result As SimpleResult = DbCoreShared.DuplicateSet(CurrentSet?.Filename, NewFilename)
        Dim SetItem As FavouritesSetListItem = ActiveSetList.Add(Path.Combine(CurrentSetUri.AbsolutePath, NewFilename.Message))
        If SetItem IsNot Nothing Then
            SelectSet(SetItem)
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Deletes the file first. When updateFromDisk is True, the affected list is topped up and then
    ''' refreshed, and the delete result is returned unchanged. For example, deleting the only
    ''' personal set creates and adds a replacement before the personal list is reloaded.
    ''' </summary>
    Public Function DeleteSet(setType As DbCoreShared.FavouritesTypeEnum, filename As String, updateFromDisk As Boolean) As BooleanResult
        Dim DeleteResult As BooleanResult = DbCoreShared.DeleteSet(filename)
        If updateFromDisk Then
            'There is a bug where if we do not add a new set when we have deleted the last one, the only sets list will then refuse to update from disk, causing the 
            'current active item to be null and causing a crash. So make sure we add a new item from disk when we delete the last one in the personal or shared list
            Dim DeletedList As FavouriteSetList = If(setType = DbCoreShared.FavouritesTypeEnum.Personal, PersonalSets, SharedSets)
            Dim DeletedUri As Uri = If(setType = DbCoreShared.FavouritesTypeEnum.Personal, PersonalSetsUri, SharedSetsUri)
            ' Network deletions skip this block. A count of one or fewer means the deleted set was
            ' the list's last entry.
            If (setType = DbCoreShared.FavouritesTypeEnum.Shared Or setType = DbCoreShared.FavouritesTypeEnum.Personal) AndAlso DeletedList.Items.Count() <= 1 Then
                Dim NewFilename As SimpleResult = Nothing
                Dim Result As SimpleResult = DbCoreShared.CreateNewSet(setType, NewFilename)
                Dim SetItem As FavouritesSetListItem = DeletedList.Add(Path.Combine(DeletedUri.AbsolutePath, NewFilename.Message))
                If SetItem IsNot Nothing Then
                    ' When the list is the active one, selecting through SelectSet also moves
                    ' CurrentSet; otherwise only that list's own pointer is moved.
                    If setType = CurrentSetType Then
                        SelectSet(SetItem)
                    Else
                        DeletedList.SetCurrentList(SetItem)
                    End If
                End If
            End If
            ' Only the active list is reloaded from disk here, without a status callback or
            ' cancellation token.
            If setType = CurrentSetType Then
                Dim SetList As FavouriteSetList = Nothing
                Select Case setType
                    Case DbCoreShared.FavouritesTypeEnum.Personal
                        SetList = PersonalSets
                    Case DbCoreShared.FavouritesTypeEnum.Shared
                        SetList = SharedSets
                    Case Else
                        SetList = NetworkSets
                End Select
                SetList?.Update(setType, MyriadUser.FavouritesStationId, LibraryFilters.FilterFeatures.Favourites_All, Nothing, Nothing)
            End If
        End If
        Return DeleteResult
    End Function

#End Region

#Region "Fire"

    ''' <summary>
    ''' Returns Nothing when the item or its media is missing. Otherwise the media item is fired on
    ''' a thread pool thread with a snapshot policy and no sampling, and the play flag is passed
    ''' through unchanged.
    ''' </summary>
    Public Async Function FireFavouriteAsync(item As FavouriteItemViewModel, play As Boolean) As Task(Of MediaPlayerBase)
        If item IsNot Nothing AndAlso item.MediaItem IsNot Nothing Then
            Return Await Task.Run(Function()
                                      Return PlayOutController.Global.FireMediaAsync(item.MediaItem, item.MediaItem.SelectAtStartup, True, FireExistingPolicy.AlwaysSnapshot, IsSampling:=False, play)
                                  End Function)
        End If
        Return Nothing
    End Function

#End Region

#Region "StationUser"

    Private _MyriadUser As MyriadUser
    ''' <summary>
    ''' On first read the property falls back to MyriadUser.CurrentUser. Assigning Nothing makes the
    ''' next read fetch the current user again.
    ''' </summary>
    Public Property MyriadUser As MyriadUser
        Get
            If _MyriadUser Is Nothing Then
                _MyriadUser = Global.GaldeLio.MyriadDatabaseCore5.MyriadUser.CurrentUser
            End If
            Return _MyriadUser
        End Get
        Set(value As MyriadUser)
            If _MyriadUser IsNot value Then
                _MyriadUser = value
                NotifyPropertyChanged("MyriadUser")
            End If
        End Set
    End Property

#End Region
End Class
