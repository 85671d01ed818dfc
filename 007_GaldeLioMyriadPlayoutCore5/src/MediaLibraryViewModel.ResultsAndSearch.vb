' Runs the search side of the media library view model. It decides when a media search may run and
' holds the filtered result list, passing the list's changes and selection on as property
' notifications and an event. For "search similar" actions it rewrites the shared
' SearchMediaParams and then starts an asynchronous search. It also turns the selected categories
' and attribute pickers into groups of attribute filters. Assigning a new FilteredDisplayItems
' disposes the old list, and WithEvents moves the Handles subscriptions to the new one.
Imports System.ComponentModel
Imports System.Collections.Specialized

Imports Prism.Commands

Imports GaldeLio.Common5.Logging
Imports GaldeLio.Directory5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.DBGeneral
Imports GaldeLio.MyriadMediaEngineCore5

Partial Public Class MediaLibraryViewModel
	Implements INotifyPropertyChanged

	''' <summary>
	''' Station id written into every ItemAttribute that UpdateSearchParamsFromAttributes builds.
	''' </summary>
	Private _AttributesStationId As Integer
	Private _IsBusy As Boolean
	''' <summary>
	''' Declared WithEvents so the CollectionChanged and selection handlers below always follow
	''' whichever list is currently assigned.
	''' </summary>
	Private WithEvents _FilteredDisplayItems As MediaItemsViewModel
	''' <summary>
	''' Zero means the results are not limited; any positive value makes HasLimitedSearchResults
	''' True.
	''' </summary>
	Private _NumberOfResultsLimitedTo As Integer
	Private _SearchSimilarCommand As DelegateCommand(Of SearchTypeEnum?)
	Private _ClearSearchCommand As DelegateCommand
	Private _AdvancedSearchCommand As DelegateCommand

	''' <summary>
	''' A search needs an idle view model, a database, at least one of four item types and at least
	''' one of title, artist or description. Advanced first and last media ids are checked only when
	''' both override ids are zero. For example, overrides 0 and 0 with SearchMediaIdAdvanced on and
	''' an invalid FirstMediaIdAdvanced gives False.
	''' </summary>
	Private Function CanSearchMedia() As Boolean
		If _IsBusy Then Return False
		If MyriadDatabaseBasic Is Nothing Then Return False
		With SearchMediaParams
			If Not .SearchItemTypeLinks And Not .SearchItemTypeSongs And Not .SearchItemTypeOthers And Not .SearchItemTypeAdverts Then Return False
			If Not .SearchTitles And Not .SearchArtists And Not .SearchItemDescription Then Return False
			If .OverrideFirstMediaId = 0 And .OverrideLastMediaId = 0 And .SearchMediaIdAdvanced Then
				If Not MyriadDatabaseBasic.IsMediaIdValid(.FirstMediaIdAdvanced) Then Return False
				If Not MyriadDatabaseBasic.IsMediaIdValid(.LastMediaIdAdvanced) Then Return False
			End If
		End With
		Return True
	End Function

	Public Property FilteredDisplayItems As MediaItemsViewModel
		Get
			Return _FilteredDisplayItems
		End Get
		Set(value As MediaItemsViewModel)
			' Reassigning the instance already held skips the block, so the current list is not
			' disposed and no notifications are raised.
			If _FilteredDisplayItems Is Nothing OrElse Not _FilteredDisplayItems.Equals(value) Then
				' Nothing is replaced by an empty list, so clearing results still leaves a list to
				' bind to.
				If value Is Nothing Then value = New MediaItemsViewModel
				' The outgoing list is disposed before the field is replaced.
				If _FilteredDisplayItems IsNot Nothing Then _FilteredDisplayItems.Dispose()
				_FilteredDisplayItems = value
				NotifyPropertyChanged("FilteredDisplayItems")
				NotifyPropertyChanged("HasFilteredDisplayItems")
				NotifyPropertyChanged("FilteredItemCount")
			End If
		End Set
	End Property

	''' <summary>
	''' The count and the has-items flag depend on the list's contents, so they are raised again
	''' whenever items are added or removed.
	''' </summary>
	Private Sub _FilteredDisplayItems_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs) Handles _FilteredDisplayItems.CollectionChanged
		NotifyPropertyChanged("HasFilteredDisplayItems")
		NotifyPropertyChanged("FilteredItemCount")
	End Sub

	Public ReadOnly Property FilteredItemCount As Integer
		Get
			Return FilteredDisplayItems.Count
		End Get
	End Property

	Public ReadOnly Property HasFilteredDisplayItems As Boolean
		Get
			' Checks for Nothing, so the flag is False before any list has been assigned.
			Return _FilteredDisplayItems IsNot Nothing AndAlso _FilteredDisplayItems.Any
		End Get
	End Property

	Public Property NumberOfResultsLimitedTo As Integer
		Get
			Return _NumberOfResultsLimitedTo
		End Get
		Set(value As Integer)
			If Not _NumberOfResultsLimitedTo.Equals(value) Then
				_NumberOfResultsLimitedTo = value
				NotifyPropertyChanged("NumberOfResultsLimitedTo")
				' HasLimitedSearchResults depends on this value, so it is notified together with
				' it.
				NotifyPropertyChanged("HasLimitedSearchResults")
			End If
		End Set
	End Property

	Public ReadOnly Property HasLimitedSearchResults As Boolean
		Get
			Return _NumberOfResultsLimitedTo > 0
		End Get
	End Property

	Public Event SelectedMediaItemChangedEvent As SelectedMediaItemChangedEventEventHandler

	Private Sub _FilteredDisplayItems_SelectedMediaItemChanged(sender As MediaItemsViewModel, selectedItem As MediaItemViewModel) Handles _FilteredDisplayItems.SelectedMediaItemChangedEvent
		' Refreshes every delegate command's CanExecute, which re-runs CanSearchSimilarMedia
		' against the newly selected item.
		HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)
		RaiseEvent SelectedMediaItemChangedEvent(Me, selectedItem)
	End Sub

	Public Property SearchSimilarCommand As DelegateCommand(Of SearchTypeEnum?)
		Get
			Return _SearchSimilarCommand
		End Get
		Set(value As DelegateCommand(Of SearchTypeEnum?))
			_SearchSimilarCommand = value
		End Set
	End Property

	''' <summary>
	''' A similar search is allowed only when there is a selected item and it has the field that
	''' search would use. For example, SimilarArtist needs a non-blank ItemSubTitle, and
	''' SimilarLength needs only a selection. Enum values with no case fall through to False.
	''' </summary>
	Private Function CanSearchSimilarMedia(searchType As SearchTypeEnum?) As Boolean
		If _FilteredDisplayItems Is Nothing Then Return False
		If Not searchType.HasValue Then Return False
		Dim selectedItem As MediaItemViewModel = _FilteredDisplayItems.SelectedItem
		If selectedItem Is Nothing Then Return False
		Select Case searchType.Value
			Case SearchTypeEnum.SimilarTitle
				Return Not String.IsNullOrWhiteSpace(selectedItem.ItemTitle)
			Case SearchTypeEnum.SimilarArtist
				Return Not String.IsNullOrWhiteSpace(selectedItem.ItemSubTitle)
			Case SearchTypeEnum.SimilarDescription
				Return Not String.IsNullOrWhiteSpace(selectedItem.ItemDescription)
			Case SearchTypeEnum.SimilarLength
				Return True
		End Select
		Return False
	End Function

	''' <summary>
	''' Each case sets the search text from the selected item and clears the media ids and filters.
	''' Only after that does it set the case's own field flags. Because of this order, those flags
	''' are what remains once the resets have run.
	''' </summary>
	Private Sub SearchSimilarMedia(searchType As SearchTypeEnum?)
		If searchType.HasValue AndAlso _FilteredDisplayItems IsNot Nothing Then
			Dim selectedItem As MediaItemViewModel = _FilteredDisplayItems.SelectedItem
			If selectedItem IsNot Nothing Then
				With SearchMediaParams
					Select Case searchType.Value
						Case SearchTypeEnum.SimilarTitle
							.BasicSearchText = selectedItem.ItemTitle
							ResetMediaIdsCommand.Execute()
							.ResetFiltersCommand.Execute()
							.SearchTitles = True
							.SearchArtists = False
							.SearchItemDescription = False
						Case SearchTypeEnum.SimilarArtist
							.BasicSearchText = selectedItem.ItemSubTitle
							ResetMediaIdsCommand.Execute()
							.ResetFiltersCommand.Execute()
							.SearchTitles = False
							.SearchArtists = True
							.SearchItemDescription = False
							.UseSearchDurationRange = False
						Case SearchTypeEnum.SimilarDescription
							' ItemDescription may be Nothing; an empty string is used in that
							' case.
							.BasicSearchText = If(selectedItem.ItemDescription, "")
							ResetMediaIdsCommand.Execute()
							.ResetFiltersCommand.Execute()
							.SearchTitles = False
							.SearchArtists = False
							.SearchItemDescription = True
							.UseSearchDurationRange = False
						Case SearchTypeEnum.SimilarLength
							.BasicSearchText = ""
							ResetMediaIdsCommand.Execute()
							.ResetFiltersCommand.Execute()
							' Negative Extro values are raised to zero, and the result is searched
							' with a ten-second range. For example, an Extro of -2 s searches for
							' zero length.
							.SearchDuration = ModGeneral.Max(selectedItem.Extro, TimeSpan.Zero)
							SearchDurationTimeRange = SearchDurationRangesEnum.TenSeconds
							.UseSearchDurationRange = True
						Case Else
							' Leaves the parameters untouched by this switch and starts no search.
							Return
					End Select
					' Starts only after every parameter for the chosen case has been written; it
					' is called without awaiting.
					SearchMediaAsync()
				End With
			End If
		End If
	End Sub

	Public ReadOnly Property ClearSearchCommand As DelegateCommand
		Get
			Return _ClearSearchCommand
		End Get
	End Property

	Private Sub ClearSearch()
		' Replaces the whole parameter object rather than resetting fields, and turns advanced
		' mode on.
		SearchMediaParams = New SearchMediaParams With {.AdvancedMode = True}
	End Sub

	Public ReadOnly Property AdvancedSearchCommand As DelegateCommand
		Get
			Return _AdvancedSearchCommand
		End Get
	End Property

	''' <summary>
	''' Builds AlternativeAttributes as a list of groups, with one group per attribute kind, from
	''' the current category selections and attribute pickers. Nothing is done when params is
	''' Nothing or UseItemType is off. Empty groups are dropped. For example, a Song search with two
	''' selected song categories and one era gives two groups: [Category c1, Category c2] and [Era
	''' e1]. Each attribute carries the station id, its kind, 0 and its attribute number.
	''' </summary>
	Public Sub UpdateSearchParamsFromAttributes(params As SearchMediaParams)
		If params IsNot Nothing Then
			With params
				If .UseItemType Then
					Dim alternativeAttributes As New List(Of List(Of ItemAttribute))
					If .UseCategory Then
						' Only the four listed item types contribute a category group; any other
						' type adds none.
						Select Case .ItemType
							Case MediaItemTypes.Song
								Dim songAttributes As New List(Of ItemAttribute)
								For Each category As StationAttribute In SelectedSongCategories
									songAttributes.Add(New ItemAttribute(_AttributesStationId, AttributeTypeInfo.AttributesTypeEnum.Category, 0, category.AttributeNumber))
								Next
								If songAttributes.Any Then alternativeAttributes.Add(songAttributes)
							Case MediaItemTypes.Link
								Dim linkAttributes As New List(Of ItemAttribute)
								For Each category As StationAttribute In SelectedLinkCategories
									linkAttributes.Add(New ItemAttribute(_AttributesStationId, AttributeTypeInfo.AttributesTypeEnum.Category, 0, category.AttributeNumber))
								Next
								If linkAttributes.Any Then alternativeAttributes.Add(linkAttributes)
							Case MediaItemTypes.Advert
								Dim advertAttributes As New List(Of ItemAttribute)
								For Each category As StationAttribute In SelectedAdvertCategories
									advertAttributes.Add(New ItemAttribute(_AttributesStationId, AttributeTypeInfo.AttributesTypeEnum.Category, 0, category.AttributeNumber))
								Next
								If advertAttributes.Any Then alternativeAttributes.Add(advertAttributes)
							Case MediaItemTypes.NewsMedia
								Dim newsMediaAttributes As New List(Of ItemAttribute)
								For Each category As StationAttribute In SelectedNewsMediaCategories
									newsMediaAttributes.Add(New ItemAttribute(_AttributesStationId, AttributeTypeInfo.AttributesTypeEnum.Category, 0, category.AttributeNumber))
								Next
								If newsMediaAttributes.Any Then alternativeAttributes.Add(newsMediaAttributes)
						End Select
					End If

					' Each picker is read only when it exists and is switched on, and its
					' selections are filtered by the search's item type.
					If TypeAttributes IsNot Nothing AndAlso TypeAttributes.UseAttribute Then
						Dim typeAttributeList As New List(Of ItemAttribute)
						For Each attributeNumber As Integer In TypeAttributes.GetSelectedAttributes(.ItemType)
							typeAttributeList.Add(New ItemAttribute(_AttributesStationId, AttributeTypeInfo.AttributesTypeEnum.Type, 0, attributeNumber))
						Next
						If typeAttributeList.Any Then alternativeAttributes.Add(typeAttributeList)
					End If

					If GenderAttributes IsNot Nothing AndAlso GenderAttributes.UseAttribute Then
						Dim genderAttributeList As New List(Of ItemAttribute)
						For Each attributeNumber As Integer In GenderAttributes.GetSelectedAttributes(.ItemType)
							genderAttributeList.Add(New ItemAttribute(_AttributesStationId, AttributeTypeInfo.AttributesTypeEnum.Gender, 0, attributeNumber))
						Next
						If genderAttributeList.Any Then alternativeAttributes.Add(genderAttributeList)
					End If

					If EraAttributes IsNot Nothing AndAlso EraAttributes.UseAttribute Then
						Dim eraAttributeList As New List(Of ItemAttribute)
						For Each attributeNumber As Integer In EraAttributes.GetSelectedAttributes(.ItemType)
							eraAttributeList.Add(New ItemAttribute(_AttributesStationId, AttributeTypeInfo.AttributesTypeEnum.Era, 0, attributeNumber))
						Next
						If eraAttributeList.Any Then alternativeAttributes.Add(eraAttributeList)
					End If

					If TagAttributes IsNot Nothing AndAlso TagAttributes.UseAttribute Then
						Dim tagAttributeList As New List(Of ItemAttribute)
						For Each attributeNumber As Integer In TagAttributes.GetSelectedAttributes(.ItemType)
							tagAttributeList.Add(New ItemAttribute(_AttributesStationId, AttributeTypeInfo.AttributesTypeEnum.Tag, 0, attributeNumber))
						Next
						If tagAttributeList.Any Then alternativeAttributes.Add(tagAttributeList)
					End If

					' When no group has entries the property is set to Nothing rather than an
					' empty list, so a cleared selection replaces any earlier filter.
					If alternativeAttributes.Any Then
						.AlternativeAttributes = alternativeAttributes
					Else
						.AlternativeAttributes = Nothing
					End If
				End If
			End With
		End If
	End Sub

End Class
