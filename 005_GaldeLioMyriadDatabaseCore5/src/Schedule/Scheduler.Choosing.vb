Imports System.ComponentModel
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5.Schedule.Rules
Imports GaldeLio.MyriadMediaEngineCore5

Namespace Schedule

    Partial Public Class Scheduler
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Reads what every choice needs: whether schedule-plus features are on, the station's
        ''' default rules (new default rules when it has none) and the station's attributes for the
        ''' runs and separations of songs and links. reloadItemCounts also rereads the number of
        ''' items in each category, which is otherwise read once.
        ''' </summary>
        Public Async Function LoadFromDatabaseAsync(Optional reloadItemCounts As Boolean = False, Optional silentMode As Boolean = False) As Task
            ' With no storage or database the method returns at once, so the default rules, the
            ' caches and the adjacent information keep whatever they held before.
            If _Storage?.MyriadDatabase Is Nothing Then Return
            Dim database = _Storage.MyriadDatabase
            ' Item counts are keyed by the attributes station, not the playout station. They are
            ' read only the first time, unless reloadItemCounts forces a fresh read.
            If reloadItemCounts OrElse Not _Storage.AllStationsItemCountPerCategory.ContainsKey(_AttributesStationId) Then
                _Storage.ReadStationsItemCounts(_AttributesStationId, silentMode)
            End If
            ' The schedule-plus flag is read before the default rules because the fallback rules
            ' built below depend on it.
            IsSchedulePlusEnabled = Await database.IsStationFeatureEnabledAsync(_StationId, Stations.EnablerCodeFeaturesFlags.SchedulePlus)
            _DefaultStationRules = Await _Storage.ReadDefaultStationRulesAsync(_StationId, silentMode)
            ' When the station has no stored default rules, new ones are built with the
            ' schedule-plus flag just read, so _DefaultStationRules is never left as Nothing here.
            If _DefaultStationRules Is Nothing Then _DefaultStationRules = _Storage.GetNewStationRules(_StationId, IsSchedulePlusEnabled, True)
            ' Clearing after the default rules are loaded means no media item, history or clock
            ' rule read under the earlier settings is reused.
            ClearCachesAndRules()
            ' The previous and next information for songs and links is reset as one step under the
            ' adjacency lock.
            SyncLock _AdjacentInformationLock
                InitialiseAdjacentInformation(_PreviousSongInformation, MyriadItemTypes.Song)
                InitialiseAdjacentInformation(_NextSongInformation, MyriadItemTypes.Song)
                InitialiseAdjacentInformation(_PreviousLinkInformation, MyriadItemTypes.Link)
                InitialiseAdjacentInformation(_NextLinkInformation, MyriadItemTypes.Link)
            End SyncLock
        End Function

        ''' <summary>Forgets the media items, play histories and clock rules read so far; the default rules stay.</summary>
        Public Sub ClearCachesAndRules()
            ' The media cache is locked on itself, as in GetOrReadMediaItemFromCache. The history
            ' and rule caches below are cleared without a lock.
            SyncLock _MediaItemCache
                _MediaItemCache.Clear()
            End SyncLock
            For Each cache In {_MediaItemHistoryCache, _ItemTitleHistoryCache, _ArtistHistoryCache, _ItemTitleAdjacentDayHistoryCache, _ArtistAdjacentDayHistoryCache, _AlbumHistoryCache}
                cache.Clear()
            Next
            _StationRulesCache.Clear()
            _PerClockStationRulesCache.Clear()
        End Sub

        Private Function GetOrReadMediaItemFromCache(mediaId As Integer, attributesStationId As Integer, silentMode As Boolean) As MediaItem
            ' Ids of zero or less, and a missing database, give Nothing without any read.
            If mediaId <= 0 OrElse _Storage?.MyriadDatabase Is Nothing Then Return Nothing
            Dim cached As MediaItem = Nothing
            ' The lock covers only the lookup, not the database read. Two threads missing the same
            ' id may both read it, and the last one stored is kept.
            SyncLock _MediaItemCache
                If _MediaItemCache.TryGetValue(mediaId, cached) Then Return cached
            End SyncLock
            cached = _Storage.MyriadDatabase.Media.ReadItem(mediaId, attributesStationId, MediaItem.AdditionalInfoEnum.Full, True, silentMode)
            ' A read that returns Nothing is not cached, so the next call for that id tries the
            ' database again.
            If cached IsNot Nothing Then
                SyncLock _MediaItemCache
                    _MediaItemCache(mediaId) = cached
                End SyncLock
            End If
            Return cached
        End Function

        Private Shared Sub AddToRejectedItems(rejectedItems As List(Of RejectedItem), rejection As RejectedItem)
            ' A null list lets callers that do not collect rejections pass Nothing. A null
            ' rejection means the item passed and is not added.
            If rejectedItems IsNot Nothing AndAlso rejection IsNot Nothing Then rejectedItems.Add(rejection)
        End Sub

        ''' <summary>Link or song rule number of a rule kind (12 min/max, 20 follow) for an attribute type.</summary>
        Private Shared Function GetAttributeRuleNumber(itemType As MyriadItemTypes, attributeType As AttributeTypeInfo.AttributesTypeEnum, kind As Integer) As RuleBase.RuleNumberEnum
            ' For example, a link with attribute type 3 and kind 12 gives 300000 + 300 + 12 =
            ' 300312, and a song gives 700312. LinkItem counts as a link.
            Return CType(If(itemType = MyriadItemTypes.Link OrElse itemType = MyriadItemTypes.LinkItem, 300000, 700000) + CInt(attributeType) * 100 + kind, RuleBase.RuleNumberEnum)
        End Function

        ''' <summary>Rejects an item outside its dates, or in an hour it is restricted from, at the time it would play.</summary>
        Private Function CheckItemDateTimeRestrictions(itemType As MyriadItemTypes, selectedCatItem As CategoryItem, testDateTimeUtc As Date) As RejectedItem
            ' An item with no media info, or not restricted at that time, passes. A restricted
            ' item is marked hard rejected whatever the rules allow.
            If selectedCatItem?.MediaInfo Is Nothing OrElse Not selectedCatItem.MediaInfo.IsRestricted(testDateTimeUtc) Then Return Nothing
            selectedCatItem.AlreadyHardRejected = True
            Return New RejectedItem(_StationId, itemType, selectedCatItem.MediaInfo.MediaId, RuleBase.RuleNumberEnum.NoRules, 0, Nothing, testDateTimeUtc) With {.RuleReason = 8}
        End Function

        ''' <summary>
        ''' Rejects an item that lacks every attribute the log item requires of a type, or has one
        ''' it prevents, for the attribute types given.
        ''' </summary>
        Private Function CheckItemRequiredAttributes(item As LogItem, selectedCatItem As CategoryItem, attributeTypes As AttributeTypeInfo.AttributesTypeEnum()) As RejectedItem
            Dim settings = item?.SchedulerSettings
            ' A missing log item, scheduler settings or media info means nothing to check, so the
            ' item passes.
            If settings Is Nothing OrElse selectedCatItem?.MediaInfo Is Nothing Then Return Nothing
            For Each attributeType In attributeTypes
                Dim has = selectedCatItem.MediaInfo.ItemAttributes.Where(Function(a) a.AttributeType = attributeType).Select(Function(a) a.AttributeNumber).ToList
                ' Required numbers of zero are ignored. A type whose only required entry is zero
                ' therefore requires nothing.
                Dim required = If(settings.ItemAttributes, New List(Of ItemAttribute)).Where(Function(a) a.AttributeType = attributeType AndAlso a.AttributeNumber > 0).Select(Function(a) a.AttributeNumber).ToList
                Dim prevented = If(settings.PreventedAttributes, New List(Of ItemAttribute)).Where(Function(a) a.AttributeType = attributeType).Select(Function(a) a.AttributeNumber).ToList
                ' FirstOrDefault on integers gives 0 when nothing matches, so a prevented number 0
                ' can never count as a clash.
                Dim clash As Integer = prevented.Intersect(has).FirstOrDefault
                ' Any one required number is enough. Required {4,9} with the item holding {9}
                ' passes, while required {4} rejects citing 4. Prevented {2} with the item holding
                ' {2,9} rejects citing 2, because a clash is cited before a missing requirement.
                If (required.Count > 0 AndAlso Not required.Intersect(has).Any) OrElse clash > 0 Then
                    selectedCatItem.AlreadyHardRejected = True
                    ' The check returns at the first failing attribute type, so later types are
                    ' not checked.
                    Return New RejectedItem(_StationId, item.ItemType, selectedCatItem.MediaInfo.MediaId, GetAttributeRuleNumber(item.ItemType, attributeType, 12), 0, If(clash > 0, clash, required.First)) With {.RuleReason = 8}
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Follow rules (schedule-plus): an item may not follow an attribute whose criteria list one
        ''' of its attributes in PreventFollowBy, nor come before an item whose attribute its own
        ''' criteria list.
        ''' </summary>
        Private Function CheckItemFollowGoals(itemType As MyriadItemTypes, rule As RuleBase, currentRules As StationRules, item As LogItem,
                                              selectedCatItem As CategoryItem, prevInfo As AdjacentItemsInfo, nextInfo As AdjacentItemsInfo, schedulePlusMode As Boolean) As RejectedItem
            If Not schedulePlusMode OrElse selectedCatItem?.MediaInfo Is Nothing Then Return Nothing
            ' The attribute type is read back from the rule number. For 700312, 700312 Mod 10000 =
            ' 312 and 312 \ 100 = 3, which matches the layout built by GetAttributeRuleNumber.
            Dim attrType = CType((rule.RuleNumber Mod 10000) \ 100, AttributeTypeInfo.AttributesTypeEnum)
            ' When the log item's Information entry at 1 plus the attribute type is positive, the
            ' follow check is skipped for this item.
            If item IsNot Nothing AndAlso item.Information(1 + attrType) > 0 Then Return Nothing
            Dim criteria = currentRules?.Settings?.GetAttributeTypeCriteria(itemType, attrType)
            If criteria Is Nothing OrElse criteria.Count = 0 Then Return Nothing
            Dim itemNumbers = selectedCatItem.MediaInfo.ItemAttributes.Where(Function(a) a.AttributeType = attrType).Select(Function(a) a.AttributeNumber).ToList

            Dim previous As AdjacentItemAttributeInfo = Nothing
            Dim previousCriteria As PerAttributeCriteria = Nothing
            ' The previous item's attribute must be nonzero and have criteria whose
            ' PreventFollowBy shares a number with the candidate's attributes. The rejection cites
            ' the previous item's attribute.
            If prevInfo IsNot Nothing AndAlso prevInfo.AttributeInARow.TryGetValue(attrType, previous) AndAlso previous.AttributeNumber > 0 AndAlso
               criteria.TryGetValue(previous.AttributeNumber, previousCriteria) AndAlso previousCriteria.PreventFollowBy IsNot Nothing AndAlso
               previousCriteria.PreventFollowBy.Intersect(itemNumbers).Any Then
                ' Only an unbreakable rule sets the hard-rejected flag. A breakable rule still
                ' returns the rejection but leaves the flag unset.
                If Not rule.IsBreakable Then selectedCatItem.AlreadyHardRejected = True
                Return New RejectedItem(_StationId, itemType, selectedCatItem.MediaInfo.MediaId, rule.RuleNumber, 0, previous.AttributeNumber) With {.RuleReason = 16}
            End If

            Dim following As AdjacentItemAttributeInfo = Nothing
            ' For example, a candidate holding attribute 5 whose PreventFollowBy contains 7,
            ' placed before an item holding 7, is rejected citing 7.
            If nextInfo IsNot Nothing AndAlso nextInfo.AttributeInARow.TryGetValue(attrType, following) AndAlso following.AttributeNumber > 0 Then
                For Each number In itemNumbers
                    Dim ownCriteria As PerAttributeCriteria = Nothing
                    If criteria.TryGetValue(number, ownCriteria) AndAlso ownCriteria.PreventFollowBy IsNot Nothing AndAlso ownCriteria.PreventFollowBy.Contains(following.AttributeNumber) Then
                        If Not rule.IsBreakable Then selectedCatItem.AlreadyHardRejected = True
                        Return New RejectedItem(_StationId, itemType, selectedCatItem.MediaInfo.MediaId, rule.RuleNumber, 0, following.AttributeNumber) With {.RuleReason = 16}
                    End If
                Next
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Records an item just scheduled in the play histories, so the separation rules see it
        ''' when the following items are chosen.
        ''' </summary>
        Friend Sub UpdateHistoriesWithScheduledItem(mediaId As Integer, dateTimeUtc As Date, itemTitleId As Integer, artistIds As List(Of Integer), albumId As Integer)
            ' Each history is keyed by its own id. A missing title or album id of zero or less
            ' leaves that history untouched.
            UpdateHistory(_MediaItemHistoryCache, mediaId, dateTimeUtc)
            UpdateHistory(_ItemTitleHistoryCache, itemTitleId, dateTimeUtc)
            UpdateHistory(_AlbumHistoryCache, albumId, dateTimeUtc)
            ' Every listed artist is recorded at the same time. A null list records no artist.
            If artistIds IsNot Nothing Then
                For Each artistId In artistIds
                    UpdateHistory(_ArtistHistoryCache, artistId, dateTimeUtc)
                Next
            End If
        End Sub

        Private Shared Sub UpdateHistory(cache As Dictionary(Of Integer, ItemHistoryStruct), id As Integer, dateTimeUtc As Date)
            If id <= 0 Then Return
            Dim history As New ItemHistoryStruct
            ' The entry is written back after it changes, which keeps the change whether the
            ' history type is a value or a reference type.
            If cache.TryGetValue(id, history) Then
                ' A known entry only moves later, so recording an earlier play leaves the latest
                ' one in place.
                If dateTimeUtc > history.PreviousPlayUtc Then history.PreviousPlayUtc = dateTimeUtc
            Else
                ' A new entry takes this time both as its last-checked date and as its previous
                ' play.
                history.HistoryLastCheckedDateUtc = dateTimeUtc
                history.PreviousPlayUtc = dateTimeUtc
            End If
            cache(id) = history
        End Sub

    End Class

End Namespace
