' Picks one media item from a category's candidate list to fill a scheduling slot, either filling
' an existing log item or creating a new one from the winner. Candidates are tested in list order
' against the category's rule set, with the hard rules sorted first and the breakable rules last.
' Each pass that finds no winner drops the last breakable rule, until a hard rule is reached.
' Separation checks read play history through per-id caches held on the Scheduler, and attribute
' checks use the previous- and next-item information fields that this method rebuilds from the
' log. A winner is moved to the end of the candidate list and recorded in the histories; if no
' candidate passes, a Bad log item carrying the rejections is returned.
Imports System.ComponentModel
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadDatabaseCore5.Media
Imports GaldeLio.MyriadDatabaseCore5.Schedule.Rules
Imports GaldeLio.MyriadMediaEngineCore5
Imports DevComponents.WPF.Controls
Imports System.Data.SqlClient
Imports Xceed.Wpf.Toolkit
Imports System.IO.Compression
Imports System.Linq.Expressions
Imports GaldeLio.Multimedia5
Imports GaldeLio.MyriadDatabaseCore5.Schedule
Imports System.Transactions
Imports Newtonsoft.Json

Namespace Schedule
Partial Public Class Scheduler
    Implements INotifyPropertyChanged

#Region "ChooseItem Methods"
    ''' <summary>
    ''' Returns Nothing only when itemsInCat is Nothing; every other outcome is a result holding
    ''' either the scheduled log item or a Bad placeholder, plus the rejected-items list. The method
    ''' mutates shared state: the category items' AlreadyHardRejected flags and list order, the
    ''' history caches, the next-item information, and, when forced, the rules' IsBreakable flags.
    ''' When item is supplied it is treated as a slot already in the log, which enables the
    ''' first-pass date, year and attribute checks and the adjacent-item scan.
    ''' </summary>
    Friend Async Function ScheduleLogItemAsync(ByVal chooseItemParams As ChooseItemsParams, ByVal playoutLog As MyriadLog, ByVal adjacentItems As LogItems, ByVal schedulePlusMode As Boolean, ByVal testDateTimeUtc As Date, ByVal itemType As MyriadItemTypes, ByVal categoryNumber As Integer, ByVal itemsInCat As List(Of CategoryItem), ByVal currentRules As StationRules, Optional ByVal item As LogItem = Nothing) As Task(Of ScheduleLogItemResult)
        '' Select a song from the given category
        ''  Test each item in turn - if we have to resort to picking just to fill the running order then should favour those that aren't hard rejected.
        ''  If fail don't test it again

        Dim checkParams As ChooseItemsParams

        ' Debug entry and exit calls are paired; each return path below calls ExitMethod2 before
        ' leaving.
        ___BRDebug.EnterMethod2(DebugMode.Maximum, $"itemType:{itemType.ToString},categoryNumber:{categoryNumber}")

        ' A missing list returns Nothing rather than a Bad item, so callers must handle a null
        ' result.
        If itemsInCat Is Nothing Then                   '' No items even available in database
            ___BRDebug.ExitMethod2(DebugMode.Maximum, "itemsInCat is null")
            Return Nothing
        End If
        ' With no rules passed in, the scheduler's default station rules supply the rule set for
        ' this type and category.
        If currentRules Is Nothing Then
            currentRules = _DefaultStationRules
        End If
        ' May be Nothing, in which case rulesToCheck stays Nothing and the first candidate with
        ' media info is accepted.
        Dim selectedRuleSet As RuleSet = currentRules.GetRuleSet(itemType, categoryNumber)

