' Turns a media search result into per-item view models and a filter tree for browsing those
' results. SetSearchResults wraps each returned item in a MediaItemViewModel filled from the
' station database. It then groups the wrapped items by media item type and, within each type, by
' category, type, gender, era, tag and first release year, adding a node only for values the
' results actually contain. The Show...Fields properties decide which of the non-category groups
' appear, and DefaultSelectedStationAttribute picks the node to select and expand.
' _AllSearchResults, the SearchResultsTree items, SelectedFilters and NumberOfResultsLimitedTo are
' shared state that each call rebuilds, and an empty or missing result raises
' SelectedMediaItemChangedEvent with Nothing.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports Xceed.Wpf.Toolkit

Partial Public Class MediaLibraryViewModel
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Rebuilds all search-result state from searchResults; a Nothing argument or Nothing Items
    ''' takes the Else branch, which clears the list of results.
    ''' </summary>
    Private Sub SetSearchResults(searchResults As IMedia.SearchMediaResults)
        ' Resets a negative attributes station id through the property before any database lookups
        ' below use _AttributesStationId.
        If (_AttributesStationId < 0) Then
            AttributesStationId = 0
        End If
        ' The null-conditional operator sends both a Nothing searchResults and a result with
        ' Nothing Items to the Else branch.
        If (searchResults?.Items IsNot Nothing) Then
            Dim items = searchResults.Items
            ' The old list is emptied before being replaced, so any holder of the previous
            ' reference also sees it as empty.
            If (_AllSearchResults IsNot Nothing) Then
                _AllSearchResults.Clear()
            End If
            _AllSearchResults = New List(Of MediaItemViewModel)
            ' Items are only wrapped when settings exist for the station (clamped to at least 0);
            ' otherwise _AllSearchResults stays empty, the tree below ends up empty, and the event
            ' at the end still fires.
            If (_MyriadDatabaseBasic?.GetStationSettings(Max(StationId, 0), True) IsNot Nothing) Then
                For Each item In items
                    Dim tmp As New MediaItemViewModel(item, False)
                    ' Fills each wrapped item from the database using the station id and the
                    ' attributes station id clamped to at least 0.
                    DbCoreShared.SetMediaItemViewModelFromDatabase(tmp, _MyriadDatabaseBasic, _StationId, Max(_AttributesStationId, 0))
                    _AllSearchResults.Add(tmp)
                Next
            End If
            Dim defaultSelectedFilter As FilterItemBase = Nothing
            'build search filter tree
            Dim items1 As ObservableCollection(Of FilterItemBase) = SearchResultsTree.Items
            ' The existing tree is cleared in place rather than replaced, so the SearchResultsTree
            ' instance stays the same across calls.
            items1.Clear()
            ' This array fixes the top-level order of the tree; a type with no results gets no
            ' node.
            For Each mediaItemType As MediaItemTypes In {MediaItemTypes.Category, MediaItemTypes.Type, MediaItemTypes.AVFile, MediaItemTypes.Credit, MediaItemTypes.Exception, MediaItemTypes.Playlist}
                ' A deferred LINQ query, re-run over _AllSearchResults each time it is enumerated
                ' below.
                Dim allItemsOfMediaItemType = _AllSearchResults.Where(Function(i) i.MediaItem.ItemType = mediaItemType)
                If (HasItems(allItemsOfMediaItemType)) Then
                    ' The type-level node's label is "All " plus the enum description with "s"
                    ' appended.
                    Dim filterItemTypeLevel As MediaFilterItemType = New MediaFilterItemType(mediaItemType, $"All {mediaItemType.EnumDescription}s") With {.IsSearchResults = True}
                    Dim filterItemCurrentLevel As FilterItemBase = filterItemTypeLevel
                    ' OrderBy before Distinct keeps the numbers ascending because Distinct keeps
                    ' first occurrences in order; for example, category numbers 5, 2, 5 give 2, 5.
                    Dim allCategoriesWithItemType = allItemsOfMediaItemType.Where(Function(i) i.CategoryAttribute IsNot Nothing).OrderBy(Function(i) i.CategoryAttribute.AttributeNumber).Select(Function(i) i.CategoryAttribute.AttributeNumber).Distinct
                    Dim allTypesWithItemType = allItemsOfMediaItemType.Where(Function(i) i.HasTypeAttribute).OrderBy(Function(i) i.TypeAttribute.AttributeNumber).Select(Function(i) i.TypeAttribute.AttributeNumber).Distinct
                    ' The extra "All" category node is only inserted when type fields are shown
                    ' and at least one item of this type has a type attribute.
                    Dim showTypeLevel As Boolean = ((ShowTypeFields) AndAlso (allTypesWithItemType.Any()))
                    Dim allGendersWithItemType = allItemsOfMediaItemType.Where(Function(i) i.HasGenderAttribute).OrderBy(Function(i) i.GenderAttribute.AttributeNumber).Select(Function(i) i.GenderAttribute.AttributeNumber).Distinct
                    Dim allErasWithItemType = allItemsOfMediaItemType.Where(Function(i) i.HasEraAttribute).OrderBy(Function(i) i.EraAttribute.AttributeNumber).Select(Function(i) i.EraAttribute.AttributeNumber).Distinct
                    ' SelectMany pairs each item with each of its tag attributes, and Nothing tags
                    ' are dropped; the numbers are not sorted, so tags [3, 1] and [1, 4] give 3,
                    ' 1, 4.
                    Dim allTagsWithItemType = allItemsOfMediaItemType.Where(Function(i) i.HasTagAttributes).SelectMany(Function(i) i.TagAttributes, Function(i, a) New With {i, a}).Where(Function(a) a.a IsNot Nothing).Select(Function(a) a.a.AttributeNumber).Distinct
                    Dim showTagsLevel As Boolean = ((ShowTypeFields) AndAlso (allTagsWithItemType.Any()))
                    ' Unlike the other groups, the category group is not gated by a Show flag and
                    ' is built whenever any item has a category.
                    If (HasItems(allCategoriesWithItemType)) Then
                        ' Categories go under an expanded "All <category description>" node when
                        ' the type level is shown; otherwise filterItemCurrentLevel still points
                        ' at the type-level node and categories attach directly to it.
                        If (showTypeLevel) Then
                            Dim allValuesText As String = _MyriadDatabaseBasic.GetAttributeTypeDescription(AttributeTypeInfo.AttributesTypeEnum.Category, True)
                            Dim filterAllValues As FilterItemBase = New FilterAttributeType(mediaItemType, New AttributeTypeInfo(AttributeTypeInfo.AttributesTypeEnum.Category, $"All {allValuesText}")) With {.IsSearchResults = True, .IsExpanded = True}
                            filterItemCurrentLevel = filterAllValues
                            filterItemTypeLevel.Items.Add(filterItemCurrentLevel)
                        End If
                        ' Each category number is looked up as a station attribute of this media
                        ' item type; numbers with no attribute in the database produce no node.
                        For Each categoryNumber As Integer In allCategoriesWithItemType
                            Dim filterAttributeCategory As FilterItemBase
                            Dim attributeCategory = _MyriadDatabaseBasic.GetStationAttribute(_AttributesStationId, mediaItemType, AttributeTypeInfo.AttributesTypeEnum.Category, categoryNumber)
                            If (attributeCategory IsNot Nothing) Then
                                filterAttributeCategory = New FilterStationAttribute(attributeCategory) With {.IsSearchResults = True, .ItemsLoaded = True}
                                ' With type fields shown, each category node gets child nodes for
                                ' the type numbers found on items in that category, ascending,
                                ' each holding a weak reference back to the category node.
                                If (ShowTypeFields) Then
                                    For Each typeNumber As Integer In allItemsOfMediaItemType.Where(Function(i) (i.CategoryAttribute IsNot Nothing) AndAlso i.HasTypeAttribute AndAlso (i.CategoryAttribute.AttributeNumber = categoryNumber)).OrderBy(Function(i) i.TypeAttribute.AttributeNumber).Select(Function(i) i.TypeAttribute.AttributeNumber).Distinct
                                        filterAttributeCategory.Items.Add(New FilterStationAttribute(_MyriadDatabaseBasic.GetStationAttribute(_AttributesStationId, mediaItemType, AttributeTypeInfo.AttributesTypeEnum.Type, typeNumber)) With {.IsSearchResults = True, .ParentFilterItem = New WeakReference(Of FilterItemBase)(filterAttributeCategory)})
                                    Next
                                End If
                                ' The category node is attached to whichever level was chosen
                                ' above, either the "All" node or the type-level node.
                                filterItemCurrentLevel.Items.Add(filterAttributeCategory)
                                ' A node becomes the default selection only when item type,
                                ' attribute type and attribute number all match; since numbers are
                                ' distinct within a type, at most one node matches.
                                If ((DefaultSelectedStationAttribute IsNot Nothing) AndAlso (DefaultSelectedStationAttribute.ItemType = mediaItemType) AndAlso (DefaultSelectedStationAttribute.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Category) AndAlso (DefaultSelectedStationAttribute.AttributeNumber = categoryNumber)) Then
                                    defaultSelectedFilter = filterAttributeCategory
                                End If
                            End If
                        Next
                    End If
                    ' Resetting to the type-level node makes the Type group a sibling of the
                    ' category group instead of a child of the category "All" node that
                    ' filterItemCurrentLevel may still point at.
                    If (ShowTypeFields) Then
                        filterItemCurrentLevel = filterItemTypeLevel
                        If (HasItems(allTypesWithItemType)) Then
                            Dim allValuesText As String = _MyriadDatabaseBasic.GetAttributeTypeDescription(AttributeTypeInfo.AttributesTypeEnum.Type, True)
                            filterItemCurrentLevel = New FilterAttributeType(mediaItemType, New AttributeTypeInfo(AttributeTypeInfo.AttributesTypeEnum.Type, $"All {allValuesText}"))
                            filterItemTypeLevel.Items.Add(filterItemCurrentLevel)
                            ' The Type group mirrors the category group: one node per type number,
                            ' each listing the category numbers that co-occur with that type,
                            ' ascending.
                            For Each typeNumber As Integer In allTypesWithItemType
                                Dim filterAttributeType As FilterItemBase
                                Dim attributeType = _MyriadDatabaseBasic.GetStationAttribute(_AttributesStationId, mediaItemType, AttributeTypeInfo.AttributesTypeEnum.Type, typeNumber)
                                If (attributeType IsNot Nothing) Then
                                    filterAttributeType = New FilterStationAttribute(attributeType) With {.IsSearchResults = True, .ItemsLoaded = True}
                                    ' Only items that have both a type and a category contribute
                                    ' child categories here.
                                    For Each categoryNumber As Integer In allItemsOfMediaItemType.Where(Function(i) i.HasTypeAttribute AndAlso (i.CategoryAttribute IsNot Nothing) AndAlso (i.TypeAttribute.AttributeNumber = typeNumber)).OrderBy(Function(i) i.CategoryAttribute.AttributeNumber).Select(Function(i) i.CategoryAttribute.AttributeNumber).Distinct
                                        filterAttributeType.Items.Add(New FilterStationAttribute(_MyriadDatabaseBasic.GetStationAttribute(_AttributesStationId, mediaItemType, AttributeTypeInfo.AttributesTypeEnum.Category, categoryNumber)) With {.IsSearchResults = True, .ParentFilterItem = New WeakReference(Of FilterItemBase)(filterAttributeType)})
                                    Next
                                    filterItemCurrentLevel.Items.Add(filterAttributeType)
                                    If ((DefaultSelectedStationAttribute IsNot Nothing) AndAlso (DefaultSelectedStationAttribute.ItemType = mediaItemType) AndAlso (DefaultSelectedStationAttribute.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Type) AndAlso (DefaultSelectedStationAttribute.AttributeNumber = typeNumber)) Then
                                        defaultSelectedFilter = filterAttributeType
                                    End If
                                End If
                            Next
                        End If
                    End If
                    ' The Gender group is built the same way, under its own "All" node added to
                    ' the type-level node.
                    If (ShowGenderFields) Then
                        filterItemCurrentLevel = filterItemTypeLevel
                        If (HasItems(allGendersWithItemType)) Then
                            Dim allValuesText As String = _MyriadDatabaseBasic.GetAttributeTypeDescription(AttributeTypeInfo.AttributesTypeEnum.Gender, True)
                            filterItemCurrentLevel = New FilterAttributeType(mediaItemType, New AttributeTypeInfo(AttributeTypeInfo.AttributesTypeEnum.Gender, $"All {allValuesText}"))
                            filterItemTypeLevel.Items.Add(filterItemCurrentLevel)
                            For Each genderNumber As Integer In allGendersWithItemType
                                Dim filterAttributeGender As FilterItemBase
                                Dim attributeGender = _MyriadDatabaseBasic.GetStationAttribute(_AttributesStationId, mediaItemType, AttributeTypeInfo.AttributesTypeEnum.Gender, genderNumber)
                                If (attributeGender IsNot Nothing) Then
                                    filterAttributeGender = New FilterStationAttribute(attributeGender) With {.IsSearchResults = True, .ItemsLoaded = True}
                                    ' The children of each gender node are the category numbers of
                                    ' items carrying that gender number, ascending.
                                    For Each categoryNumber As Integer In allItemsOfMediaItemType.Where(Function(i) i.GenderAttribute.AttributeNumber = genderNumber).OrderBy(Function(i) i.CategoryAttribute.AttributeNumber).Select(Function(i) i.CategoryAttribute.AttributeNumber).Distinct
                                        filterAttributeGender.Items.Add(New FilterStationAttribute(_MyriadDatabaseBasic.GetStationAttribute(_AttributesStationId, mediaItemType, AttributeTypeInfo.AttributesTypeEnum.Category, categoryNumber)) With {.IsSearchResults = True, .ParentFilterItem = New WeakReference(Of FilterItemBase)(filterAttributeGender)})
                                    Next
                                    filterItemCurrentLevel.Items.Add(filterAttributeGender)
                                    If ((DefaultSelectedStationAttribute IsNot Nothing) AndAlso (DefaultSelectedStationAttribute.ItemType = mediaItemType) AndAlso (DefaultSelectedStationAttribute.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Gender) AndAlso (DefaultSelectedStationAttribute.AttributeNumber = genderNumber)) Then
                                        defaultSelectedFilter = filterAttributeGender
                                    End If
                                End If
                            Next
                        End If
                    End If
                    ' The Era group follows the same pattern as Gender, with its own "All" node on
                    ' the type-level node.
                    If (ShowEraFields) Then
                        filterItemCurrentLevel = filterItemTypeLevel
                        If (HasItems(allErasWithItemType)) Then
                            Dim allValuesText As String = _MyriadDatabaseBasic.GetAttributeTypeDescription(AttributeTypeInfo.AttributesTypeEnum.Era, True)
                            filterItemCurrentLevel = New FilterAttributeType(mediaItemType, New AttributeTypeInfo(AttributeTypeInfo.AttributesTypeEnum.Era, $"All {allValuesText}"))
                            filterItemTypeLevel.Items.Add(filterItemCurrentLevel)
                            For Each eraNumber As Integer In allErasWithItemType
                                Dim filterAttributeEra As FilterItemBase
                                Dim attributeEra = _MyriadDatabaseBasic.GetStationAttribute(_AttributesStationId, mediaItemType, AttributeTypeInfo.AttributesTypeEnum.Era, eraNumber)
                                If (attributeEra IsNot Nothing) Then
                                    filterAttributeEra = New FilterStationAttribute(attributeEra) With {.IsSearchResults = True, .ItemsLoaded = True}
                                    ' The children of each era node are the category numbers of
                                    ' items carrying that era number, ascending.
                                    For Each categoryNumber As Integer In allItemsOfMediaItemType.Where(Function(i) i.EraAttribute.AttributeNumber = eraNumber).OrderBy(Function(i) i.CategoryAttribute.AttributeNumber).Select(Function(i) i.CategoryAttribute.AttributeNumber).Distinct
                                        filterAttributeEra.Items.Add(New FilterStationAttribute(_MyriadDatabaseBasic.GetStationAttribute(_AttributesStationId, mediaItemType, AttributeTypeInfo.AttributesTypeEnum.Category, categoryNumber)) With {.IsSearchResults = True, .ParentFilterItem = New WeakReference(Of FilterItemBase)(filterAttributeEra)})
                                    Next
                                    filterItemCurrentLevel.Items.Add(filterAttributeEra)
                                    If ((DefaultSelectedStationAttribute IsNot Nothing) AndAlso (DefaultSelectedStationAttribute.ItemType = mediaItemType) AndAlso (DefaultSelectedStationAttribute.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Era) AndAlso (DefaultSelectedStationAttribute.AttributeNumber = eraNumber)) Then
                                        defaultSelectedFilter = filterAttributeEra
                                    End If
                                End If
                            Next
                        End If
                    End If
                    ' The Tag group is flat: tag nodes have no child nodes, unlike the other
                    ' attribute groups.
                    If (ShowTagFields) Then
                        filterItemCurrentLevel = filterItemTypeLevel
                        If (HasItems(allTagsWithItemType)) Then
                            Dim allValuesText As String = _MyriadDatabaseBasic.GetAttributeTypeDescription(AttributeTypeInfo.AttributesTypeEnum.Tag, True)
                            filterItemCurrentLevel = New FilterAttributeType(mediaItemType, New AttributeTypeInfo(AttributeTypeInfo.AttributesTypeEnum.Tag, $"All {allValuesText}"))
                            filterItemTypeLevel.Items.Add(filterItemCurrentLevel)
                            ' Tag nodes follow the first-appearance order produced by the
                            ' SelectMany query, not numeric order.
                            For Each tagNumber As Integer In allTagsWithItemType
                                Dim attributeTag = _MyriadDatabaseBasic.GetStationAttribute(_AttributesStationId, mediaItemType, AttributeTypeInfo.AttributesTypeEnum.Tag, tagNumber)
                                If (attributeTag IsNot Nothing) Then
                                    Dim filterAttributeTag As FilterItemBase = New FilterStationAttribute(attributeTag) With {.IsSearchResults = True, .ItemsLoaded = True}
                                    filterItemCurrentLevel.Items.Add(filterAttributeTag)
                                    If ((DefaultSelectedStationAttribute IsNot Nothing) AndAlso (DefaultSelectedStationAttribute.ItemType = mediaItemType) AndAlso (DefaultSelectedStationAttribute.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Tag) AndAlso (DefaultSelectedStationAttribute.AttributeNumber = tagNumber)) Then
                                        defaultSelectedFilter = filterAttributeTag
                                    End If
                                End If
                            Next
                        End If
                    End If
                    'create filter years and add to filter items
                    filterItemCurrentLevel = filterItemTypeLevel
                    ' Items without a FirstReleaseYear are skipped; the remaining years are
                    ' ascending and distinct, so 1999, 1985, 1999 gives 1985, 1999.
                    Dim allYearNumbersInItemType = allItemsOfMediaItemType.Where(Function(i) i.MediaItem.FirstReleaseYear.HasValue).OrderBy(Function(i) i.MediaItem.FirstReleaseYear).Select(Function(i) i.MediaItem.FirstReleaseYear).Distinct
                    If (HasItems(allYearNumbersInItemType)) Then
                        ' The "All Years" parent carries year 0, and each child node's label is
                        ' the year's text with the year as its value.
                        Dim filterYears As FilterYear = New MediaFilterYear("All Years", 0, mediaItemType) With {.IsSearchResults = True}
                        With filterYears.Items
                            For Each yearNumber As Short? In allYearNumbersInItemType
                                .Add(New MediaFilterYear(yearNumber.ToString, yearNumber.Value, mediaItemType) With {.IsSearchResults = True})
                            Next
                        End With
                        filterItemCurrentLevel.Items.Add(filterYears)
                    End If
                    ' The type-level node is added to the tree only after all of its groups are
                    ' built.
                    items1.Add(filterItemTypeLevel)
                End If
            Next

            ' A new collection is assigned on each call instead of editing the current
            ' SelectedFilters.
            Dim selectedItems As ObservableCollection(Of Object) = New ObservableCollection(Of Object)
            If (defaultSelectedFilter IsNot Nothing) Then
                defaultSelectedFilter.IsExpanded = True
                selectedItems.Add(defaultSelectedFilter)
            End If
            ' With no matching default attribute, the tree root itself becomes the selection, so
            ' SelectedFilters always has exactly one entry after this branch.
            If (selectedItems.Count = 0) Then
                selectedItems.Add(SearchResultsTree)
            End If
            SelectedFilters = selectedItems

            ' The result's limit on the number of returned items is passed through unchanged.
            NumberOfResultsLimitedTo = searchResults.NumberOfResultsLimitedTo
        Else
            ' In this branch the filter tree and SelectedFilters are left as they were; only the
            ' list, the displayed items and the limit are reset.
            If (_AllSearchResults IsNot Nothing) Then
                _AllSearchResults.Clear()
            End If
            _AllSearchResults = Nothing
            ' Displayed items are replaced with an empty MediaItemsViewModel.
            FilteredDisplayItems = New MediaItemsViewModel
            NumberOfResultsLimitedTo = 0
        End If
        ' Fires for a missing result, an empty one, or one whose items were skipped because no
        ' station settings were found, passing Nothing to signal that no item is selected.
        If ((_AllSearchResults Is Nothing) OrElse (_AllSearchResults.Count = 0)) Then
            RaiseEvent SelectedMediaItemChangedEvent(Me, Nothing)
        End If
    End Sub
End Class
