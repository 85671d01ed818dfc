' Rebuilds the media library's filtered display list when a collection of selected filters
' changes. The handler looks at the first selected filter to decide which kind of filter is in
' play. From it, the handler gathers item types, attribute numbers, a media id range or a script
' flag. It then either narrows the cached search results in memory or runs a new database search.
' A cancellation token source kept in a field lets a later change stop an earlier search that is
' still converting results. The outcome is always assigned to FilteredDisplayItems as a fresh
' collection.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5

Partial Public Class MediaLibraryViewModel
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Because this is an Async Sub, callers cannot await it, and two changes can overlap while one
    ''' is still awaiting the search; the cancellation checks in the search branch exist for that
    ''' case.
    ''' </summary>
    Private Async Sub _SelectedFilters_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)

        ' These accumulators are filled by at most one of the filter branches below, chosen by the
        ' type of the first filter, and read later when filtering or building the search
        ' parameters.
        Dim ByMediaItemType As New List(Of MyriadMediaEngineCore5.MediaItemTypes)
        Dim ByDuration As Tuple(Of Integer, Integer)
        Dim MyMediaIncludeInfo As Boolean
        Dim MatchAllAttributes As Boolean

        Dim __StationAttributes As New List(Of Integer)
        Dim __TimeSlotAttributes As New List(Of Integer)
        Dim __MusicAttributes As New List(Of Integer)
        Dim __SeasonAttributes As New List(Of Integer)
        Dim __EpisodeAttributes As New List(Of Integer)
        Dim __ByYear As New List(Of Short)

        ' A negative attribute station id is clamped to 0 through the property before it is copied
        ' into the search parameters and every ItemAttribute built below.
        If _AttributesStationId < 0 Then AttributesStationId = 0

        ' (0, 0) means no media id range; only a positive first value is treated as a range when
        ' the search parameters are set.
        ByDuration = New Tuple(Of Integer, Integer)(0, 0)

        ' Defaults to filtering the cached results in memory; the first filter's IsSearchResults
        ' flag replaces this default. An empty or foreign sender keeps True with no item types, so
        ' the in-memory filter matches nothing and the display is cleared.
        Dim PopulateData As Boolean = True

        If TypeOf sender Is ObservableCollection(Of Object) Then
            Dim Filters As List(Of Object) = CType(sender, ObservableCollection(Of Object))?.ToList
            If Filters IsNot Nothing AndAlso Filters.Count > 0 Then

                ' Selecting two or more filters makes the search require all attributes; a single
                ' filter requires any. For example, two station attribute filters give
                ' RequiresAll.
                MatchAllAttributes = Filters.Count > 1

                ' Any exception while reading IsSearchResults is swallowed, leaving PopulateData
                ' at True.
                Try
                    If TypeOf (Filters.FirstOrDefault) Is FilterItemBase Then
                        PopulateData = CType(Filters.FirstOrDefault, FilterItemBase).IsSearchResults
                    End If
                Catch ex As Exception
                End Try

                ' Only the first filter's type picks the branch; the Where clauses then drop
                ' selected filters of any other type.
                If TypeOf (Filters.FirstOrDefault) Is MediaFilterItemType Then
                    ByMediaItemType.AddRange(Filters.Where(Function(t) TypeOf t Is MediaFilterItemType).
                                    Select(Function(t) CType(t, MediaFilterItemType).ItemType).ToList)
                ElseIf TypeOf (Filters.FirstOrDefault) Is MediaFilterYear Then
                    ' Each year filter contributes both its year and its item type.
                    __ByYear.AddRange(Filters.Where(Function(t) TypeOf t Is MediaFilterYear).
                                    Select(Function(t) CType(t, MediaFilterYear).Year).ToList)
                    ByMediaItemType.AddRange(Filters.Where(Function(t) TypeOf t Is MediaFilterYear).
                                    Select(Function(t) CType(t, MediaFilterYear).ItemType).ToList)

                ElseIf TypeOf (Filters.FirstOrDefault) Is FilterStationAttribute Then
                    ' Item types come only from filters whose Attribute is set, with duplicates
                    ' removed.
                    ByMediaItemType.AddRange(Filters.Where(Function(a) TypeOf a Is FilterStationAttribute AndAlso CType(a, FilterStationAttribute).Attribute IsNot Nothing).
                                    Select(Function(a) CType(a, FilterStationAttribute).Attribute.ItemType).Distinct.ToList)
                    ' Each attribute number goes into the list for its own type. A Station
                    ' attribute also files its parent under the parent's type. The other types add
                    ' only a Station parent. For example, TimeSlot 3 under Station 2 gives
                    ' TimeSlot {3} and Station {2}.
                    For Each __Attrib As FilterStationAttribute In Filters.Where(Function(f) TypeOf f Is FilterStationAttribute)
                        If __Attrib.Attribute IsNot Nothing Then
                            If __Attrib.Attribute.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Station Then
                                __StationAttributes.Add(__Attrib.Attribute.AttributeNumber)
                                'Check to see if there is a parent station attribute
                                Dim __ParentAttribute As FilterStationAttribute = __Attrib.GetParentStationAttribute()
                                ' Without a parent, the station number is still kept and the loop
                                ' moves to the next filter.
                                If __ParentAttribute Is Nothing Then Continue For
                                If __ParentAttribute.Attribute.AttributeType = AttributeTypeInfo.AttributesTypeEnum.TimeSlot Then
                                    __TimeSlotAttributes.Add(__ParentAttribute.Attribute.AttributeNumber)
                                ElseIf __ParentAttribute.Attribute.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Season Then
                                    __SeasonAttributes.Add(__ParentAttribute.Attribute.AttributeNumber)
                                ElseIf __ParentAttribute.Attribute.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Music Then
                                    __MusicAttributes.Add(__ParentAttribute.Attribute.AttributeNumber)
                                ElseIf __ParentAttribute.Attribute.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Episode Then
                                    __EpisodeAttributes.Add(__ParentAttribute.Attribute.AttributeNumber)
                                End If
                            ElseIf __Attrib.Attribute.AttributeType = AttributeTypeInfo.AttributesTypeEnum.TimeSlot Then
                                __TimeSlotAttributes.Add(__Attrib.Attribute.AttributeNumber)
                                'Check to see if there is a parent station attribute
                                Dim __ParentAttribute As FilterStationAttribute = __Attrib.GetParentStationAttribute()
                                If __ParentAttribute IsNot Nothing AndAlso __ParentAttribute.Attribute.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Station Then
                                    __StationAttributes.Add(__ParentAttribute.Attribute.AttributeNumber)
                                End If
                            ElseIf __Attrib.Attribute.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Music Then
                                __MusicAttributes.Add(__Attrib.Attribute.AttributeNumber)
                                'Check to see if there is a parent station attribute
                                Dim __ParentAttribute As FilterStationAttribute = __Attrib.GetParentStationAttribute()
                                If __ParentAttribute IsNot Nothing AndAlso __ParentAttribute.Attribute.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Station Then
                                    __StationAttributes.Add(__ParentAttribute.Attribute.AttributeNumber)
                                End If
                            ElseIf __Attrib.Attribute.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Season Then
                                __SeasonAttributes.Add(__Attrib.Attribute.AttributeNumber)
                                'Check to see if there is a parent station attribute
                                Dim __ParentAttribute As FilterStationAttribute = __Attrib.GetParentStationAttribute()
                                If __ParentAttribute IsNot Nothing AndAlso __ParentAttribute.Attribute.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Station Then
                                    __StationAttributes.Add(__ParentAttribute.Attribute.AttributeNumber)
                                End If
                            ElseIf __Attrib.Attribute.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Episode Then
                                __EpisodeAttributes.Add(__Attrib.Attribute.AttributeNumber)
                                'Check to see if there is a parent station attribute
                                Dim __ParentAttribute As FilterStationAttribute = __Attrib.GetParentStationAttribute()
                                If __ParentAttribute IsNot Nothing AndAlso __ParentAttribute.Attribute.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Station Then
                                    __StationAttributes.Add(__ParentAttribute.Attribute.AttributeNumber)
                                End If
                            End If
                        End If
                    Next
                ElseIf TypeOf (Filters.FirstOrDefault) Is FilterAttributeType Then
                    ' Attribute-type filters give their distinct item types. Only Station and
                    ' TimeSlot types also add a required attribute, using the number -1; other
                    ' types add just their item type.
                    ByMediaItemType.AddRange(Filters.Where(Function(a) TypeOf a Is FilterAttributeType).
                                    Select(Function(a) CType(a, FilterAttributeType).ItemType).Distinct.ToList)
                    For Each __Filter As FilterAttributeType In Filters.Where(Function(f) TypeOf f Is FilterAttributeType)
                        If __Filter.AttributeType.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Station Then
                            __StationAttributes.Add(-1)
                        ElseIf __Filter.AttributeType.AttributeType = AttributeTypeInfo.AttributesTypeEnum.TimeSlot Then
                            __TimeSlotAttributes.Add(-1)
                        End If
                    Next
                ElseIf TypeOf (Filters.FirstOrDefault) Is FilterMyMedia Then
                    ' The My Media filter's StartId and EndId are carried in ByDuration and later
                    ' become the override media id range when StartId is positive.
                    Dim __MyMedia As FilterMyMedia = CType(Filters.FirstOrDefault, FilterMyMedia)
                    ByDuration = New Tuple(Of Integer, Integer)(__MyMedia.StartId, __MyMedia.EndId)
                    __MyMedia = Nothing
                ElseIf TypeOf (Filters.FirstOrDefault) Is MediaFilterScript Then
                    Dim __MyScript As MediaFilterScript = CType(Filters.FirstOrDefault, MediaFilterScript)
                    ' The script filter sets the include-info mode. In memory it keeps zero-length
                    ' Information items; in the database search it forces zero duration and keeps
                    ' only items with notes.
                    MyMediaIncludeInfo = True
                End If
            End If
        End If

        Dim __MediaItems As List(Of MediaItemViewModel)

        If PopulateData Then
            'click filters dont reload the search
            If _AllSearchResults IsNot Nothing Then
                ' ToList takes a snapshot of the cached results, so the filtering below does not
                ' enumerate the live collection.
                Dim __InfoList As List(Of MediaItemViewModel) = _AllSearchResults.ToList()

                'Check for any information that was stored with this
                If MyMediaIncludeInfo = True Then
                    'Grab the plain text
                    __MediaItems = __InfoList.Where(Function(m) m.TotalLength = TimeSpan.Zero AndAlso m.EquivalentItemType = MyriadMediaEngineCore5.MyriadItemTypes.Information).ToList()
                Else
                    ' Keeps only items whose type was collected. If no type was collected, for
                    ' example when every selected attribute filter had no Attribute, the result is
                    ' empty.
                    __MediaItems = __InfoList.Where(Function(m) ByMediaItemType.Contains(m.ItemType)).
                            Select(Function(m) m).
                            ToList()
                End If
            Else
                ' With no cached results, the display is cleared and nothing is searched.
                FilteredDisplayItems = New MediaItemsViewModel()
                Return
            End If
        Else
            ' Cancelling the previous source stops an earlier call still looping over its results.
            ' That call checks its own captured token and returns without touching
            ' FilteredDisplayItems.
            If _AllItemsPopulationCancellationSource IsNot Nothing Then _AllItemsPopulationCancellationSource.Cancel()

            ' If there is no database object, this empty list is what ends up displayed.
            __MediaItems = New List(Of MediaItemViewModel)

            If _MyriadDatabaseBasic IsNot Nothing Then
                _AllItemsPopulationCancellationSource = New Threading.CancellationTokenSource
                ' The token is captured locally so the checks below follow this call's source even
                ' after a later call replaces the field.
                Dim __CancellationToken As Threading.CancellationToken = _AllItemsPopulationCancellationSource.Token

                Dim __SearchMediaParams = New SearchMediaParams()

                With __SearchMediaParams
                    .AttributesStationId = _AttributesStationId
                    .CancellationToken = __CancellationToken

                    ' For example, a range of (100, 250) sets the overrides to 100 and 250. Any
                    ' range starting at 0 or below resets both to 0.
                    If ByDuration.Item1 > 0 Then
                        .OverrideFirstMediaId = ByDuration.Item1
                        .OverrideLastMediaId = ByDuration.Item2
                    Else
                        .OverrideFirstMediaId = 0
                        .OverrideLastMediaId = 0
                    End If
                    ' ForceItemTypes is left at its default unless at least one item type was
                    ' collected.
                    If ByMediaItemType.Count <> 0 Then .ForceItemTypes = ByMediaItemType
                    .RequiredAttributesMode = If(
                        MatchAllAttributes,
                        MyriadDatabaseCore5.SearchMediaParams.RequiredModeEnum.RequiresAll,
                        MyriadDatabaseCore5.SearchMediaParams.RequiredModeEnum.RequiresAny)
                    ' Each collected number becomes a required attribute of its type for the
                    ' attribute station, so the five lists map one-to-one onto the required
                    ' attribute types.
                    If __StationAttributes.Count <> 0 Then
                        For Each att In __StationAttributes
                            .RequiredAttributes.Add(New ItemAttribute(_AttributesStationId, AttributeTypeInfo.AttributesTypeEnum.Station, 1, att))
                        Next
                    End If
                    If __TimeSlotAttributes.Count <> 0 Then
                        For Each att In __TimeSlotAttributes
                            .RequiredAttributes.Add(New ItemAttribute(_AttributesStationId, AttributeTypeInfo.AttributesTypeEnum.TimeSlot, 1, att))
                        Next
                    End If
                    If __MusicAttributes.Count <> 0 Then
                        For Each att In __MusicAttributes
                            .RequiredAttributes.Add(New ItemAttribute(_AttributesStationId, AttributeTypeInfo.AttributesTypeEnum.Music, 1, att))
                        Next
                    End If
                    If __SeasonAttributes.Count <> 0 Then
                        For Each att In __SeasonAttributes
                            .RequiredAttributes.Add(New ItemAttribute(_AttributesStationId, AttributeTypeInfo.AttributesTypeEnum.Season, 1, att))
                        Next
                    End If
                    If __EpisodeAttributes.Count <> 0 Then
                        For Each att In __EpisodeAttributes
                            .RequiredAttributes.Add(New ItemAttribute(_AttributesStationId, AttributeTypeInfo.AttributesTypeEnum.Episode, 1, att))
                        Next
                    End If

                    ' Full attributes and scheduling data are always requested; ShowExtraFields
                    ' adds full notes, which the script mode's notes check relies on.
                    .AdditionalInfo = .AdditionalInfo Or MediaItem.AdditionalInfoEnum.FullAttributes Or
                          MediaItem.AdditionalInfoEnum.ItemScheduling
                    If ShowExtraFields Then
                        .AdditionalInfo = .AdditionalInfo Or MediaItem.AdditionalInfoEnum.FullNotes Or
                          MediaItem.AdditionalInfoEnum.ItemScheduling
                    End If
                    .BypassDateHourRestrictions = SearchMediaParams.BypassDateHourRestrictions

                    ' Zero duration with a zero range, and range matching switched on, limits the
                    ' search to zero-length items for the script filter.
                    If MyMediaIncludeInfo = True Then
                        .SearchDuration = TimeSpan.Zero
                        .SearchDurationRange = TimeSpan.Zero
                        .UseSearchDurationRange = True
                    End If
                End With

                Dim SearchMediaResults As IMedia.SearchMediaResults =
                            Await _MyriadMediaBase?.SearchMediaAsync(__SearchMediaParams)
                ' When the search returns nothing, the result limit is reset to 0 and the method
                ' returns, leaving the current display unchanged.
                If SearchMediaResults?.Items Is Nothing Then
                    NumberOfResultsLimitedTo = 0
                    Return
                End If

                ' Station settings are loaded before the conversion loop; Max floors a negative
                ' station id at 0.
                _MyriadDatabaseBasic.GetStationSettings(Max(StationId, 0), True)

                For Each __MediaItem As MediaItem In SearchMediaResults.Items
                    ' In script mode, items without notes are skipped before any view model is
                    ' built.
                    If MyMediaIncludeInfo = True Then
                        If __MediaItem.HasNotes Then
                        Else
                            Continue For
                        End If
                    End If
                    Dim ResultMediaItemViewModel As New MediaItemViewModel(__MediaItem, False)
                    ' Each view model is completed from the database using both the station id and
                    ' the attribute station id.
                    DbCoreShared.SetMediaItemViewModelFromDatabase(ResultMediaItemViewModel, _MyriadDatabaseBasic, _StationId, _AttributesStationId)

                    __MediaItems.Add(ResultMediaItemViewModel)
                    ' Checking after each item lets a superseded call stop partway; returning here
                    ' leaves the previous display in place.
                    If __CancellationToken.IsCancellationRequested Then Return
                Next
                ' A second check covers cancellation that arrives after the last item, so a stale
                ' limit and list are never published.
                If __CancellationToken.IsCancellationRequested Then Return
                ' The result limit is published only for a search that finished without being
                ' cancelled.
                NumberOfResultsLimitedTo = SearchMediaResults.NumberOfResultsLimitedTo
            End If
        End If

        ' The new collection is filled completely before being assigned in one step, so
        ' FilteredDisplayItems never holds a partly built list.
        Dim NewFilteredDisplayItems = New MediaItemsViewModel()
        For Each __ResultItemViewModel In __MediaItems
            NewFilteredDisplayItems.Add(__ResultItemViewModel)
        Next

        FilteredDisplayItems = NewFilteredDisplayItems
    End Sub
End Class