#Region "Set up variables"
        ' Logged count is the full list size, before any SearchDepth limit is applied.
        ___BRDebug.Append($"ItemsCount: {itemsInCat.Count}", DebugMode.Maximum, DebugIndent.None)
        If selectedRuleSet IsNot Nothing Then
            ___BRDebug.Append($"RuleSource: {EnumFunctions.EnumDescription(selectedRuleSet.SetType)}", DebugMode.Maximum, DebugIndent.None)
        End If

        ' Same parameter object as chooseItemParams; both names are used interchangeably below.
        checkParams = chooseItemParams

        ' Rejections accumulate on the log item's own list when it already has one, so repeated
        ' calls for the same slot append to it.
        Dim rejectedItems As List(Of RejectedItem) = item?.RejectedItems
        ' A new list is made only when the caller asked for rejections, and it is attached to the
        ' item so later calls reuse it.
        If checkParams.ReturnRejectedItems AndAlso rejectedItems Is Nothing Then
            rejectedItems = New List(Of RejectedItem)
            If item IsNot Nothing Then
                item.RejectedItems = rejectedItems
            End If
        End If

        ' Copied into a new list so the sort below does not reorder the rule set's own collection.
        Dim rulesToCheck As List(Of RuleBase) = Nothing
        If selectedRuleSet IsNot Nothing Then
            rulesToCheck = selectedRuleSet.Rules.ToList
        End If

        '' Set up the Previous and Next information
        Dim previousInfo As AdjacentItemsInfo = If(itemType = MyriadItemTypes.Song, _PreviousSongInformation, _PreviousLinkInformation)
        ' Next-item information is rebuilt on every call, while previous-item information is left
        ' as StorePreviousItem last set it.
        Dim nextInfo As AdjacentItemsInfo = If(itemType = MyriadItemTypes.Song, _NextSongInformation, _NextLinkInformation)
        ' Cleared so that values from an earlier slot cannot leak into the scan below.
        nextInfo.ClearInformation()

        '' The time used for history checks - kept within the day being scheduled
        Dim checkDateTimeUtc As DateTime = If(item IsNot Nothing AndAlso item.EstimatedStartDateTimeUtc > DateTime.MinValue, item.EstimatedStartDateTimeUtc, testDateTimeUtc)
        ' If the item's estimated start falls on a later day than testDateTimeUtc, the check time
        ' is clamped to 23:59:59 of the test day, so history lookups stay within that day.
        If checkDateTimeUtc.Date > testDateTimeUtc.Date Then
            checkDateTimeUtc = testDateTimeUtc.Date.AddDays(1).AddSeconds(-1)
        End If

        '' Build up any information for Previous/Next items in the log about the attributes
        If item IsNot Nothing AndAlso adjacentItems IsNot Nothing AndAlso adjacentItems.Count > 0 Then
            ' One flag per available attribute type, starting True; a flag turns False once a
            ' following item breaks that attribute's run, and after that the count stops growing.
            Dim attributesInARow As New Dictionary(Of AttributeTypeInfo.AttributesTypeEnum, Boolean)
            For Each attributeType In Storage.GetAvailableAttributeTypes(IsSchedulePlusEnabled, False)
                attributesInARow.Add(attributeType, True)
            Next
            ' Run flags for tags start True for every tag id that nextInfo.TagsInARow holds at
            ' this point.
            Dim tagsInARow As New Dictionary(Of Integer, Boolean)
            For Each tagId In nextInfo.TagsInARow.Keys
                tagsInARow.Add(tagId, True)
            Next
            ' Starts at -1 so the first following item of the same type gets count 0, the second
            ' gets 1, and so on.
            Dim itemCount As Integer = -1
            Dim itemIndex As Integer = adjacentItems.IndexOf(item)
            ' Walks the log items that come after this slot, stopping at the first hour marker;
            ' items of other types are passed over without being counted.
            For Each adjacentItem In adjacentItems.Skip(itemIndex + 1)
                Select Case adjacentItem.ItemType
                    Case MyriadItemTypes.HourMarker
                        Exit For
                End Select
                If adjacentItem.ItemType = itemType Then
                    itemCount += 1
                    For Each attributeType In attributesInARow.Keys.ToList
                        ' The attribute number is read from Information at the index one past the
                        ' attribute type's enum value.
                        Dim attributeNumber As Integer = CInt(adjacentItem.Information(1 + attributeType))
                        If attributeNumber <= 0 Then
                            ' A zero or negative value falls back to the first attribute scheduled
                            ' for that slot, and anything still negative is treated as 0, meaning
                            ' no attribute.
                            attributeNumber = adjacentItem.SchedulerSettings.GetFirstScheduledAttribute(attributeType)
                        End If
                        If attributeNumber < 0 Then
                            attributeNumber = 0
                        End If
                        ' For separation, the Count of each attribute value is set once, at its
                        ' first occurrence, to the distance in same-type items. For example, if a
                        ' value first appears on the third following item, its count becomes 2.
                        If attributeNumber > 0 AndAlso nextInfo.AttributeSeparation(attributeType).ContainsKey(attributeNumber) Then
                            With nextInfo.AttributeSeparation(attributeType)(attributeNumber)
                                If .Count = -1 Then
                                    .Count = itemCount
                                End If
                            End With
                        End If
                        ' The first following item starts the run; later items extend it while the
                        ' attribute matches. For example, values 3, 3, 5, 3 give AttributeNumber 3
                        ' and Count 2, and the final 3 is ignored because the flag is already
                        ' False.
                        If itemCount = 0 Then
                            With nextInfo.AttributeInARow(attributeType)
                                .AttributeNumber = attributeNumber
                                .Count = 1
                            End With
                        ElseIf attributesInARow(attributeType) Then
                            With nextInfo.AttributeInARow(attributeType)
                                If .AttributeNumber = attributeNumber Then
                                    .IncrementCount()
                                Else
                                    attributesInARow(attributeType) = False
                                End If
                            End With
                        End If
                    Next
                    ' Tags for the following item are read for the attributes station and may be
                    ' Nothing when the log item has no MediaItem.
                    Dim tags As List(Of Integer) = adjacentItem.MediaItem?.GetAttributes(_AttributesStationId, AttributeTypeInfo.AttributesTypeEnum.Tags)
                    ' The first following item sets the starting tag set; each later item extends
                    ' a tag's run only while it still carries that tag, and the first item without
                    ' the tag ends the run.
                    If itemCount = 0 Then
                        nextInfo.SetTagsInARow(tags)
                    Else
                        For Each tag In nextInfo.TagsInARow
                            If tagsInARow(tag.Key) Then
                                If tags IsNot Nothing AndAlso tags.Contains(tag.Key) Then
                                    tag.Value.IncrementCount()
                                Else
                                    tagsInARow(tag.Key) = False
                                End If
                            End If
                        Next
                    End If
                End If
            Next
        End If

        '' Attribute checks
        '' Need to check for SingersOne, ArtistsOne, Gender, FemaleGroup, Era, Tempo and Type

#Region "Era/SingersOne/ArtistsOne/Gender/FemaleGroup/Type Check"
        '' Capture the list of attributes that are required for this item
        Dim selectAttributeTypes As AttributeTypeInfo.AttributesTypeEnum()
        ' Only Tags are required in normal mode; schedule-plus mode adds ArtistsOne, Gender and
        ' FemaleGroup to the attributes that CheckItemRequiredAttributes must match.
        selectAttributeTypes = {AttributeTypeInfo.AttributesTypeEnum.Tags}
        If schedulePlusMode Then
            selectAttributeTypes = {AttributeTypeInfo.AttributesTypeEnum.ArtistsOne,
                                    AttributeTypeInfo.AttributesTypeEnum.Gender,
                                    AttributeTypeInfo.AttributesTypeEnum.FemaleGroup,
                                    AttributeTypeInfo.AttributesTypeEnum.Tags}
        End If

#End Region

        '' At this point we have updated adjacentItems with details regarding what attributes can not be selecteditem since the prevous 2 items were played
        '' For items to check, we need to put any checks into a dictionary table for each
        Dim itemsToCount As Integer = itemsInCat.Count
        ' Holds the per-category criteria for the TypeId attribute, whose SearchDepth limits how
        ' far down the list candidates are tested.
        Dim criteria As PerAttributeCriteria = Nothing    '' This will be used to check the SearchDepth parameter
        If currentRules?.Settings?.GetAttributeTypeCriteria(itemType, AttributeTypeInfo.AttributesTypeEnum.TypeId)?.TryGetValue(categoryNumber, criteria) = True Then
            If criteria.SearchDepth > 0 Then
                ' SearchDepth is a percentage of the list, rounded up and capped at the list size.
                ' For example, a depth of 25 with 37 items gives Ceiling(9.25) = 10 candidates.
                Dim searchDepth As Double = Math.Ceiling(((criteria.SearchDepth * itemsToCount) / 100))
                itemsToCount = CInt(Math.Min(itemsInCat.Count, searchDepth))
                ___BRDebug.Append($"SearchDepth: {criteria.SearchDepth} - numberItemsToCheck: {itemsToCount}", DebugMode.Maximum, DebugIndent.None)
            End If
        End If

        ' An empty list records a single separation rejection with media id 0 and jumps straight
        ' to the failure path.
        If itemsToCount <= 0 Then
            AddToRejectedItems(rejectedItems, New RejectedItem(chooseItemParams.StationId, itemType, 0, If(itemType = MyriadItemTypes.Song, RuleBase.RuleNumberEnum.SongSeparation, RuleBase.RuleNumberEnum.LinkSeparation), 0, categoryNumber))
            GoTo DoExit
        End If
