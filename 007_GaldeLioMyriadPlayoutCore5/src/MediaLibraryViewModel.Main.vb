Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Threading
Imports Prism.Commands
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' The media library's search: the criteria (SearchMediaParams with the attribute and category
''' choices of the advanced search), the database search itself, the tree of filters over its
''' results and the items those filters let through (FilteredDisplayItems).
''' </summary>
Partial Public Class MediaLibraryViewModel

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Delegate Sub SelectedMediaItemChangedEventEventHandler(sender As MediaLibraryViewModel, selectedItem As MediaItemViewModel)

    ''' <summary>What a "search similar" looks for: items sharing the selected item's title, artist, description or length.</summary>
    Public Enum SearchTypeEnum
        SimilarTitle
        SimilarArtist
        SimilarDescription
        SimilarLength
    End Enum

    ''' <summary>How far either side of the searched length a found item's length may lie (in seconds).</summary>
    Public Enum SearchDurationRangesEnum
        OneSecond = 1
        FiveSeconds = 5
        TenSeconds = 10
        ThirtySeconds = 30
    End Enum

    Private _MyriadDatabaseBasic As MyriadDatabaseBase
    Private _MyriadMediaBase As IMedia
    Private _StationId As Integer
    Private _CurrentUser As MyriadUser
    Private _SearchMediaParams As New SearchMediaParams
    Private _AllSearchResults As List(Of MediaItemViewModel)
    Private _AllItemsPopulationCancellationSource As CancellationTokenSource
    Private _SelectedFilters As ObservableCollection(Of Object)

    Public Sub New()
        FilteredDisplayItems = New MediaItemsViewModel
        _SearchSimilarCommand = New DelegateCommand(Of SearchTypeEnum?)(AddressOf SearchSimilarMedia, AddressOf CanSearchSimilarMedia)
        _ClearSearchCommand = New DelegateCommand(AddressOf ClearSearch)
        _AdvancedSearchCommand = New DelegateCommand(AddressOf AdvancedSearch, AddressOf CanSearchMedia)
        ResetMediaIdsCommand = New DelegateCommand(AddressOf ResetMediaIds)
    End Sub

#Region "Database and station"

    ''' <summary>
    ''' The database searched; setting it reads the station's attributes for the advanced search.
    ''' </summary>
    Public Property MyriadDatabaseBasic As MyriadDatabaseBase
        Get
            Return _MyriadDatabaseBasic
        End Get
        Set(value As MyriadDatabaseBase)
            If _MyriadDatabaseBasic Is value Then Return
            _MyriadDatabaseBasic = value
            _MyriadMediaBase = value?.MediaBasic
            NotifyPropertyChanged(NameOf(MyriadDatabaseBasic))
            NotifyPropertyChanged(NameOf(MyriadMedia))
            LoadStationAttributesAsync()
        End Set
    End Property

    ''' <summary>The full media store, when the database is a full one (exports and imports need it).</summary>
    Public ReadOnly Property MyriadMedia As MyriadMedia
        Get
            Return TryCast(_MyriadDatabaseBasic, MyriadDatabase)?.Media
        End Get
    End Property

    Public ReadOnly Property MediaBase As IMedia
        Get
            Return _MyriadMediaBase
        End Get
    End Property

    Public Property StationId As Integer
        Get
            Return _StationId
        End Get
        Set(value As Integer)
            If _StationId = value Then Return
            _StationId = value
            NotifyPropertyChanged(NameOf(StationId))
            LoadStationAttributesAsync()
        End Set
    End Property

    ''' <summary>The station whose attributes (categories, types ...) the results are shown with.</summary>
    Public Property AttributesStationId As Integer
        Get
            Return _AttributesStationId
        End Get
        Set(value As Integer)
            If _AttributesStationId = value Then Return
            _AttributesStationId = value
            NotifyPropertyChanged(NameOf(AttributesStationId))
            LoadStationAttributesAsync()
        End Set
    End Property

    Public Property CurrentUser As MyriadUser
        Get
            Return _CurrentUser
        End Get
        Set(value As MyriadUser)
            If _CurrentUser Is value Then Return
            _CurrentUser = value
            NotifyPropertyChanged(NameOf(CurrentUser))
        End Set
    End Property

    Private _IsSchedulePlusEnabled As Boolean
    ''' <summary>The station's enabler code has the SchedulePlus feature (its scheduling columns show).</summary>
    Public Property IsSchedulePlusEnabled As Boolean
        Get
            Return _IsSchedulePlusEnabled
        End Get
        Private Set(value As Boolean)
            If _IsSchedulePlusEnabled = value Then Return
            _IsSchedulePlusEnabled = value
            NotifyPropertyChanged(NameOf(IsSchedulePlusEnabled))
        End Set
    End Property

    Public Property ShowTypeFields As Boolean
    Public Property ShowGenderFields As Boolean
    Public Property ShowEraFields As Boolean
    Public Property ShowTagFields As Boolean
    ''' <summary>Results carry their notes (and every station's scheduling) too.</summary>
    Public Property ShowExtraFields As Boolean

    ''' <summary>Chosen types, genders, eras and tags of the advanced search, per item type.</summary>
    Public Property TypeAttributes As SearchMediaParamsAttribute
    Public Property GenderAttributes As SearchMediaParamsAttribute
    Public Property EraAttributes As SearchMediaParamsAttribute
    Public Property TagAttributes As SearchMediaParamsAttribute

    ''' <summary>Chosen categories of the advanced search, per item type.</summary>
    Public ReadOnly Property SelectedSongCategories As New ObservableCollection(Of StationAttribute)
    Public ReadOnly Property SelectedLinkCategories As New ObservableCollection(Of StationAttribute)
    Public ReadOnly Property SelectedAdvertCategories As New ObservableCollection(Of StationAttribute)
    Public ReadOnly Property SelectedNewsMediaCategories As New ObservableCollection(Of StationAttribute)

    ''' <summary>
    ''' Reads the attributes of the attributes station: which attribute kinds it has decides the
    ''' filter levels shown over the results, and each kind's list is offered to the advanced search.
    ''' </summary>
    Private Async Sub LoadStationAttributesAsync()
        Dim database = _MyriadDatabaseBasic
        If database Is Nothing Then Return
        Dim attributes = Await database.ReadStationAttributesAsync(Max(_AttributesStationId, 0), silentMode:=True)
        If attributes Is Nothing OrElse database IsNot _MyriadDatabaseBasic Then Return
        Dim ofType = Function(attributeType As AttributeTypeInfo.AttributesTypeEnum) attributes.Where(Function(a) a.AttributeType = attributeType).ToList
        TypeAttributes = New SearchMediaParamsAttribute With {.AllAttributes = ofType(AttributeTypeInfo.AttributesTypeEnum.Type)}
        GenderAttributes = New SearchMediaParamsAttribute With {.AllAttributes = ofType(AttributeTypeInfo.AttributesTypeEnum.Gender)}
        EraAttributes = New SearchMediaParamsAttribute With {.AllAttributes = ofType(AttributeTypeInfo.AttributesTypeEnum.Era)}
        TagAttributes = New SearchMediaParamsAttribute With {.AllAttributes = ofType(AttributeTypeInfo.AttributesTypeEnum.Tag)}
        ShowTypeFields = TypeAttributes.AllAttributes.Any
        ShowGenderFields = GenderAttributes.AllAttributes.Any
        ShowEraFields = EraAttributes.AllAttributes.Any
        ShowTagFields = TagAttributes.AllAttributes.Any
        For Each changed In {NameOf(TypeAttributes), NameOf(GenderAttributes), NameOf(EraAttributes), NameOf(TagAttributes),
                             NameOf(ShowTypeFields), NameOf(ShowGenderFields), NameOf(ShowEraFields), NameOf(ShowTagFields)}
            NotifyPropertyChanged(changed)
        Next
        Dim fullDatabase = TryCast(database, MyriadDatabase)
        IsSchedulePlusEnabled = fullDatabase IsNot Nothing AndAlso Await fullDatabase.IsStationFeatureEnabledAsync(Max(_StationId, 0), Stations.EnablerCodeFeaturesFlags.SchedulePlus)
    End Sub

#End Region

#Region "Search"

    ''' <summary>The criteria of the next search (replaced as a whole by ClearSearch).</summary>
    Public Property SearchMediaParams As SearchMediaParams
        Get
            Return _SearchMediaParams
        End Get
        Set(value As SearchMediaParams)
            If _SearchMediaParams Is value Then Return
            _SearchMediaParams = If(value, New SearchMediaParams)
            NotifyPropertyChanged(NameOf(SearchMediaParams))
            HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)
        End Set
    End Property

    Private _SearchDurationTimeRange As SearchDurationRangesEnum = SearchDurationRangesEnum.TenSeconds
    ''' <summary>The length search's range, set into SearchMediaParams as a time span.</summary>
    Public Property SearchDurationTimeRange As SearchDurationRangesEnum
        Get
            Return _SearchDurationTimeRange
        End Get
        Set(value As SearchDurationRangesEnum)
            _SearchDurationTimeRange = value
            SearchMediaParams.SearchDurationRange = TimeSpan.FromSeconds(value)
            NotifyPropertyChanged(NameOf(SearchDurationTimeRange))
        End Set
    End Property

    ''' <summary>Searches the whole library again, dropping the media id limits of a previous search.</summary>
    Public ReadOnly Property ResetMediaIdsCommand As DelegateCommand

    Private Sub ResetMediaIds()
        With SearchMediaParams
            .OverrideFirstMediaId = 0
            .OverrideLastMediaId = 0
            .SearchMediaIdAdvanced = False
        End With
    End Sub

    ''' <summary>The attribute to select in the results' filter tree when a search brings it back.</summary>
    Public Property DefaultSelectedStationAttribute As StationAttribute

    ''' <summary>The results of the last search, as a tree of item types and their attributes and years.</summary>
    Public ReadOnly Property SearchResultsTree As FilterItemBase = New FilterItemCaption("Search Results") With {.IsSearchResults = True}

    ''' <summary>
    ''' Searches with the fields the tile shows: each takes part when it is filled in (the item
    ''' type and the ending when one other than Any or NonSpecific is chosen).
    ''' </summary>
    Private Sub AdvancedSearch()
        With SearchMediaParams
            .AdvancedMode = True
            .SearchItemTitle = .ItemTitle > ""
            .SearchArtistName = .ArtistName > ""
            .SearchItemDescriptionAdvanced = .ItemDescription > ""
            .SearchAlbumTitle = .AlbumTitle > ""
            .SearchNotesAdvanced = .Notes > ""
            .UseItemType = .ItemType <> Nothing AndAlso .ItemType <> MediaItemTypes.Any
            .SearchEnding = .Ending <> MediaItem.MediaEndingEnum.NonSpecific
            .UseCRTitle = .Copyright.CopyrightTitle > ""
            .UseCRPerformer = .Copyright.Performer > ""
            .UseCRComposer = .Copyright.Composer > ""
            .UseCRLyricist = .Copyright.Lyricist > ""
            .UseCRPublisher = .Copyright.Publisher > ""
            .UseCRLabel = .Copyright.RecordLabel > ""
            .UseCRRecordingNo = .Copyright.RecordingNumber > ""
            .UseCRISRC = .Copyright.ISRC > ""
            .UseCRPRS = .Copyright.PRS > ""
            .UseCRLicense = .Copyright.License > ""
            .UseCRPromoter = .Copyright.Promoter > ""
            .UseCRAddress = .Copyright.Address > ""
            .UseCRCustom1 = .Copyright.Custom1 > ""
            .UseCRCustom2 = .Copyright.Custom2 > ""
            .UseCRCustom3 = .Copyright.Custom3 > ""
            .UseCRCustom4 = .Copyright.Custom4 > ""
        End With
        SearchMediaAsync()
    End Sub

    ''' <summary>
    ''' Searches the database with SearchMediaParams (and the chosen attributes); a search started
    ''' meanwhile supersedes this one. The results build the filter tree and its default selection.
    ''' </summary>
    Public Async Function SearchMediaAsync() As Task
        If _MyriadMediaBase Is Nothing OrElse Not CanSearchMedia() Then Return
        _AllItemsPopulationCancellationSource?.Cancel()
        Dim cancellation As New CancellationTokenSource
        _AllItemsPopulationCancellationSource = cancellation
        Dim params = SearchMediaParams
        params.AttributesStationId = Max(_AttributesStationId, 0)
        params.CancellationToken = cancellation.Token
        UpdateSearchParamsFromAttributes(params)
        _IsBusy = True
        HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)
        Try
            Dim results = Await _MyriadMediaBase.SearchMediaAsync(params)
            If Not cancellation.IsCancellationRequested Then SetSearchResults(results)
        Finally
            _IsBusy = False
            HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)
        End Try
    End Function

#End Region

#Region "Filters"

    ''' <summary>
    ''' The filter tree nodes chosen; every change to them filters the results again. The results'
    ''' root node alone shows every result.
    ''' </summary>
    Public Property SelectedFilters As ObservableCollection(Of Object)
        Get
            Return _SelectedFilters
        End Get
        Set(value As ObservableCollection(Of Object))
            If _SelectedFilters IsNot Nothing Then RemoveHandler _SelectedFilters.CollectionChanged, AddressOf _SelectedFilters_CollectionChanged
            _SelectedFilters = value
            NotifyPropertyChanged(NameOf(SelectedFilters))
            If value Is Nothing Then Return
            AddHandler value.CollectionChanged, AddressOf _SelectedFilters_CollectionChanged
            If value.Count = 1 AndAlso value(0) Is SearchResultsTree Then
                Dim allResults As New MediaItemsViewModel
                For Each item In If(_AllSearchResults, New List(Of MediaItemViewModel))
                    allResults.Add(item)
                Next
                FilteredDisplayItems = allResults
            Else
                _SelectedFilters_CollectionChanged(value, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
            End If
        End Set
    End Property

    ''' <summary>The one filter node picked in the tree; the tree's own heading stands for the results' root.</summary>
    Public Property SelectedFilter As Object
        Get
            Return _SelectedFilters?.FirstOrDefault
        End Get
        Set(value As Object)
            SelectedFilters = New ObservableCollection(Of Object) From {If(TryCast(value, FilterItemBase), SearchResultsTree)}
        End Set
    End Property

#End Region

    ''' <summary>The selected result is a media item (not an empty slot).</summary>
    Public ReadOnly Property SelectedItemHasContent As Boolean
        Get
            Return _FilteredDisplayItems?.SelectedItem?.MediaItem IsNot Nothing
        End Get
    End Property

    ''' <summary>Stops a search under way and lets the results go (the window closes for good).</summary>
    Public Sub Shutdown()
        _AllItemsPopulationCancellationSource?.Cancel()
        _AllItemsPopulationCancellationSource = Nothing
        _AllSearchResults = Nothing
        FilteredDisplayItems = New MediaItemsViewModel
    End Sub

End Class
