' Fills a clock's log with songs and links until the accumulated length passes the clock's minimum
' duration. ChooseSimpleClockItemsAsync repeatedly picks a category from the song or link slot
' lists, passes that category's candidate items to ScheduleLogItemAsync, and appends the returned
' log item, plus any bound item it carries, to params.LogItems. runningDuration and newDateTimeUtc
' advance together by each placed item's length, so each pick is scheduled at the time the
' previous one ends. A counter of iterations since the last link attempt decides when the link
' interval fires, and song slots are used up in place as songs are placed.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Logging
Imports GaldeLio.Common5.Timing
Imports GaldeLio.MyriadCore5.Database
Imports GaldeLio.MyriadDatabaseCore5.Schedule.Rules
Imports GaldeLio.MyriadMediaEngineCore5

Namespace Schedule
Partial Public Class Scheduler
    Implements INotifyPropertyChanged

#Region "Private Methods"

#Region "Private Methods - Choose Simple Items"

    ''' <summary>
    ''' Takes runningDuration as the length already in the log and grows params.LogItems in place,
    ''' shrinking params.SongSlots as songs are placed; the returned Boolean is always True.
    ''' </summary>
    Private Async Function ChooseSimpleClockItemsAsync(ByVal params As ChooseClockItemsParams,
                                                       ByVal runningDuration As TimeSpan) As Task(Of Boolean)
        EnterMethod2(DebugMode.Normal, $"Clock: {params?.ChooseItemParams?.Clock?.ClockName}, Duration:{runningDuration.ToString}")

        Dim settings As ClockSettings = params.ChooseItemParams.Clock.Settings
        ' One Random instance serves every category choice in this call, including the random
        ' fallback when no song category is chosen.
        Dim rand As New Random
        ' Counts loop iterations since the last link attempt; song attempts that place nothing or
        ' place a bad item also count.
        Dim sameItemsInARow As Integer = 0

        ' Start time for the next item: it begins at the separation reference time and moves
        ' forward by each placed item's length.
        Dim newDateTimeUtc As DateTime = params.ChooseItemParams.DateTimeUtcToSeparateFrom

        'Choose propper rules to follow
        Dim defaultRules As StationRules = _DefaultStationRules
        ' ChooseCategory is given the default rules, while ScheduleLogItemAsync receives these
        ' rules returned for this clock.
        Dim currentDateAdjustedStationRules As StationRules = Await GetActiveStationRulesAsync(params.ChooseItemParams.Clock)

        ' The loop stops once the length strictly exceeds MinimumDuration, or at 10000 log items
        ' when items keep adding little or no length, or when a clock without song slots can add
        ' no link.
        Do Until runningDuration > settings.MinimumDuration Or params.LogItems.Count >= 10000
            'Update generation progress dialog
            If params.ChooseItemParams.ChooseItemsProgress IsNot Nothing Then
                ' Stays at or below 95 because the loop body only runs while runningDuration does
                ' not exceed MinimumDuration; e.g. 30 of 60 minutes gives 95 * 0.5 = 47.5.
                ' Math.Max keeps the divisor at least 1 second when MinimumDuration is zero.
                params.ChooseItemParams.ChooseItemsProgress.Progress = 95 * ((runningDuration.TotalSeconds /
                                                                                        Math.Max(1, settings.MinimumDuration.TotalSeconds)))
            End If

            'Should We Add A Link?
            If settings.UseAutoAddLinkInterval And sameItemsInARow >= settings.AutoAddLinkInterval Then
                ' Snapshot of the count, so the check after the link block can tell whether a link
                ' was actually added.
                Dim logItemsBeforeLink As Integer = params.LogItems.Count
                If params.LinkSlots.Count > 0 Then
                    Append("Inserting Link after " & sameItemsInARow & " items")
                    Dim chosenCategory As Integer = ChooseCategory(MyriadItemTypes.Link, params.LinkSlots, defaultRules, rand)
                    ' When the chosen category has no candidate list, no link is placed, yet the
                    ' counter is still reset below.
                    If params.AllLinkItemsPerCategory.ContainsKey(chosenCategory) Then
                        Dim availabelLinks As List(Of CategoryItem) = params.AllLinkItemsPerCategory(chosenCategory)

                        If Not params.ChooseItemParams.ChooseItemsProgress Is Nothing Then
                            ' Falls back to the category number when the station has no attribute
                            ' for it.
                            Dim categoryDescription As String = chosenCategory.ToString
                            Dim stationAttribute As StationAttribute = _Storage _
                                .MyriadDatabase _
                                .GetStationAttribute(params.ChooseItemParams.AttributesStationId,
                                                     MyriadItemTypes.Link,
                                                     AttributeTypeInfo.AttributesTypeEnum.Category,
                                                     chosenCategory)
                            If stationAttribute IsNot Nothing Then
                                categoryDescription = stationAttribute.Description
                            End If
                            params.ChooseItemParams.ChooseItemsProgress.Caption = $"Choosing {categoryDescription} item..."
                        End If
                        'Add Link to Log
                        Dim logItemResult As ScheduleLogItemResult = Await ScheduleLogItemAsync(params.ChooseItemParams,
                                                                     params.PlayoutLog,
                                                                     params.LogItems,
                                                                     params.SchedulePlusMode,
                                                                     newDateTimeUtc,
                                                                     MyriadItemTypes.Link,
                                                                     chosenCategory,
                                                                     availabelLinks,
                                                                     currentDateAdjustedStationRules,
                                                                     Nothing)
                        Dim nextLogItem As LogItem = logItemResult.LogItem
                        'The above routine will return Nothing If no item was found: If a valid item is returned we are done this iteration:
                        If nextLogItem IsNot Nothing AndAlso nextLogItem.ItemStatus <> LogItemStatusEnum.Bad Then
                            ' Bad links are dropped, unlike bad songs below, so a failed link adds
                            ' neither an item nor any length.
                            params.LogItems.Add(nextLogItem)
                            runningDuration += nextLogItem.EffectiveMainLength
                            newDateTimeUtc += nextLogItem.EffectiveMainLength

                            ' With MediaItem Nothing the ?. yields Nothing, which the If treats as
                            ' false, so no bound item is looked up.
                            If nextLogItem.MediaItem?.HasBoundItem Then
                                'Add Link To Sync With Bound Item
                                Dim boundLogItem As LogItem = params.PlayoutLog.GetNewLogItemFromMediaId(nextLogItem.MediaItem.BoundItemMediaId)
                                If boundLogItem IsNot Nothing Then
                                    boundLogItem.SaveNeeded = True
                                    ' IndexOf finds where the link sits; Before inserts at that
                                    ' index, pushing the link one place later, and After inserts
                                    ' directly behind it.
                                    Dim indexOfItem As Integer = params.LogItems.IndexOf(nextLogItem)
                                    Select Case nextLogItem.MediaItem.BoundItemPosition
                                        'Place standard (non-entry) bound item before selected item
                                        Case MediaItem.BoundItemPositionEnum.Before
                                            params.LogItems.Insert(indexOfItem, boundLogItem)
                                        Case Else 'After
                                            params.LogItems.Insert(indexOfItem + 1, boundLogItem)
                                    End Select
                                    ' The bound item's length counts toward the total and the next
                                    ' start time just like the main item's.
                                    runningDuration += boundLogItem.EffectiveMainLength
                                    newDateTimeUtc += boundLogItem.EffectiveMainLength
                                End If
                            End If
                        End If

                    End If

                End If
                ' With no song slots, a link attempt that added nothing means no later iteration
                ' can add length either, so the loop ends rather than running on to the item cap.
                If params.SongSlots.Count = 0 AndAlso params.LogItems.Count = logItemsBeforeLink Then
                    Exit Do
                End If
                'Always reset count
                sameItemsInARow = 0
            End If

            'Should We Add A Song?
            If params.SongSlots.Count > 0 Then

                Dim chosenCategory As Integer = ChooseCategory(MyriadItemTypes.Song, params.SongSlots, defaultRules, rand)

                'Force all rules to be broken - Choose Randomly!
                If chosenCategory = 0 Then
                    If params.ChooseItemParams.ForceAllRulesToBeBreakable Then
                        If params.SongSlots.Count > 0 Then
                            ' Next's upper bound is exclusive, so the index always falls inside
                            ' SongSlots; e.g. with 4 slots it is 0 to 3.
                            Dim randomIndex As Integer = rand.Next(0, params.SongSlots.Count)
                            chosenCategory = params.SongSlots(randomIndex)
                        End If
                    End If
                End If

                Append($"Choosing for Category '{chosenCategory}'", DebugMode.Maximum)
                ' A category with no entry in the dictionary goes to the emergency branch below.
                If params.AllSongItemsPerCategory.ContainsKey(chosenCategory) Then


                    Dim availableSongs As List(Of CategoryItem) = params.AllSongItemsPerCategory(chosenCategory)

                    'CHOOSING A SONG TO SCHEDULE - PHASE TWO

                    If Not params.ChooseItemParams.ChooseItemsProgress Is Nothing Then
                        Dim categoryDescription As String = chosenCategory.ToString
                        Dim stationAttribute As StationAttribute = _Storage _
                            .MyriadDatabase _
                            .GetStationAttribute(params.ChooseItemParams.AttributesStationId,
                                                 MyriadItemTypes.Song,
                                                 AttributeTypeInfo.AttributesTypeEnum.Category,
                                                 chosenCategory)
                        If stationAttribute IsNot Nothing Then
                            categoryDescription = stationAttribute.Description
                        End If
                        params.ChooseItemParams.ChooseItemsProgress.Caption = $"Choosing {categoryDescription} item..."
                    End If

                    'Add Song to the Log
                    Dim logItemResultSong As ScheduleLogItemResult = Await ScheduleLogItemAsync(params.ChooseItemParams,
                                                                params.PlayoutLog,
                                                                params.LogItems,
                                                                params.SchedulePlusMode,
                                                                newDateTimeUtc,
                                                                MyriadItemTypes.Song,
                                                                chosenCategory,
                                                                availableSongs,
                                                                currentDateAdjustedStationRules,
                                                                Nothing)
                    ' Nothing here means no candidate fitted: nothing is added, no length is
                    ' gained, and the counter still increments at the bottom.
                    Dim nextLogItem As LogItem = logItemResultSong.LogItem
                    'The above routine will return Nothing If no item was found: If a valid item is returned we are done this iteration:
                    If nextLogItem IsNot Nothing Then
                        ' A bad song is kept in the log, and an estimated length advances the
                        ' total and the time so the loop keeps moving toward MinimumDuration.
                        If nextLogItem.ItemStatus = LogItemStatusEnum.Bad Then 'Add error to log!
                            Dim averageItemLength As TimeSpan
                            Dim categoryWeighting As AttributeWeighting = params.ChooseItemParams _
                            .Clock _
                            .Settings _
                            .GetCategoryWeighting(MyriadItemTypes.Song, chosenCategory)
                            If categoryWeighting IsNot Nothing Then
                                averageItemLength = categoryWeighting.AverageLength
                            End If
                            ' Uses 3.5 minutes (210 seconds) when the clock has no weighting for
                            ' this category or its average length is zero or negative.
                            If averageItemLength <= TimeSpan.Zero Then
                                averageItemLength = TimeSpan.FromMinutes(3.5)
                            End If
                            params.LogItems.Add(nextLogItem)
                            runningDuration += averageItemLength
                            newDateTimeUtc += averageItemLength
                            sameItemsInARow += 1
                            ' Continue skips the increment at the bottom, so the counter still
                            ' rises by exactly one, and no slots are removed for a bad song.
                            Continue Do

                        Else

                            params.LogItems.Add(nextLogItem)

                            'Test if we have a Bind-Item that must be placed with this item
                            If nextLogItem.MediaItem?.HasBoundItem Then
                                'Add Bind to Sync With Bound Item
                                Dim boundLogItem As LogItem = params.PlayoutLog.GetNewLogItemFromMediaId(nextLogItem.MediaItem.BoundItemMediaId)
                                If boundLogItem IsNot Nothing Then
                                    boundLogItem.SaveNeeded = True
                                    ' Same placement as for links: Before shifts the song one
                                    ' place later, After puts the bound item right behind it.
                                    Dim indexOfItem As Integer = params.LogItems.IndexOf(nextLogItem)
                                    Select Case nextLogItem.MediaItem.BoundItemPosition
                                        'Place standard (non-entry) bound item before selected item
                                        Case MediaItem.BoundItemPositionEnum.Before
                                            params.LogItems.Insert(indexOfItem, boundLogItem)
                                        Case Else 'After
                                            params.LogItems.Insert(indexOfItem + 1, boundLogItem)
                                    End Select
                                    ' The bound item's length is added before the song's own; both
                                    ' feed the same sums, so the order does not change the totals.
                                    runningDuration += boundLogItem.EffectiveMainLength
                                    newDateTimeUtc += boundLogItem.EffectiveMainLength
                                End If
                            End If

                            runningDuration += nextLogItem.EffectiveMainLength
                            newDateTimeUtc += nextLogItem.EffectiveMainLength


                            'Remove as many slots as length of item without beating up the CPU but never remove last item.
                            Dim slotsCountForLength As Integer = CInt(Max(Math.Floor(nextLogItem.EffectiveMainLength.TotalSeconds),
                                                                           1))
                            ' Example: a 215.6 second song asks for 215 removals, but if its
                            ' category appears 5 times in SongSlots only 4 are removed, leaving
                            ' one so the category can still be chosen later. The loop also stops
                            ' early if Remove finds no matching entry.
                            Dim remainingSlotsForCategory As Integer =
                                params.SongSlots.Where(Function(x) x = chosenCategory).Count
                            For i = 1 To slotsCountForLength
                                If remainingSlotsForCategory > 1 Then
                                    If params.SongSlots.Remove(chosenCategory) Then
                                        remainingSlotsForCategory -= 1
                                    Else
                                        Exit For
                                    End If
                                Else
                                    Exit For
                                End If
                            Next

                        End If

                    End If
                Else
                    'Add a bad item for a category without items
                    Dim emergencyItem As LogItem = New LogItem With {
                        .ItemType = MyriadItemTypes.Song,
                        .ItemStatus = LogItemStatusEnum.Bad,
                        .ChainType = IIf(params.PlayoutLog.StationSettings.LogEditing.NewItemsStopAtEnd, LogItemChainTypeEnum.Stop, LogItemChainTypeEnum.Auto)
                    }
                    ' Records the rejection under SongCategoryMinMaxSep, with zeros for the other
                    ' numeric arguments.
                    emergencyItem.AddRejectedItem(New RejectedItem(_StationId,
                                                        MyriadItemTypes.Song,
                                                        0,
                                                        RuleBase.RuleNumberEnum.SongCategoryMinMaxSep,
                                                        0))
                    ' This adds no length; if ChooseCategory keeps returning categories without
                    ' items, only the 10000-item cap ends the loop.
                    params.LogItems.Add(emergencyItem)
                    StorePreviousItem(emergencyItem)
                End If

            ElseIf Not settings.UseAutoAddLinkInterval OrElse params.LinkSlots.Count = 0 Then
                ' There are no song slots and no link can be added, so nothing can extend the log
                ' and the loop stops.
                Exit Do
            End If

            'Always increase count
            sameItemsInARow += 1
        Loop
        ExitMethod2(DebugMode.Normal, "")
        ' This is the only return, so every call that finishes without an exception reports True.
        Return True
    End Function

#End Region

#End Region

End Class

End Namespace