#End Region

        '' First pass we need to start from the most breakable and work down to the least. We do this for each pass in case hard rejected items have had hardrejected turned off.
        Dim firstRuleIndextoTest As Integer = -1
        If rulesToCheck IsNot Nothing Then
            ' OrderBy puts False before True, so hard rules come first and breakable rules last.
            ' The first pass tests from the last index down, so the most breakable rule is tested
            ' first and is the first one dropped.
            rulesToCheck = rulesToCheck.OrderBy(Function(r) r.IsBreakable).ToList
            firstRuleIndextoTest = rulesToCheck.Count - 1
            ___BRDebug.Append($"RuleCount: {rulesToCheck.Count}", DebugMode.Maximum, DebugIndent.None)
            ' The rule objects are shared with the rule set, so turning on IsBreakable here lasts
            ' beyond this call and lets every rule be dropped pass by pass.
            If chooseItemParams.ForceAllRulesToBeBreakable = True Then
                '' Make sure all rules are breakable
                For Each r In rulesToCheck
                    r.IsBreakable = True
                Next
            End If
        End If

        '' We need to forget any hard rejected items
        For Each categoryItem In itemsInCat.Where(Function(i) i.AlreadyHardRejected)
            categoryItem.AlreadyHardRejected = False
        Next

        ' Counts passes through the list. Each pass after the first follows the dropping of one
        ' breakable rule.
        Dim numberPasses As Integer = 0
        Do
            numberPasses += 1
            If ___BRDebug.DebugMode >= DebugMode.Medium Then
                ___BRDebug.Append2(DebugMode.Medium, $"Starting pass: {numberPasses} (category rule count: {If(rulesToCheck Is Nothing, "0", rulesToCheck.Count)})")
            End If

            Dim numberItemsChecked As Integer = 0
            ' numberItemsChecked is the offset into the list; every branch that gives up on a
            ' candidate must advance it, or the loop would test the same item again.
            Do While numberItemsChecked < itemsToCount
                ' Takes the first item at or after the current offset that has MediaInfo; items
                ' without media info are never tested.
                Dim currentCategoryItem As CategoryItem = itemsInCat.Skip(numberItemsChecked).FirstOrDefault(Function(i) i.MediaInfo IsNot Nothing)
                If currentCategoryItem?.MediaInfo Is Nothing Then
                    numberItemsChecked += 1            '' We've tested all the items in the list
                    Continue Do
                End If

                ' Items hard-rejected in an earlier pass are skipped without being counted as
                ' tested.
                If currentCategoryItem.AlreadyHardRejected Then
                    numberItemsChecked += 1
                    Continue Do
                End If

                If ___BRDebug.DebugMode >= DebugMode.Medium Then
                    ___BRDebug.Append2(DebugMode.Medium, $"Considering {currentCategoryItem.ToString} (pass: {numberPasses})")
                End If

                Dim rejection As RejectedItem
                '' Only do these tests if we are dealing with a song from within the log - as this is treated as only one opportunity to select a song
                If item IsNot Nothing AndAlso numberPasses = 1 Then

#Region "Check Year of Item"
                    ' Date restrictions use the slot's test time, not the clamped check time used
                    ' for history lookups.
                    rejection = CheckItemDateTimeRestrictions(itemType, currentCategoryItem, testDateTimeUtc)
                    If rejection IsNot Nothing Then
                        rejection.PassNumber = numberPasses
                        rejection.LogReference = item.Reference
                        AddToRejectedItems(rejectedItems, rejection)
                        If ___BRDebug.DebugMode >= DebugMode.Medium Then
                            ___BRDebug.Append2(DebugMode.Medium, $"Rejected {currentCategoryItem.ToString} on DateTime restrictions")
                        End If

                        numberItemsChecked += 1            '' We've hard rejected this item
                        Continue Do
                    End If

                    '' Test this item's release year against the ClockYear in the Scheduler
                    If schedulePlusMode Then
                        ' A clock-year restriction applies only when StartYear is set and
                        ' non-zero. EndYear defaults to StartYear, so a single year is used when
                        ' no range is given.
                        Dim compareYear As Short? = item.SchedulerSettings.StartYear
                        If compareYear.HasValue AndAlso compareYear <> 0 Then
                            Dim iStartYear As Short = item.SchedulerSettings.StartYear.Value
                            Dim iEndYear As Short = If(item.SchedulerSettings.EndYear, iStartYear)
                            ' A negative start year means the asked year should be used, when one
                            ' was selected; then start and end are both that year.
                            If iStartYear < 0 Then
                                If chooseItemParams?.SelectedAskedYear IsNot Nothing Then
                                    iStartYear = chooseItemParams.SelectedAskedYear.Value
                                    iEndYear = iStartYear
                                End If
                            End If

                            ' A start year that is still zero or negative, a missing release year
                            ' or a release year outside the range rejects the item. For example, a
                            ' range of 1980-1989 rejects a 1992 release.
                            If iStartYear <= 0 OrElse
                                Not currentCategoryItem.MediaInfo.FirstReleaseYear.HasValue OrElse
                                Not ModGeneral.IsInRange(currentCategoryItem.MediaInfo.FirstReleaseYear.Value, iStartYear, iEndYear) Then
                                AddToRejectedItems(rejectedItems, New RejectedItem(chooseItemParams.StationId, itemType, currentCategoryItem.MediaInfo.MediaId, If(itemType = MyriadItemTypes.Song, RuleBase.RuleNumberEnum.SongEraMinMaxSep, RuleBase.RuleNumberEnum.LinkEraMinMaxSep), numberPasses, currentCategoryItem.MediaInfo.FirstReleaseYear, Nothing, Nothing))
                                If ___BRDebug.DebugMode >= DebugMode.Medium Then
                                    ___BRDebug.Append2(DebugMode.Medium, $"Rejected {currentCategoryItem.ToString} as doesn't match Clock Year ({iStartYear}-{iEndYear}")
                                End If

                                ' These first-pass rejections do not set AlreadyHardRejected, and
                                ' later passes skip these checks, so the item can still be picked
                                ' once rules have been relaxed.
                                numberItemsChecked += 1            '' We've hard rejected this item
                                Continue Do
                            End If
                        End If
                    End If
#End Region

#Region "Required Attributes"
                    ' Required attributes are checked against the attribute types chosen above for
                    ' the current mode.
                    rejection = CheckItemRequiredAttributes(item, currentCategoryItem, selectAttributeTypes)
                    If rejection IsNot Nothing Then
                        rejection.PassNumber = numberPasses
                        rejection.LogReference = item.Reference
                        AddToRejectedItems(rejectedItems, rejection)
                        If ___BRDebug.DebugMode >= DebugMode.Medium Then
                            ___BRDebug.Append2(DebugMode.Medium, $"Rejected {currentCategoryItem.ToString} on Required Attributes")
                        End If

                        numberItemsChecked += 1            '' We've hard rejected this item
                        Continue Do
                    End If
