' Turns an advanced clock into the list of log items for one scheduled hour, then has the clock's
' song and link categories filled in by ChooseAdvancedClockItemsAsync. ScheduleCopyAsync checks
' its inputs, opens a database connection and optionally adds an hour start item. It then
' deep-copies each clock item, adding attribute descriptions, split group details, media data and
' bound items as it goes. After that it asks the database, category by category, whether any media
' is eligible for the destination hour, and adds weighted slots to a ChooseClockItemsParams. That
' object carries the same log item list into the chooser, and the filled list is returned. Nothing
' is returned when any check fails or any exception escapes.
#Region "Imports"

Imports GaldeLio.Common5
Imports GaldeLio.Common5.Extensions
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadCore5.Splits
Imports GaldeLio.MyriadCore5.Streaming
Imports GaldeLio.MyriadDatabaseCore5.Schedule.Rules
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports GaldeLio.MyriadMediaEngineCore5

#End Region

Namespace Schedule

Partial Public Class Scheduler
    Implements INotifyPropertyChanged

#Region "Read Copy Clock"


    ''' <summary>
    ''' Every early exit and the outer catch return Nothing, so callers must treat Nothing as "no
    ''' schedule built" rather than as an empty hour.
    ''' </summary>
    Friend Async Function ScheduleCopyAsync(ByVal params As ChooseItemsParams, schedulePlusMode As Boolean) As Task(Of LogItems)

        ___BRDebug.EnterMethod(DebugMode.Normal, "")

        Dim DB = _Storage?.MyriadDatabase
        If DB Is Nothing Then
            ___BRDebug.ExitMethod(DebugMode.Normal, "No database object")
            Return Nothing
        End If

        If params Is Nothing Then
            ___BRDebug.ExitMethod(DebugMode.Normal, "No params")
            Return Nothing
        End If

        If params.Clock Is Nothing Then
            ___BRDebug.ExitMethod(DebugMode.Normal, "No params clock")
            Return Nothing
        End If

        ' Only advanced clocks go through this path, so a simple clock is rejected before any
        ' database work starts.
        If params.Clock.ClockType = Clock.ClockTypeEnum.SimpleClock Then
            ___BRDebug.ExitMethod(DebugMode.Normal, "Can't use Simple Clocks in Enhanced mode")
            Return Nothing
        End If

        ___BRDebug.Append(DebugMode.Normal, String.Format("StationID: {0}, AttributesStationID: {1}, Clock: {2}", params.StationId, params.AttributesStationId, If(params.Clock?.ClockName, "")))

        ' This runs before the Try block, so an exception thrown here is not caught by the handler
        ' at the end of the method.
        ClearCachesAndRules()

        Try

            Using SQLDB = Await DB.GetNewDbConnectionAsync(False)

                ' The shared playout log is cast to MyriadLog; if it is some other type, the
                ' InvalidCastException goes to the outer catch and the method returns Nothing.
                Dim aLog = CType(DB.GetSharedPlayoutLog(params.StationId, params.SilentMode), MyriadLog)

                Dim logItems = New LogItems

                Dim settings = params.Clock.Settings

                Dim stationRules = Await GetActiveStationRulesAsync(params.Clock)

                ' When the clock yields no active station rules, the Scheduler's default rules are
                ' used, so stationRules is non-null from here on.
                If stationRules Is Nothing Then
                    stationRules = _DefaultStationRules
                End If

                'If we need to, set all rules to be breakable
                If params.ForceAllRulesToBeBreakable Then
                    ' Only the rule sets held by the clock's song and link category dictionaries
                    ' are changed; stationRules is left as it is.
                    For Each attrRuleSet In params.Clock.SongCategoryRules.Values
                        For Each Rule In attrRuleSet.Rules
                            Rule.IsBreakable = True
                        Next
                    Next
                    For Each attrRuleSet In params.Clock.LinkCategoryRules.Values
                        For Each Rule In attrRuleSet.Rules
                            Rule.IsBreakable = True
                        Next
                    Next
                End If

                ' These defaults must be set before the hour start item, the hour mask and the
                ' query window below are built from DestinationDateTimeUtc.
                If params.DateTimeUtcToSeparateFrom.Equals(DateTime.MinValue) Then
                    ' Example: if both times are MinValue, the separation time becomes the current
                    ' UTC time, and the destination below then takes that same value.
                    params.DateTimeUtcToSeparateFrom = DateTime.UtcNow
                End If

                If params.DestinationDateTimeUtc.Equals(DateTime.MinValue) Then
                    params.DestinationDateTimeUtc = params.DateTimeUtcToSeparateFrom
                End If

                If params.ExpectedUse = ChooseItemsParams.ExpectedUseEnum.HourSchedule Then
                    ' The hour start item is added before any clock item, so it is always first in
                    ' the returned list.
                    Dim item As ILog.HourStartItem = New ILog.HourStartItem
                    If String.IsNullOrWhiteSpace(params.Clock.ClockName) Then
                        item.ShowTitle = "Scheduled Hour"
                    Else
                        item.ShowTitle = params.Clock.ClockName
                        ' ShowReference is set only when the clock has a name; the "Scheduled
                        ' Hour" fallback leaves it untouched.
                        item.ShowReference = item.ShowTitle
                    End If
                    item.HourMode = params.Clock.HourMode
                    item.HourFlags = item.HourFlags Or LogItemFlagsEnum.HourInstantTrack Or LogItemFlagsEnum.HourScheduled
                    ' Truncates the destination to the start of its UTC hour, e.g. 14:37 on a
                    ' given day gives 14:00 on that day.
                    item.HourStartDateTimeUtc = params.DestinationDateTimeUtc.Date + TimeSpan.FromHours(params.DestinationDateTimeUtc.Hour)
                    item.SelectedAskedYear = params.SelectedAskedYear

                    Dim loggedItem = New LogItemWithClockInfo
                    ILog.HourStartItem.FillLogItem(item, loggedItem)
                    loggedItem.OriginalClock = params.Clock

                    logItems.Add(loggedItem)

                End If

                If params.ReadItemsProgress IsNot Nothing Then
                    params.ReadItemsProgress.Progress = 0
                    params.ReadItemsProgress.Success = ProgressItem.SuccessEnum.NotFinished
                    params.ReadItemsProgress.Caption = "Creating Hour Template"
                End If

                If params.ChooseItemsProgress IsNot Nothing Then
                    params.ChooseItemsProgress.Caption = ""
                    params.ChooseItemsProgress.Progress = 0
                    params.ChooseItemsProgress.Success = ProgressItem.SuccessEnum.NotFinished
                End If

                ___BRDebug.Append(DebugMode.Maximum, $"StationID: {params.StationId}, AttributesStationID: {params.AttributesStationId}, using Advanced '{params.Clock.ClockName}'")

                ' Split groups are read at most once, on the first Split clock item, and every
                ' later split reuses the same list.
                Dim _categoryAllItemsRead As List(Of GaldeLio.MyriadCore5.Splits.SplitGroup) = Nothing 'To lower the number of database reads

                For Each cloItem In params.Clock.ClockItems

                    ' deep copy
                    Dim item As LogItem = cloItem.DeepCopy()

                    ' Each clock item is deep-copied, so the edits below change only the copy.
                    ' Items whose copy is Nothing are skipped.
                    If item Is Nothing Then
                        Continue For
                    End If

                    Select Case item.ItemType
                        Case MyriadItemTypes.Category, MyriadItemTypes.LinkCategory, MyriadItemTypes.Jingle, MyriadItemTypes.Sweeper  'Category & Link is done later, need to add sweeper info here
                            ' For each attribute type from Format to Custom, slot 1 + the enum
                            ' value of Information holds an attribute number. A positive number is
                            ' looked up for the attributes station and replaced in
                            ' InformationString by the attribute's description.
                            For attribute As AttributeTypeInfo.AttributesTypeEnum = AttributeTypeInfo.AttributesTypeEnum.Format To AttributeTypeInfo.AttributesTypeEnum.Custom Step 1
                                If item.Information(1 + attribute) > 0 Then
                                    Dim sa = DB.GetStationAttribute(params.AttributesStationId, item.ItemType, attribute, item.Information(1 + attribute))
                                    If sa IsNot Nothing Then
                                        item.InformationString(1 + attribute) = sa.Description
                                    End If
                                End If
                            Next

                        Case MyriadItemTypes.Split
                            If _categoryAllItemsRead Is Nothing Then
                                _categoryAllItemsRead = Await DB.ReadSplitGroupsAsync(params.AttributesStationId, True)
                            End If

                            If _categoryAllItemsRead IsNot Nothing Then
                                ' Information(1) of a split item is matched against GroupId; with
                                ' no match, the item keeps its copied title and length.
                                Dim splitGroup = _categoryAllItemsRead.FirstOrDefault(Function(splt) splt.GroupId = item.Information(1))
                                If splitGroup IsNot Nothing Then
                                    item.ItemTitle = splitGroup.GroupTitle
                                    If splitGroup.IsSweeper Then
                                        item.ChainType = LogItemChainTypeEnum.Sweep
                                    End If
                                    ' A negative effective length is clamped to zero.
                                    item.ActualLength = Max(splitGroup.EffectiveLength, TimeSpan.Zero)
                                End If
                            End If
                    End Select

                    ' Media data is loaded only for media-type items that carry a non-zero
                    ' MediaId.
                    If (MediaEngCoreShared.IsMyriadTypeMediaItem(item.ItemType) AndAlso (item.MediaId <> 0)) Then
                        item.MediaItem = (Await DB.Media.ReadItemAsync(item.MediaId, params.AttributesStationId, MediaItem.AdditionalInfoEnum.Full, True))?.Result
                    End If

                    logItems.Add(item)

                    ' When MediaItem is Nothing, the condition is Nothing, which the If treats as
                    ' False, so no bound item is added.
                    If item.MediaItem?.HasBoundItem Then
                        Dim boundItem = aLog.GetNewLogItemFromMediaId(item.MediaItem.BoundItemMediaId)
                        If boundItem IsNot Nothing Then
                            boundItem.SaveNeeded = True
                            ' The item was just appended, so index is its position. Before inserts
                            ' the bound item at that position and pushes the item one place down;
                            ' otherwise it goes straight after the item.
                            Dim index = logItems.IndexOf(item)
                            If item.MediaItem.BoundItemPosition = MediaItem.BoundItemPositionEnum.Before Then
                                logItems.Insert(index, boundItem)
                            Else
                                logItems.Insert(index + 1, boundItem)
                            End If
                        End If
                    End If

                Next

                Dim ClockParams As ChooseClockItemsParams = New ChooseClockItemsParams(params, logItems, aLog, schedulePlusMode)


                ' ClockParams wraps the same logItems list, so the chooser and the final Return
                ' share one instance.
                ClockParams.ScheduleCopyOnly = True
                Dim SongLinkSQL = GETCATEGORY_HASITEMS_FIELDSQL
                ' Adds a column that serialises the media's attributes for @StationID as XML,
                ' rooted at attrs with one 'a' element per attribute, in attribute type and index
                ' order.
                SongLinkSQL += ",(SELECT MediaAttributes.StationId as s, MediaAttributes.AttributeType as t, MediaAttributes.AttributeIndex as i,
