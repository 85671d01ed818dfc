Imports System.ComponentModel
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.HardwareServiceCore5
Imports GaldeLio.MyriadDatabaseCore5.Schedule.Rules
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.MediaItemScheduling

Namespace Schedule
Partial Public Class Scheduler
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Fills params.Clock with songs and links from the database and returns the log items,
    ''' including any hour-start, start and finishing items. Returns Nothing when the database,
    ''' params or clock is missing, when a simple clock gets no song slots, or on any exception.
    ''' </summary>
    Public Async Function ChooseItemsBasicAsync(params As ChooseItemsParams) As Task(Of LogItems)
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")

        ' Also exits when _Storage itself is Nothing.
        If _Storage?.MyriadDatabase Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No instantTrack/db object")
            Return Nothing
        End If

        If params Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No params")
            Return Nothing
        End If

        If params.Clock Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No params clock")
            Return Nothing
        End If

        ___BRDebug.Append($"StationID: {params.StationId}, AttributesStationID: {params.AttributesStationId}, Clock: {params.Clock?.ClockName}", DebugMode.Normal, DebugIndent.None)

        ClearCachesAndRules()

        Dim metricsProperties = params.Clock.GetMetricsProperties()
        Dim metricsMetrics = params.Clock.GetMetricsMetrics()
        Dim watch = Stopwatch.StartNew()

        Dim db As MyriadDatabase = _Storage.MyriadDatabase

        Try
            ' One connection stays open across all category reads and the choose pass, and is
            ' disposed on return or on error.
            Using myConn = Await db.GetNewDbConnectionAsync(False)
                Dim MyriadLog As MyriadLog = db.GetSharedPlayoutLog(params.StationId, params.SilentMode)

                Dim itemsFound = New LogItems()
                Dim durationFound = TimeSpan.Zero
                Dim clkSet = params.Clock.Settings

                Dim stationRules As Rules.StationRules = Await GetActiveStationRulesAsync(params.Clock)
                ' Without an active rule set the default station rules are used, so stationRules
                ' is never Nothing below.
                If stationRules Is Nothing Then stationRules = _DefaultStationRules

                ' in the ForceAllRulesToBeBreakable option is checked, it implies that ALL active Category Rules in the active rule set are made breakable
                ' - this (the ForceAllRulesToBeBreakable property) is set when choosing a set of previous items
                ' - this override to Breakable means that the most possible items will be chosen to fill the clock
                If params.ForceAllRulesToBeBreakable Then
                    ' Sets IsBreakable on the rule objects reached through params.Clock; nothing
                    ' in this method sets it back.
                    For Each rs In params.Clock.SongCategoryRules.Values
                        For Each r In rs.Rules
                            r.IsBreakable = True
                        Next
                    Next
                    For Each rs In params.Clock.LinkCategoryRules.Values
                        For Each r In rs.Rules
                            r.IsBreakable = True
                        Next
                    Next
                End If

                ' These defaults apply before the hour-start item below reads
                ' DestinationDateTimeUtc, and before clockParams, the SQL parameters and the hour
                ' filter read both values.
                If params.DateTimeUtcToSeparateFrom.Equals(Date.MinValue) Then
                    params.DateTimeUtcToSeparateFrom = Date.UtcNow
                End If
                If params.DestinationDateTimeUtc.Equals(Date.MinValue) Then
                    params.DestinationDateTimeUtc = params.DateTimeUtcToSeparateFrom
                End If

                If params.ExpectedUse = ChooseItemsParams.ExpectedUseEnum.KeepClockFull Then
                    ' The hour start is the destination truncated to its UTC hour: 14:37 UTC gives
                    ' 14:00 on the same date.
                    Dim hourStartInfo = New ILog.HourStartItem()
                    With hourStartInfo
                        If String.IsNullOrWhiteSpace(params.Clock.ClockName) Then
                            .ShowTitle = "Scheduled Hour"
                        Else
                            .ShowTitle = params.Clock.ClockName
                            .ShowReference = .ShowTitle
                        End If
                        .HourMode = CType(params.Clock.HourMode, DbCoreShared.QaeModeEnum)
                        .HourFlags = .HourFlags Or LogItemFlagsEnum.HourInstantTrack Or LogItemFlagsEnum.HourScheduled
                        ' .ShowStartDateTimeUtc is used when deciding how far out we can look at blocks and their starting times
                        .HourStartDateTimeUtc = params.DestinationDateTimeUtc.Date + TimeSpan.FromHours(params.DestinationDateTimeUtc.Hour)
                    End With
                    itemsFound.Add(hourStartInfo.GetAsLogItem)
                End If

                If params.ReadItemsProgress IsNot Nothing Then
                    params.ReadItemsProgress.Progress = 0
                    params.ReadItemsProgress.Success = ProgressItem.SuccessEnum.NotFinished
                    params.ReadItemsProgress.Caption = "Reading basic Clock details"
                End If

                If params.ChooseItemsProgress IsNot Nothing Then
                    params.ChooseItemsProgress.Caption = "Choosing items"
                    params.ChooseItemsProgress.Progress = 0
                    params.ChooseItemsProgress.Success = ProgressItem.SuccessEnum.NotFinished
                End If

                Dim finishingItem As LogItem = Nothing

                If params.Clock.ClockType = Clock.ClockTypeEnum.SimpleClock Then
                    ___BRDebug.Append($"StationID: {params.StationId}, AttributesStationID: {params.AttributesStationId}, using SimpleClock '{params.Clock.ClockName}'", DebugMode.Maximum, DebugIndent.None)

                    ' add in the start item/automation
                    If clkSet.UseStartWithMediaId And clkSet.StartWithMediaId > 0 Then
                        ' throw in the known starting item
                        Dim startingMedia = GetOrReadMediaItemFromCache(clkSet.StartWithMediaId, params.AttributesStationId, params.SilentMode)
                        ' A start item that cannot be built is skipped, and its length is not
                        ' counted.
                        Dim startingItem = MyriadLog.GetNewLogItemFromMediaItem(startingMedia)
                        If startingItem IsNot Nothing Then
                            itemsFound.Add(startingItem)
                            durationFound += startingItem.EffectiveMainLength
                        End If
                    End If

                    If clkSet.UseStartAutoHook Then
                        Dim newAutoHook = DevComponents.WPF.Controls.CloneObject.Clone(clkSet.StartAutoHook)
                        Dim newHook = New LogItem With {.ItemType = MyriadItemTypes.AutoHook}
                        With newHook
                            ' The cloned hook settings are carried as JSON in
                            ' InformationString(1).
                            .InformationString(1) = Newtonsoft.Json.JsonConvert.SerializeObject(newAutoHook)
                            .ItemStatus = LogItemStatusEnum.Good
                            ' The new hook stops at its end when the station's NewItemsStopAtEnd
                            ' setting is on; otherwise it chains on automatically.
                            .ChainType = IIf(MyriadLog.StationSettings.LogEditing.NewItemsStopAtEnd, LogItemChainTypeEnum.Stop, LogItemChainTypeEnum.Auto)
                        End With
                        itemsFound.Add(newHook)
                    End If

                    ' add a mediaitem at the end
                    If clkSet.UseFinishWithMediaId And clkSet.FinishWithMediaId > 0 Then
                        ' throw in the known finishing item
                        Dim endingMedia = GetOrReadMediaItemFromCache(clkSet.FinishWithMediaId, params.AttributesStationId, params.SilentMode)
                        finishingItem = MyriadLog.GetNewLogItemFromMediaItem(endingMedia)
                        ' The finishing item's length is counted before choosing so the fill
                        ' leaves room for it. The item itself is only appended after the choose
                        ' pass, so it ends the list.
                        If finishingItem IsNot Nothing Then durationFound += finishingItem.EffectiveMainLength
                    End If
                    If params.ReadItemsProgress IsNot Nothing Then
                        params.ReadItemsProgress.Progress = 10
                    End If
                Else
                    ' making a copy because the original log items could be possibly used (which is undesirable)
                    ' shouldn't have to do this, but who knows what the .Clock may be
                    ___BRDebug.Append($"StationID: {params.StationId}, AttributesStationID: {params.AttributesStationId}, using Advanced '{params.Clock.ClockName}'", DebugMode.Maximum, DebugIndent.None)

                    For Each itm In params.Clock.ClockItems
                        itemsFound.Add(itm.DeepCopy)
                    Next
                End If

                Dim clockParams As New ChooseClockItemsParams(params, itemsFound, MyriadLog, IsSchedulePlusEnabled)
                Dim getCategoriesSql As String = ""
                getCategoriesSql = GETCATEGORY_BY_MOSTRESTED_FIELDSQL
                getCategoriesSql &= ",(SELECT MediaAttributes.StationId as s, MediaAttributes.AttributeType as t, MediaAttributes.AttributeIndex as i,
MediaAttributes.AttributeNumber as n, MediaAttributes.AttributeLevel as l
FROM MediaAttributes 
WHERE MediaAttributes.MediaId=Media.MediaId AND MediaAttributes.StationId=@StationID
ORDER BY MediaAttributes.AttributeType,MediaAttributes.AttributeIndex
FOR XML PATH('a'),ROOT ('attrs')) as PerStationAttrs "

                getCategoriesSql &= GETCATEGORY_BY_MOSTRESTED_FROMSQL

                ' only select stuff that's NOT hour restricted, if it's (a) then auto -fill mustn't be scheduled for it in the next 24hrs
                Dim destDateLocal As DateTime = params.DestinationDateTimeUtc.ToLocalTime
                ' Weekday with vbMonday numbers Monday 1 through Sunday 7, which selects the
                ' column NumericIntValue1 to NumericIntValue7. The day and hour come from local
                ' time, not UTC.
                Dim wkdy = Weekday(destDateLocal, vbMonday)
                ' Bit mask for the local hour of the destination: 15:xx local gives 2^15 = 32768,
                ' and hour 23 gives 8388608, which still fits an Integer. A row is kept when that
                ' bit is clear in the weekday column or the column is NULL.
                Dim hrmin As Integer = 2 ^ destDateLocal.Hour
                getCategoriesSql &= $" AND ((MediaScheduling.NumericIntValue{wkdy.ToInvariantString()} & {hrmin} =0) OR (MediaScheduling.NumericIntValue{wkdy.ToInvariantString()} IS NULL)) "

                getCategoriesSql &= GETCATEGORY_BY_MOSTRESTED_ORDERBY_SQL
                getCategoriesSql = MyriadLog.ProcessSqlString(getCategoriesSql)

                ' decide on timespan we should search for stuff over...
                Dim categoriesCmd As New SqlClient.SqlCommand(getCategoriesSql, myConn)
                With categoriesCmd
                    .Parameters.Add("@comparisonDate", SqlDbType.DateTime2).Value = params.DateTimeUtcToSeparateFrom
                    .Parameters.Add("@startDateTime", SqlDbType.DateTime2).Value = params.DestinationDateTimeUtc
                    ' The search window runs from the destination to the destination plus the
                    ' clock's minimum duration: 14:00 with 60 minutes gives 14:00 to 15:00.
                    .Parameters.Add("@endDateTime", SqlDbType.DateTime2).Value = params.DestinationDateTimeUtc.Add(clkSet.MinimumDuration)
                    .Parameters.Add("@stationId", SqlDbType.Int).Value = params.AttributesStationId
                    .Parameters.Add("@SchedulingHourRestrictions", SqlDbType.Int).Value = SchedulingItemTypeEnum.RestrictionHour
                    .Parameters.Add("@itemType", SqlDbType.Int).Value = MediaItemTypes.Media
                    .Parameters.Add("@attributeType", SqlDbType.Int).Value = AttributeTypeInfo.AttributesTypeEnum.Category
                    .Parameters.Add("@attributeNumber", SqlDbType.Int).Value = 1
                End With

                ' each Song/Link per hour should be feasibly the maximum duration + minimum time to next item?
                ' note that maximum duration is likely 0 if the rule is to be not restricted by song length
                ' note also (!!!) maximum time to next item is taken from either:
                ' (b) Station Settings, or (it appears) -
                ' (a) The i-th song/link item in the existing CLOCK in the Database
                Dim expectedDurationPerItem As Integer = clkSet.MinimumDuration.TotalSeconds
                ' I'm not 100% sure that this is correct, but it would prevent a div(zero) errors
                If expectedDurationPerItem <= 0 Then expectedDurationPerItem = 3600
                ' One Random is shared by every category and type. Separate instances created in
                ' quick succession on this framework can share a time-based seed.
                Dim randomObj As New Random()

                ' Links are read only when the clock auto-adds links or is an advanced clock;
                ' otherwise only songs get categories and slots.
                Dim songCategoryChooseDbItems = clkSet.UseAutoAddLinkInterval Or params.Clock.ClockType = Clock.ClockTypeEnum.AdvancedClock
                Dim requiredItems As MediaItemTypes() = If(songCategoryChooseDbItems,
                    {MediaItemTypes.Media, MediaItemTypes.Link},
                    {MediaItemTypes.Media})

                ' Kept across the dbType passes, but only read inside the category loop, which
                ' runs only when the count was non-zero and the sum was just recomputed.
                Dim totalWeights As Integer
                For Each dbType In requiredItems

                    If params.ReadItemsProgress IsNot Nothing Then
                        params.ReadItemsProgress.Caption = $"Reading {dbType.ToString()}s"
                        ' Each type read adds 40 to the progress. A simple clock goes 10, 50, 90
                        ' and an advanced one 0, 40, 80, before the final 100 below.
                        params.ReadItemsProgress.Progress += 40
                    End If

                    ' We're choosing from items stored in the database, and we do 2 things:
                    ' (a) read all Song/Link items that satisfy the Category rules
                    '   For this read, I don't think we take into account Separations (the mostrestedfirst etc.)
                    ' (b) sort the returned list into a random order but deal with the most restricted first
                    '
                    ' Note that since the items we want to choose from now are limited to items in hourly Clock,
                    ' that list will have been pre-limited to items that are valid within the given time range
                    Dim filterAttrIndexes As List(Of Integer) = Nothing
                    If params.Clock.ClockType = Clock.ClockTypeEnum.AdvancedClock Then
                        ' restrict the clock to limited song categories
                        filterAttrIndexes = (From i In params.Clock.ClockItems
                                             Where i.ItemType = dbType
                                             Select Convert.ToInt32(i.Information(2))).Distinct().ToList
                    End If

                    ' Get the categories for the DB query (the second Rule category parameter)
                    Dim relevantCats = Enumerable.Where(stationRules.Settings.GetAttributeTypeCriteria(dbType, AttributeTypeInfo.AttributesTypeEnum.Category),
                                                        Function(csrCatPair) ' only interested in Category Rules
                                                            ' Criteria with both AttributesOrder and
                                                            ' AttributesLevel set are left out of the category
                                                            ' read.
                                                            If csrCatPair.Value.AttributesOrder AndAlso csrCatPair.Value.AttributesLevel Then Return False
                                                            Return True
                                                        End Function).ToList
                    relevantCats.RemoveAll(Function(kvpCatRule) ' need must be > 2 as we filter against it
                                               If Not kvpCatRule.Value.DefaultOrUnrelatedLevels.CanInclude Then Return True
                                               If Not System.Threading.Thread.CurrentThread.IsAlive Then Return True ' thread aborted
                                               Return False
                                           End Function)

                    If relevantCats.Count > 0 Then
                        totalWeights = Enumerable.Sum(From c In relevantCats Select c.Value.Weighting)
                        System.Diagnostics.Debug.Assert(totalWeights > 0)
                    End If

                    For Each csrCat In relevantCats
                        Dim foundItems As New List(Of CategoryItem)

                        ' The same command is reused for every category. Only these two parameters
                        ' change; the rest were set once above.
                        categoriesCmd.Parameters("@itemType").Value = dbType
                        categoriesCmd.Parameters("@attributeNumber").Value = csrCat.Key
                        Try
                            Using reader = Await categoriesCmd.ExecuteReaderRetryAsync(5, 250)
                                While Await reader.ReadAsync
                                    Dim newCatItem = New CategoryItem()
                                    With newCatItem

                                        Try
                                            ' If SepMins cannot be read, the row is still added,
                                            ' with Separation left as CategoryItem has it.
                                            .Separation = TimeSpan.FromMinutes(SafeItem(reader, "SepMins", 0))
                                        Catch ex As Exception

                                        End Try
                                    End With

                                    FillCategoryItemFromRecordset(newCatItem, reader, params.AttributesStationId, params.DestinationDateTimeUtc, randomObj,
                            params.SilentMode)

                                    foundItems.Add(newCatItem)
                                End While
                            End Using

                            ___BRDebug.Append($"Read {foundItems.Count} items for Category {csrCat.Key}", DebugMode.Maximum, DebugIndent.None)

                            If foundItems.Count > 0 Then
                                ' Group By keeps groups in the order their keys first appear in
                                ' the reader, so the band order comes from the SQL ORDER BY and
                                ' only items inside one band are shuffled. Bands are 15 minutes
                                ' wide after CLng rounds the separation: 14.4 minutes gives 14 and
                                ' band 0, 14.6 gives 15 and band 15, and 44 gives band 30.
                                Dim sortedItems = (From i In foundItems
                                                   Group i By MinutesGroup = 15 * (CLng(i.Separation.TotalMinutes) \ 15) Into Group).ToList

                                Dim newList As New List(Of CategoryItem)
                                For Each kvp In sortedItems
                                    newList.AddRange(RandomizeList(kvp.Group.ToList))
                                Next
                                foundItems = newList

                                ___BRDebug.Append($"Sorted {foundItems.Count} items for Category {csrCat.Key}", DebugMode.Maximum, DebugIndent.None)
                            End If

                            Select Case dbType
                                Case MediaItemTypes.Link
                                    ' A category is registered even when it returned no rows; it
                                    ' then gets no slots below.
                                    clockParams.AllLinkItemsPerCategory.Add(csrCat.Key, foundItems)
                                Case MediaItemTypes.Media
                                    clockParams.AllSongItemsPerCategory.Add(csrCat.Key, foundItems)
                            End Select

                            If foundItems.Count > 0 AndAlso csrCat.Value.Weighting > 0 Then
                                ' Each SongItem currently in the database will only be present
                                ' say the average number of times it is repeated based on it's current weighting
                                ' we need to calculate then how many items are likely to be necessary to autofill the hour
                                Dim numRequiredItems As Integer = Max((expectedDurationPerItem) * (csrCat.Value.Weighting / totalWeights), 1)
                                With clockParams
                                    For i = 0 To numRequiredItems - 1
                                        Select Case dbType
                                            Case MediaItemTypes.Link
                                                .LinkSlots.Add(csrCat.Key)
                                            Case MediaItemTypes.Media
                                                .SongSlots.Add(csrCat.Key)
                                        End Select
                                    Next
                                End With
                            End If
                        Catch ex As Exception
                            ' A failure ends only this category. Entries already added for it
                            ' stay, and the loop moves to the next category.
                            ___BRDebug.ReportError($"reading items in Song Category {csrCat.Key} from the database", ex, params.SilentMode)
                            ' And carry on to next Song Category
                        End Try
                    Next
                Next

                ' Only a simple clock fails when no song slots were made. An advanced clock goes
                ' on to choose with whatever was read.
                If params.Clock.ClockType = Clock.ClockTypeEnum.SimpleClock Then
                    If clockParams.SongSlots.Count = 0 Then
                        If params.ReadItemsProgress IsNot Nothing Then
                            params.ReadItemsProgress.Success = ProgressItem.SuccessEnum.Failed
                        End If
                        If Not params.SilentMode Then MessageBox.Show("Schedule/AutoFill problem: No Categories were selected to choose items from, or the chosen categories had no items that are valid for this time range", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "no category weighting")
                        Return Nothing
                    End If
                End If

                If params.ReadItemsProgress IsNot Nothing Then
                    params.ReadItemsProgress.Caption = "Reading items"
                    params.ReadItemsProgress.Progress = 100
                    params.ReadItemsProgress.Success = ProgressItem.SuccessEnum.Success
                End If

                ' The elapsed time here covers setup and all database reads, before any choosing.
                metricsMetrics.Add("readDatabaseInfoTimeTakenDuration", watch.ElapsedMilliseconds)

                If params.Clock.ClockType = Clock.ClockTypeEnum.SimpleClock Then
                    Await ChooseSimpleClockItemsAsync(clockParams, durationFound)
                Else
                    Await ChooseAdvancedClockItemsAsync(clockParams)
                End If

                ' add in a final mediaitem if we aren't using anything from the end of the Clock
                If finishingItem IsNot Nothing Then itemsFound.Add(finishingItem)

                If params.ChooseItemsProgress IsNot Nothing Then
                    params.ChooseItemsProgress.Caption = "Hour Completed"
                    params.ChooseItemsProgress.Progress = 100
                    params.ChooseItemsProgress.Success = ProgressItem.SuccessEnum.Success
                End If
                watch.Stop()
                metricsMetrics("numberSongs") = itemsFound.Where(Function(i) i.ItemType = MyriadItemTypes.Media).Count
                metricsMetrics("numberLinks") = itemsFound.Where(Function(i) i.ItemType = MyriadItemTypes.Link).Count
                metricsMetrics.Add("totalTimeTakenDuration", watch.ElapsedMilliseconds)
                _MetricsWatcher.TrackEvent("chooseItems", metricsProperties, metricsMetrics)
                ___BRDebug.ExitMethod2(DebugMode.Normal, "")
                Return itemsFound

            End Using
        Catch ex As Exception
            ' Catches failures from every step after the checks, including the choose passes.
            ' Progress items are not marked failed here.
            ___BRDebug.ReportError("getting a connection to the database to choose Clock items", ex, params.SilentMode)
            ___BRDebug.ExitMethod2(DebugMode.Normal, $"StationID: {params.StationId}")
            Return Nothing
        End Try
    End Function

End Class
End Namespace