#End Region

                    '' Now check the rules
                End If

                ' Ids captured once per candidate; they serve both the separation checks and the
                ' history update after a success.
                Dim mediaItemId As Integer = currentCategoryItem.MediaInfo.MediaId
                Dim itemTitleId As Integer = currentCategoryItem.MediaInfo.ItemTitleId
                Dim listArtists As List(Of Integer) = currentCategoryItem.MediaInfo.ArtistIds
                Dim albumId As Integer = currentCategoryItem.MediaInfo.AlbumId
                ' Stays True unless a separation rule fails. Attribute and follow failures skip
                ' ahead to the next candidate instead.
                Dim conformsToRules As Boolean = True
                '' This is to make sure we select the most breakable of the set if we didn't get a full set
                For index As Integer = firstRuleIndextoTest To 0 Step -1
                    ' Rules are tested from firstRuleIndextoTest down to 0, so rules above that
                    ' index, already dropped in an earlier pass, are no longer tested.
                    Dim checkRule As RuleBase = rulesToCheck(index)
                    ' DoContinue is the label at the bottom of the rule loop, so jumping there
                    ' moves on to the next rule.
                    If checkRule Is Nothing Then GoTo DoContinue
                    ___BRDebug.Append($"Testing Item {currentCategoryItem.ToString} against {checkRule.ToString} (RuleIndex {index})", DebugMode.Maximum, DebugIndent.None)