MediaAttributes.AttributeNumber as n, MediaAttributes.AttributeLevel as l
FROM MediaAttributes 
WHERE MediaAttributes.MediaId=Media.MediaId AND MediaAttributes.StationId=@StationID
ORDER BY MediaAttributes.AttributeType,MediaAttributes.AttributeIndex
FOR XML PATH('a'),ROOT ('attrs')) as PerStationAttrs "
                SongLinkSQL += GETCATEGORY_HASITEMS_FROMSQL

                Dim d = params.DestinationDateTimeUtc.ToLocalTime
                ' Weekday with Monday as the first day gives 1 for Monday through 7 for Sunday.
                ' This picks the NumericIntValue column, so Wednesday uses NumericIntValue3.
                Dim dow = Weekday(d, FirstDayOfWeek.Monday)
                ' One bit per local hour, e.g. 15:xx local gives 2^15 = 32768.
                Dim hod = CInt(2 ^ d.Hour)

                ' Keeps only media whose hour mask for that weekday is null or has the destination
                ' hour's bit clear.
                SongLinkSQL += $" AND ((MediaScheduling.NumericIntValue{ToInvariantString(dow)} & {hod} =0) OR (MediaScheduling.NumericIntValue{ToInvariantString(dow)} IS NULL)) "

                SongLinkSQL = aLog.ProcessSqlString(SongLinkSQL)

                Dim command As New SqlCommand(SongLinkSQL, SQLDB)

                ' The query window runs from the destination time to the destination plus the
                ' clock's MinimumDuration.
                command.Parameters.Add("@startDateTime", SqlDbType.DateTime2).Value = params.DestinationDateTimeUtc
                command.Parameters.Add("@endDateTime", SqlDbType.DateTime2).Value = params.DestinationDateTimeUtc.Add(settings.MinimumDuration)
                command.Parameters.Add("@stationId", SqlDbType.Int).Value = params.AttributesStationId
                command.Parameters.Add("@SchedulingHourRestrictions", SqlDbType.Int).Value = MediaItemScheduling.SchedulingItemTypeEnum.Hour   'for ALL hours
                ' @itemType and @attributeNumber start with placeholder values; both are
                ' overwritten for each category in the loop below.
                command.Parameters.Add("@itemType", SqlDbType.Int).Value = MediaItemTypes.Category
                command.Parameters.Add("@attributeType", SqlDbType.Int).Value = AttributeTypeInfo.AttributesTypeEnum.Format
                command.Parameters.Add("@attributeNumber", SqlDbType.Int).Value = 1

                ' The clock's minimum duration in seconds sets the slot budget shared between
                ' categories; zero or a negative value falls back to 3600.
                Dim numberOfSecondsPerHourWhenChoosing = CInt(settings.MinimumDuration.TotalSeconds)
                If numberOfSecondsPerHourWhenChoosing <= 0 Then
                    numberOfSecondsPerHourWhenChoosing = 60 * 60
                End If

                Dim toCheck = New MediaItemTypes() {MediaItemTypes.Category, MediaItemTypes.LinkCategory}

                For i = 0 To toCheck.Length - 1

                    Dim itemType = toCheck(i)

                    If params.ChooseItemsProgress IsNot Nothing Then
                        params.ChooseItemsProgress.Caption = $"Checking {itemType.ToString}s"
                        ' Adds 40 for each of the two item types, so progress reaches 80 here and
                        ' is then set to 100 after the loop.
                        params.ChooseItemsProgress.Progress += 40
                    End If

                    ' Collects the distinct category numbers stored in Information(2) of the clock
                    ' items of this type.
                    Dim allItems As List(Of Integer) = (From c In params.Clock.ClockItems Where c.ItemType = itemType Select Convert.ToInt32(c.Information(2))).Distinct.ToList
                    ' Keeps the station's Format criteria only for categories the clock actually
                    ' uses; categories left with no positive weighting are skipped below.
                    Dim allCategories As List(Of KeyValuePair(Of Integer, PerAttributeCriteria)) = (From criteria In stationRules.Settings.GetAttributeTypeCriteria(itemType, AttributeTypeInfo.AttributesTypeEnum.Format) Where allItems.Contains(criteria.Key)).ToList
                    allCategories.RemoveAll(Function(c) c.Value.Weighting <= 0) 'Remove any categories with zero weighting

                    If allCategories.Count <= 0 Then
                        Continue For
                    End If

                    ' The sum of the remaining weightings is the denominator that shares out the
                    ' slot budget.
                    Dim TotalWeightingPerAttribute = allCategories.Select(Function(c) c.Value.Weighting).Sum()

                    For Each a In allCategories

                        command.Parameters("@itemType").Value = itemType
                        command.Parameters("@attributeNumber").Value = a.Key

                        Try

                            'We need to add this category to the cache
                            Select Case itemType
                                Case MediaItemTypes.Category
                                    ' An empty list is registered before the count query, so a
                                    ' category is present in the cache even when it turns out
                                    ' empty or its query fails.
                                    ClockParams.AllSongItemsPerCategory.Add(a.Key, New List(Of CategoryItem))
                                Case MediaItemTypes.LinkCategory
                                    ClockParams.AllLinkItemsPerCategory.Add(a.Key, New List(Of CategoryItem))
                            End Select

                            'Checks here for empty category
                            Dim ItemCountObject = Await DatabaseFn.ExecuteScalarRetryAsync(command, 5, 250)

                            ' itemCount is a Boolean: True when the scalar returned by the query
                            ' is non-zero.
                            Dim itemCount = ItemCountObject <> 0

                            ___BRDebug.Append(DebugMode.Maximum, $"Category Has Items? {itemCount}")

                            If itemCount AndAlso a.Value.Weighting > 0 Then

                                'Create slots in the moderator for it
                                Dim numberOfItemsToAdd = CInt(Max(numberOfSecondsPerHourWhenChoosing * (a.Value.Weighting / TotalWeightingPerAttribute), 1)) - 1
                                For slotCount = 0 To numberOfItemsToAdd
                                    Select Case itemType  'Add blank empty slot for now
                                        Case MediaItemTypes.Category
                                            ClockParams.SongSlots.Add(a.Key)
                                        Case MediaItemTypes.LinkCategory
                                            ClockParams.LinkSlots.Add(a.Key)
                                    End Select
                                Next

                            End If

                        Catch ex As Exception
                            ' A failure for one category is reported and the loop moves on to the
                            ' next category, so the other categories still get their slots.
                            ___BRDebug.ReportError($"reading items in Song Category {a.Key} from the database", ex, params.SilentMode)
                        End Try

                    Next

                Next

                If params.ChooseItemsProgress IsNot Nothing Then
                    params.ChooseItemsProgress.Caption = "Checking Songs/Links"
                    params.ChooseItemsProgress.Progress = 100
                    params.ChooseItemsProgress.Success = ProgressItem.SuccessEnum.Success
                End If

                ' The chooser receives the slots and category caches built above, plus the log
                ' items gathered earlier.
                Await ChooseAdvancedClockItemsAsync(ClockParams)

                If params.ReadItemsProgress IsNot Nothing Then
                    params.ReadItemsProgress.Caption = "Creating hour template completed"
                    params.ReadItemsProgress.Progress = 100
                    params.ReadItemsProgress.Success = ProgressItem.SuccessEnum.Success
                End If

                ___BRDebug.ExitMethod(DebugMode.Normal)

                ' Returning from inside Using disposes the connection before the list reaches the
                ' caller.
                Return logItems
            End Using

        Catch ex As Exception
            ' Any exception thrown from opening the connection onward ends here, and the caller
            ' gets Nothing.
            ___BRDebug.ReportError("getting a connection to the database to choose Clock items", ex, params.SilentMode)
            ___BRDebug.ExitMethod(DebugMode.Normal, $"StationID: {params.StationId}")
            Return Nothing
        End Try

    End Function

#End Region

End Class

End Namespace