#Region "Artist Separation"
                    Select Case checkRule.RuleNumber
                        Case RuleBase.RuleNumberEnum.SongArtistSeparation,
                             RuleBase.RuleNumberEnum.SongArtistAdjacentDaySeparation,
                             RuleBase.RuleNumberEnum.SongArtistGroupSeparation,
                             RuleBase.RuleNumberEnum.SongArtistGroupAdjacentDaySeparation
                            ' A rule that is not a SeparationRule, or whose separation is zero or
                            ' negative, imposes nothing and is skipped.
                            Dim rotateRule As SeparationRule = TryCast(checkRule, SeparationRule)
                            If rotateRule Is Nothing Then GoTo DoContinue     '' Next rule
                            Dim artistSep As TimeSpan = rotateRule.Settings.Separation
                            If artistSep <= TimeSpan.Zero Then GoTo DoContinue  '' Next rule
                            Dim artistHistoryCache As Dictionary(Of Integer, ItemHistoryStruct) = Nothing
                            ' Plain artist separation uses the general artist cache. The group and
                            ' adjacent-day variants are skipped unless in schedule-plus mode, and
                            ' the adjacent-day ones use their own cache.
                            Select Case checkRule.RuleNumber
                                Case RuleBase.RuleNumberEnum.SongArtistSeparation
                                    artistHistoryCache = _ArtistHistoryCache
                                Case RuleBase.RuleNumberEnum.SongArtistAdjacentDaySeparation
                                    If Not schedulePlusMode Then GoTo DoContinue
                                    artistHistoryCache = _ArtistAdjacentDayHistoryCache
                                Case RuleBase.RuleNumberEnum.SongArtistGroupSeparation
                                    If Not schedulePlusMode Then GoTo DoContinue
                                    artistHistoryCache = _ArtistHistoryCache
                                Case RuleBase.RuleNumberEnum.SongArtistGroupAdjacentDaySeparation
                                    If Not schedulePlusMode Then GoTo DoContinue
                                    artistHistoryCache = _ArtistAdjacentDayHistoryCache
                            End Select

                            ' Every artist on the candidate is checked; the first artist that
                            ' breaks separation rejects the whole item.
                            For Each artistId In listArtists
                                Dim cacheItem As New ItemHistoryStruct
                                Dim readFromDatabase As Boolean = False
                                ' The database is read when the artist is not cached yet, or when
                                ' IsDateNear does not accept the last check time within half the
                                ' separation. For example, a 2-hour separation gives a tolerance
                                ' of 3600 seconds.
                                If Not artistHistoryCache.ContainsKey(artistId) Then
                                    readFromDatabase = True
                                Else
                                    cacheItem = artistHistoryCache(artistId)
                                    If Not IsDateNear(cacheItem.HistoryLastCheckedDateUtc, checkDateTimeUtc, CSng(artistSep.TotalSeconds / 2)) Then      '' Check to see if times are too far apart to rely on out of date check
                                        readFromDatabase = True
                                    End If
                                End If
                                If readFromDatabase Then
                                    '' Need to read from database
                                    Dim artistParams As New ReadNearestPlaysParams(HistoryTypeEnum.ArtistHistory, itemType, _Storage.MyriadDatabase, checkParams.StationId, checkDateTimeUtc, 1) With {.ArtistId = artistId}
                                    ' Adjacent-day reads start from an empty entry, so the fresh
                                    ' result replaces the cached one instead of being merged into
                                    ' it. The group rules keep the ArtistHistory type given to the
                                    ' constructor.
                                    Select Case checkRule.RuleNumber
                                        Case RuleBase.RuleNumberEnum.SongArtistSeparation
                                            artistParams.HistoryType = HistoryTypeEnum.ArtistHistory
                                        Case RuleBase.RuleNumberEnum.SongArtistAdjacentDaySeparation
                                            artistParams.HistoryType = HistoryTypeEnum.ArtistAdjacentDay
                                            cacheItem = New ItemHistoryStruct
                                        Case RuleBase.RuleNumberEnum.SongArtistGroupSeparation
                                        Case RuleBase.RuleNumberEnum.SongArtistGroupAdjacentDaySeparation
                                    End Select
                                    ' Reads the plays nearest the check time for this artist from
                                    ' the station's history.
                                    Dim results As ReadNearestResults = Await ReadNearestPlaysAsync(artistParams, checkParams.SilentMode)
                                    If results IsNot Nothing Then    '' Should always be not nothing
                                        '' Update the cache details
                                        cacheItem.HistoryLastCheckedDateUtc = checkDateTimeUtc
                                        ' Merging keeps the latest known previous play; the cache
                                        ' only moves its previous play later.
                                        If results.PreviousPlaysUtc.FirstOrDefault > cacheItem.PreviousPlayUtc Then
                                            cacheItem.PreviousPlayUtc = results.PreviousPlaysUtc.FirstOrDefault
                                        End If
                                        Dim nextPlayUtc As DateTime = results.NextPlaysUtc.FirstOrDefault
                                        ' The earliest non-empty next play is kept; a MinValue
                                        ' result means no next play was found and leaves the cache
                                        ' unchanged.
                                        If nextPlayUtc > DateTime.MinValue AndAlso
                                            (cacheItem.NextPlayUtc = DateTime.MinValue Or nextPlayUtc < cacheItem.NextPlayUtc) Then
                                            cacheItem.NextPlayUtc = nextPlayUtc
                                        End If

                                        ' The updated entry is written back under the artist id,
                                        ' replacing any existing one.
                                        artistHistoryCache.Remove(artistId)
                                        artistHistoryCache.Add(artistId, cacheItem)
                                    End If
                                End If

                                '' Check against item just found or the cached item
                                If cacheItem.HistoryLastCheckedDateUtc = Nothing Then Continue For
                                ' An entry never filled by a successful read has no check time and
                                ' is skipped for this artist. MinValue previous and next plays
                                ' mean none exist.
                                If cacheItem.PreviousPlayUtc > DateTime.MinValue Then
                                    '' Check against previous play
                                    Select Case checkRule.RuleNumber
                                        Case RuleBase.RuleNumberEnum.SongArtistAdjacentDaySeparation
                                            ' Adjacent-day rules compare only the time of day. For
                                            ' example, with a 1-hour separation, a play at 09:30
                                            ' on the adjacent day and a check at 10:00 differ by
                                            ' 1800 seconds, which is at most 3600, so the item is
                                            ' rejected.
                                            If Math.Abs(cacheItem.PreviousPlayUtc.TimeOfDay.TotalSeconds - checkDateTimeUtc.TimeOfDay.TotalSeconds) <= artistSep.TotalSeconds Then       '' Same artist if IsDateNear
                                                ___BRDebug.Append($"Failed due to play yesterday {cacheItem.PreviousPlayUtc.ToString}", DebugMode.Maximum, DebugIndent.None)
                                                If chooseItemParams.ReturnRejectedItems Then
                                                    AddToRejectedItems(rejectedItems, New RejectedItem(chooseItemParams.StationId, itemType, mediaItemId, checkRule.RuleNumber, numberPasses, artistId, cacheItem.PreviousPlayUtc))
                                                End If
                                                If ___BRDebug.DebugMode >= DebugMode.Medium Then
                                                    ___BRDebug.Append2(DebugMode.Medium, $"Rejected {currentCategoryItem.ToString} on {checkRule.RuleNumber} (Previous Play) {cacheItem.PreviousPlayUtc.ToLocalTime}")
                                                End If

                                                If Not checkRule.IsBreakable Then currentCategoryItem.AlreadyHardRejected = True
                                                conformsToRules = False
                                                Exit For
                                            End If
                                        Case Else
                                            ' Rejects when the last play is closer than the
                                            ' separation. For example, a 3-hour separation and a
                                            ' 14:00 check reject a previous play at 12:00, because
                                            ' it is later than 11:00.
                                            If cacheItem.PreviousPlayUtc > checkDateTimeUtc.Subtract(artistSep) Then
                                                ___BRDebug.Append($"Failed due to PreviousPlay {cacheItem.PreviousPlayUtc.ToString}", DebugMode.Maximum, DebugIndent.None)
                                                If chooseItemParams.ReturnRejectedItems Then
                                                    AddToRejectedItems(rejectedItems, New RejectedItem(chooseItemParams.StationId, itemType, mediaItemId, checkRule.RuleNumber, numberPasses, artistId, cacheItem.PreviousPlayUtc))
                                                End If
                                                If ___BRDebug.DebugMode >= DebugMode.Medium Then
                                                    ___BRDebug.Append2(DebugMode.Medium, $"Rejected {currentCategoryItem.ToString} on {checkRule.RuleNumber} (Previous Play) {cacheItem.PreviousPlayUtc.ToLocalTime}")
                                                End If

                                                ' A failed hard rule marks the item so later passes
                                                ' skip it; Exit For leaves only the artist loop, so
                                                ' the check after that loop stops the rule loop.
                                                If Not checkRule.IsBreakable Then currentCategoryItem.AlreadyHardRejected = True
                                                conformsToRules = False
                                                Exit For
                                            End If
                                    End Select
                                End If

                                ' A later play already in the history is checked too, so an item
                                ' inserted before existing plays still keeps the separation going
                                ' forward.
                                If cacheItem.NextPlayUtc > DateTime.MinValue Then
                                    '' Check against next play
                                    Select Case checkRule.RuleNumber
                                        Case RuleBase.RuleNumberEnum.SongArtistAdjacentDaySeparation
                                            If Math.Abs(cacheItem.NextPlayUtc.TimeOfDay.TotalSeconds - checkDateTimeUtc.TimeOfDay.TotalSeconds) <= artistSep.TotalSeconds Then       '' Same artist if IsDateNear
                                                ___BRDebug.Append($"Failed due to play tomorrow {cacheItem.NextPlayUtc.ToString}", DebugMode.Maximum, DebugIndent.None)
                                                If chooseItemParams.ReturnRejectedItems Then
                                                    AddToRejectedItems(rejectedItems, New RejectedItem(chooseItemParams.StationId, itemType, mediaItemId, checkRule.RuleNumber, numberPasses, artistId, cacheItem.NextPlayUtc))
                                                End If
                                                If ___BRDebug.DebugMode >= DebugMode.Medium Then
                                                    ___BRDebug.Append2(DebugMode.Medium, $"Rejected {currentCategoryItem.ToString} on {checkRule.RuleNumber} (Next Play) {cacheItem.NextPlayUtc.ToLocalTime}")
                                                End If

                                                If Not checkRule.IsBreakable Then currentCategoryItem.AlreadyHardRejected = True
                                                conformsToRules = False
                                                Exit For
                                            End If
                                        Case Else
                                            ' Rejects when the next play falls within the
                                            ' separation after the check time. For example, with a
                                            ' 3-hour separation and a 14:00 check, a next play at
                                            ' 16:00 is before 17:00 and is rejected.
                                            If cacheItem.NextPlayUtc < checkDateTimeUtc.Add(artistSep) Then
                                                ___BRDebug.Append($"Failed due to NextPlay {cacheItem.NextPlayUtc.ToString}", DebugMode.Maximum, DebugIndent.None)
                                                If chooseItemParams.ReturnRejectedItems Then
                                                    AddToRejectedItems(rejectedItems, New RejectedItem(chooseItemParams.StationId, itemType, mediaItemId, checkRule.RuleNumber, numberPasses, artistId, cacheItem.NextPlayUtc))
                                                End If
                                                If ___BRDebug.DebugMode >= DebugMode.Medium Then
                                                    ___BRDebug.Append2(DebugMode.Medium, $"Rejected {currentCategoryItem.ToString} on {checkRule.RuleNumber} (Next Play) {cacheItem.NextPlayUtc.ToLocalTime}")
                                                End If

                                                If Not checkRule.IsBreakable Then currentCategoryItem.AlreadyHardRejected = True
                                                conformsToRules = False
                                                Exit For
                                            End If
                                    End Select
                                End If
                            Next artistId

                            ' Once any artist fails, no further rules are tested for this
                            ' candidate; a failed hard rule also marks it for later passes.
                            If Not conformsToRules Then
                                If checkRule.IsBreakable Then Exit For
                                currentCategoryItem.AlreadyHardRejected = True
                                Exit For
                            End If
#End Region

#Region "Song/ItemTitle Separation"
                        Case RuleBase.RuleNumberEnum.LinkSeparation,
                             RuleBase.RuleNumberEnum.SongSeparation,
                             RuleBase.RuleNumberEnum.SongTitleSeparation,
                             RuleBase.RuleNumberEnum.SongTitleAdjacentDaySeparation,
                             RuleBase.RuleNumberEnum.SongAlbumSeparation
                            ' Item, title, album and link separation follow the same cache, read,
                            ' merge and compare steps as artist separation, but with one id chosen
                            ' by rule number.
                            Dim songTitleRule As SeparationRule = TryCast(checkRule, SeparationRule)
                            If songTitleRule Is Nothing Then GoTo DoContinue     '' Next rule
                            Dim songSep As TimeSpan = songTitleRule.Settings.Separation
                            If songSep <= TimeSpan.Zero Then GoTo DoContinue  '' Next rule
                            Dim cacheItem As ItemHistoryStruct
                            Dim mediaCache As Dictionary(Of Integer, ItemHistoryStruct) = Nothing
                            Dim idToCompare As Integer = 0
                            ' The rule number picks the cache and the id compared. Item and link
                            ' separation share the media-item cache, while title adjacent-day
                            ' separation applies only in schedule-plus mode.
                            Select Case checkRule.RuleNumber
                                Case RuleBase.RuleNumberEnum.SongSeparation
                                    mediaCache = _MediaItemHistoryCache
                                    idToCompare = mediaItemId
                                Case RuleBase.RuleNumberEnum.SongTitleSeparation
                                    mediaCache = _ItemTitleHistoryCache
                                    idToCompare = itemTitleId
                                Case RuleBase.RuleNumberEnum.SongTitleAdjacentDaySeparation
                                    If Not schedulePlusMode Then GoTo DoContinue
                                    mediaCache = _ItemTitleAdjacentDayHistoryCache
                                    idToCompare = itemTitleId
                                Case RuleBase.RuleNumberEnum.SongAlbumSeparation
                                    mediaCache = _AlbumHistoryCache
                                    idToCompare = albumId
                                Case RuleBase.RuleNumberEnum.LinkSeparation
                                    mediaCache = _MediaItemHistoryCache
                                    idToCompare = mediaItemId
                            End Select

                            cacheItem = New ItemHistoryStruct
                            Dim readFromDatabase As Boolean = False
                            ' The cache is refreshed on a miss, or when IsDateNear does not accept
                            ' the last check time within half the separation, as for artists.
                            If Not mediaCache.ContainsKey(idToCompare) Then
                                readFromDatabase = True
                            Else
                                cacheItem = mediaCache(idToCompare)
                                If Not IsDateNear(cacheItem.HistoryLastCheckedDateUtc, checkDateTimeUtc, CSng(songSep.TotalSeconds / 2)) Then      '' Check to see if times are too far apart to rely on out of date check
                                    readFromDatabase = True
                                End If
                            End If

                            If readFromDatabase Then
                                '' Need to read from database
                                Dim readParams As New ReadNearestPlaysParams(HistoryTypeEnum.MediaItemHistory, itemType, _Storage.MyriadDatabase, checkParams.StationId, checkDateTimeUtc, 1)
                                ' The history type and id field must match the cache chosen above.
                                ' The adjacent-day title read starts from an empty entry so the
                                ' fresh result replaces the cached one.
                                Select Case checkRule.RuleNumber
                                    Case RuleBase.RuleNumberEnum.SongSeparation
                                        readParams.HistoryType = HistoryTypeEnum.MediaItemHistory
                                        readParams.MediaId = idToCompare
                                    Case RuleBase.RuleNumberEnum.SongTitleSeparation
                                        readParams.HistoryType = HistoryTypeEnum.ItemTitleHistory
                                        readParams.ItemTitleId = idToCompare
                                    Case RuleBase.RuleNumberEnum.SongTitleAdjacentDaySeparation
                                        readParams.HistoryType = HistoryTypeEnum.ItemTitleAdjacentDayHistory
                                        readParams.ItemTitleId = idToCompare
                                        cacheItem = New ItemHistoryStruct
                                    Case RuleBase.RuleNumberEnum.SongAlbumSeparation
                                        readParams.HistoryType = HistoryTypeEnum.AlbumHistory
                                        readParams.AlbumId = idToCompare
                                    Case RuleBase.RuleNumberEnum.LinkSeparation
                                        readParams.HistoryType = HistoryTypeEnum.MediaItemHistory
                                        readParams.MediaId = idToCompare
                                End Select

                                ' Reads the plays nearest the check time for the chosen id from
                                ' the station's history.
                                Dim results As ReadNearestResults = Await ReadNearestPlaysAsync(readParams, checkParams.SilentMode)
                                If results IsNot Nothing Then    '' Should always be not nothing
                                    '' Update the cache details
                                    cacheItem.HistoryLastCheckedDateUtc = checkDateTimeUtc
                                    ' Keeps the later previous play and the earliest non-empty
                                    ' next play when merging with the cached entry.
                                    If results.PreviousPlaysUtc.FirstOrDefault > cacheItem.PreviousPlayUtc Then
                                        cacheItem.PreviousPlayUtc = results.PreviousPlaysUtc.FirstOrDefault
                                    End If
                                    Dim nextPlayUtc As DateTime = results.NextPlaysUtc.FirstOrDefault
                                    If nextPlayUtc > DateTime.MinValue AndAlso
                                        (cacheItem.NextPlayUtc = DateTime.MinValue Or nextPlayUtc < cacheItem.NextPlayUtc) Then
                                        cacheItem.NextPlayUtc = nextPlayUtc
                                    End If

                                    ' The merged entry is written back under the compared id,
                                    ' replacing any existing one.
                                    mediaCache.Remove(idToCompare)
                                    mediaCache.Add(idToCompare, cacheItem)
                                End If
                            End If

                            '' Check against item just found or the cached item
                            If cacheItem.HistoryLastCheckedDateUtc = Nothing Then GoTo DoContinue
                            ' Compares against the previous play only when one exists; a MinValue
                            ' previous play means no earlier play is known.
                            If cacheItem.PreviousPlayUtc > DateTime.MinValue Then
                                '' Check against previous play
                                Select Case checkRule.RuleNumber
                                    Case RuleBase.RuleNumberEnum.SongTitleAdjacentDaySeparation
                                        ' Compares time of day only, exactly as the artist
                                        ' adjacent-day check does.
                                        If Math.Abs(cacheItem.PreviousPlayUtc.TimeOfDay.TotalSeconds - checkDateTimeUtc.TimeOfDay.TotalSeconds) <= songSep.TotalSeconds Then       '' Same title if IsDateNear
                                            ___BRDebug.Append($"Failed due to play yesterday {cacheItem.PreviousPlayUtc.ToString}", DebugMode.Maximum, DebugIndent.None)
                                            If chooseItemParams.ReturnRejectedItems Then
                                                AddToRejectedItems(rejectedItems, New RejectedItem(chooseItemParams.StationId, itemType, mediaItemId, checkRule.RuleNumber, numberPasses, idToCompare, cacheItem.PreviousPlayUtc))
                                            End If
                                            If ___BRDebug.DebugMode >= DebugMode.Medium Then
                                                ___BRDebug.Append2(DebugMode.Medium, $"Rejected {currentCategoryItem.ToString} on {checkRule.RuleNumber} (Previous Play) {cacheItem.PreviousPlayUtc.ToLocalTime}")
                                            End If

                                            If Not checkRule.IsBreakable Then currentCategoryItem.AlreadyHardRejected = True
                                            conformsToRules = False
                                            Exit For
                                        End If
                                    Case Else
                                        ' The previous play must fall at least the separation
                                        ' before the check time, or the item fails this rule.
                                        If cacheItem.PreviousPlayUtc > checkDateTimeUtc.Subtract(songSep) Then
                                            ___BRDebug.Append($"Failed due to PreviousPlay {cacheItem.PreviousPlayUtc.ToString}", DebugMode.Maximum, DebugIndent.None)
                                            If chooseItemParams.ReturnRejectedItems Then
                                                AddToRejectedItems(rejectedItems, New RejectedItem(chooseItemParams.StationId, itemType, mediaItemId, checkRule.RuleNumber, numberPasses, idToCompare, cacheItem.PreviousPlayUtc))
                                            End If
                                            If ___BRDebug.DebugMode >= DebugMode.Medium Then
                                                ___BRDebug.Append2(DebugMode.Medium, $"Rejected {currentCategoryItem.ToString} on {checkRule.RuleNumber} (Previous Play) {cacheItem.PreviousPlayUtc.ToLocalTime}")
                                            End If

                                            If Not checkRule.IsBreakable Then currentCategoryItem.AlreadyHardRejected = True
                                            conformsToRules = False
                                            Exit For
                                        End If
                                End Select
                            End If

                            ' Compares against the next play only when one exists; a MinValue next
                            ' play means no later play is known.
                            If cacheItem.NextPlayUtc > DateTime.MinValue Then
                                '' Check against next play
                                Select Case checkRule.RuleNumber
                                    Case RuleBase.RuleNumberEnum.SongTitleAdjacentDaySeparation
                                        ' Time-of-day comparison against the next play, for title
                                        ' adjacent-day separation only.
                                        If Math.Abs(cacheItem.NextPlayUtc.TimeOfDay.TotalSeconds - checkDateTimeUtc.TimeOfDay.TotalSeconds) <= songSep.TotalSeconds Then       '' Same title if IsDateNear
                                            ___BRDebug.Append($"Failed due to play tomorrow {cacheItem.NextPlayUtc.ToString}", DebugMode.Maximum, DebugIndent.None)
                                            If chooseItemParams.ReturnRejectedItems Then
                                                AddToRejectedItems(rejectedItems, New RejectedItem(chooseItemParams.StationId, itemType, mediaItemId, checkRule.RuleNumber, numberPasses, idToCompare, cacheItem.NextPlayUtc))
                                            End If
                                            If ___BRDebug.DebugMode >= DebugMode.Medium Then
                                                ___BRDebug.Append2(DebugMode.Medium, $"Rejected {currentCategoryItem.ToString} on {checkRule.RuleNumber} (Next Play) {cacheItem.NextPlayUtc.ToLocalTime}")
                                            End If

                                            If Not checkRule.IsBreakable Then currentCategoryItem.AlreadyHardRejected = True
                                            conformsToRules = False
                                            Exit For
                                        End If
                                    Case Else
                                        ' Exit For here leaves the rule loop directly, because
                                        ' this section has no inner loop.
                                        If cacheItem.NextPlayUtc < checkDateTimeUtc.Add(songSep) Then
                                            ___BRDebug.Append($"Failed due to NextPlay {cacheItem.NextPlayUtc.ToString}", DebugMode.Maximum, DebugIndent.None)
                                            If chooseItemParams.ReturnRejectedItems Then
                                                AddToRejectedItems(rejectedItems, New RejectedItem(chooseItemParams.StationId, itemType, mediaItemId, checkRule.RuleNumber, numberPasses, idToCompare, cacheItem.NextPlayUtc))
                                            End If
                                            If ___BRDebug.DebugMode >= DebugMode.Medium Then
                                                ___BRDebug.Append2(DebugMode.Medium, $"Rejected {currentCategoryItem.ToString} on {checkRule.RuleNumber} (Next Play) {cacheItem.NextPlayUtc.ToLocalTime}")
                                            End If

                                            If Not checkRule.IsBreakable Then currentCategoryItem.AlreadyHardRejected = True
                                            conformsToRules = False
                                            Exit For
                                        End If
                                End Select
                            End If
#End Region

#Region "AttributeGoals"
                        Case RuleBase.RuleNumberEnum.SongTypeMinMaxSep,
                             RuleBase.RuleNumberEnum.LinkTypeMinMaxSep,
                             RuleBase.RuleNumberEnum.SongGenderMinMaxSep,
                             RuleBase.RuleNumberEnum.LinkGenderMinMaxSep,
                             RuleBase.RuleNumberEnum.SongEraMinMaxSep,
                             RuleBase.RuleNumberEnum.LinkEraMinMaxSep,
                             RuleBase.RuleNumberEnum.LinkTagMax,
                             RuleBase.RuleNumberEnum.SongTagMax
                            ' Attribute goal checks use the previous-item information and the
                            ' next-item information rebuilt at the start of this call.
                            rejection = CheckItemAttributeGoals(itemType, checkRule, currentRules, item, currentCategoryItem, previousInfo, nextInfo, schedulePlusMode)
                            If rejection IsNot Nothing Then
                                rejection.PassNumber = numberPasses
                                If item IsNot Nothing Then
                                    rejection.LogReference = item.Reference
                                End If
                                AddToRejectedItems(rejectedItems, rejection)
                                If ___BRDebug.DebugMode >= DebugMode.Medium Then
                                    ___BRDebug.Append2(DebugMode.Medium, $"Rejected {currentCategoryItem.ToString} on AttributeGoals")
                                End If

                                numberItemsChecked += 1         '' Regardless of break-ness - we need to move onto the next item, so next pass won't be with same item
                                Continue Do
                            End If
#End Region

#Region "AttributeFollows"
                        Case RuleBase.RuleNumberEnum.SongTypeFollow,
                             RuleBase.RuleNumberEnum.LinkTypeFollow,
                             RuleBase.RuleNumberEnum.SongGenderFollow,
                             RuleBase.RuleNumberEnum.LinkGenderFollow,
                             RuleBase.RuleNumberEnum.SongEraFollow,
                             RuleBase.RuleNumberEnum.LinkEraFollow
                            ' Follow rules use the same previous- and next-item information as the
                            ' attribute goals.
                            rejection = CheckItemFollowGoals(itemType, checkRule, currentRules, item, currentCategoryItem, previousInfo, nextInfo, schedulePlusMode)
                            If rejection IsNot Nothing Then
                                rejection.PassNumber = numberPasses
                                If item IsNot Nothing Then
                                    rejection.LogReference = item.Reference
                                End If
                                AddToRejectedItems(rejectedItems, rejection)
                                If ___BRDebug.DebugMode >= DebugMode.Medium Then
                                    ___BRDebug.Append2(DebugMode.Medium, $"Rejected {currentCategoryItem.ToString} on FollowGoals")
                                End If

                                numberItemsChecked += 1         '' Regardless of break-ness - we need to move onto the next item, so next pass won't be with same item
                                Continue Do
                            End If
#End Region

                    End Select
' Reached from every GoTo above that skips a rule, and on normal fall-through after a rule passes.
DoContinue:     '' End of rules check
                Next index

                ' A candidate conforms when no tested rule failed, including when no rules remain
                ' to test.
                If conformsToRules Then                  '' Track and break at first song that works
                    If ___BRDebug.DebugMode >= DebugMode.Medium Then
                        ___BRDebug.Append2(DebugMode.Medium, $"Success for {currentCategoryItem.ToString}")
                    End If

                    ' The full media item is loaded only for the winner, from the scheduler's
                    ' cache or the database.
                    If currentCategoryItem.MediaItem Is Nothing Then currentCategoryItem.MediaItem = GetOrReadMediaItemFromCache(currentCategoryItem.MediaInfo.MediaId, checkParams.AttributesStationId, checkParams.SilentMode)
                    If item IsNot Nothing Then      '' scheduling into an already partially created item
                        ' Sweepers are filled with chain type -1; all other items use the
                        ' previous-and-next chain.
                        playoutLog.FillExistingLogItemFromMediaItem(item, currentCategoryItem.MediaItem, If(currentCategoryItem.MediaItem.IsSweeper, -1, MyriadLog.FillLogItemChainTypeEnum.PreviousAndNext))
                    Else
                        ' No slot was given, so a new log item is built from the media item and
                        ' the rejection list is attached to it.
                        item = playoutLog.GetNewLogItemFromMediaItem(currentCategoryItem.MediaItem)
                        If item IsNot Nothing Then
                            item.RejectedItems = rejectedItems
                        End If
                    End If
                    With item
                        ' The category in Information(2) is forced to the requested one. Its
                        ' description is looked up only when the category number is non-zero, and
                        ' is left unchanged if the lookup finds nothing.
                        If .Information(2) <> categoryNumber Then  '' fix the category to the one requested
                            .Information(2) = categoryNumber
                            If .Information(2) Then
                                Dim cat As StationAttribute = _Storage.MyriadDatabase.GetStationAttribute(chooseItemParams.AttributesStationId, CType(.ItemType, MediaItemTypes), AttributeTypeInfo.AttributesTypeEnum.TypeId, CInt(.Information(2)))
                                If cat IsNot Nothing Then
                                    .InformationString(2) = cat.Description
                                End If
                            End If
                        End If
                    End With

                    ' Counts a successful test on the item's media deck entry.
                    currentCategoryItem.MediaDeckItem?.IncrementAverageTimesTested()

                    ' A winner that is not already last is moved to the end of the list, so later
                    ' selections try it last. Its deck position becomes 30 past the last item's
                    ' position; for example, 120 gives 150.
                    If itemsInCat.IndexOf(currentCategoryItem) < itemsInCat.Count - 1 Then
                        If currentCategoryItem.MediaDeckItem IsNot Nothing Then
                            currentCategoryItem.MediaDeckItem.Position = If(itemsInCat.LastOrDefault?.MediaDeckItem?.Position, 0) + 30
                        End If

                        '' And move the item in the list
                        itemsInCat.Move(currentCategoryItem, itemsInCat.Count - 1)
                    End If

                    ' Records this item as the previous item for the next slot's attribute checks.
                    StorePreviousItem(item)
                    ' Adds this play to the histories at the check time, so later slots see it
                    ' when checking separation.
                    UpdateHistoriesWithScheduledItem(mediaItemId, checkDateTimeUtc, itemTitleId, listArtists, albumId)

                    ___BRDebug.ExitMethod2(DebugMode.Maximum, $"Returning {If(item Is Nothing, "Nothing", item.ToString)}")
                    Return New ScheduleLogItemResult(item, rejectedItems)
                End If

                ' A candidate that failed a separation rule counts as tested on its deck entry
                ' before the loop moves on.
                currentCategoryItem.MediaDeckItem?.IncrementCurrentTimesTested()
                '' This is to ask for next item in the list
                numberItemsChecked += 1
            Loop

            '' Drop through - went through entire list without any winners
            '' Try a lesser rule set
            If firstRuleIndextoTest >= 0 AndAlso rulesToCheck IsNot Nothing AndAlso rulesToCheck(firstRuleIndextoTest).IsBreakable Then
                ' Relaxes one breakable rule per pass. For example, with sorted rules [hard A,
                ' breakable B, breakable C], pass 1 tests C, B and A, pass 2 tests B and A, pass 3
                ' tests A only, and then A is hard, so the search ends.
                firstRuleIndextoTest -= 1               '' Ok so we test against a rule at a time 
                ' When all rules are breakable the index reaches -1, and that final pass accepts
                ' the first candidate with media info that is not hard-rejected.
                If firstRuleIndextoTest >= -1 Then      '' This is to stop it going on forever
                    Continue Do
                End If
            End If

            ' Reached when the rule at the current index is hard or no rules remain, so the search
            ' ends with no winner.
            Exit Do
        Loop

DoExit:
        ' The slot is still stored as the previous item, so the next slot's checks see it even
        ' though nothing was placed in it.
        If item IsNot Nothing Then     '' Failed to find anything in the current category even though we tested everything
            StorePreviousItem(item)
        End If
        '' Failed
        Dim badItem As New LogItem With {.ItemStatus = LogItemStatusEnum.Bad,
                                         .ItemType = itemType, .ActualLength = TimeSpan.Zero,
                                         .RejectedItems = rejectedItems}
        ' The Bad item has zero length and carries the rejections, so callers can report why the
        ' category produced nothing.
        ___BRDebug.ExitMethod2(DebugMode.Maximum, "Failed to schedule an item")
        ' The caller's own log item is left as it was; only the new Bad item is returned.
        Return New ScheduleLogItemResult(badItem, rejectedItems)
    End Function
#End Region

End Class
End Namespace
