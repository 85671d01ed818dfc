Imports System.Data.SqlClient
Imports System.Threading
Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5

Namespace Reports

    ''' <summary>
    ''' Reports on a station's scheduled log over a UTC range. Each reads the log (and, where it
    ''' needs them, the play history) and builds its rows in a Shared function of its own.
    ''' </summary>
    Public Class ScheduledLog

        ''' <summary>"Mon 06 May 2024 14:00" for an hour starting at hourUtc.</summary>
        Friend Shared Function HourCaption(hourUtc As Date) As String
            ' ToLocalTime turns the UTC hour into the machine's local clock, so with a local
            ' offset of +1 hour an hourUtc of 13:00 is shown as 14:00, and the day and month names
            ' follow the current culture.
            Return hourUtc.ToLocalTime.ToString("ddd dd MMM yyyy HH:mm")
        End Function

        ''' <summary>The log items from the hour holding startUtc to the hour holding endUtc.</summary>
        Friend Shared Async Function ReadLogItemsAsync(log As ILog, startUtc As Date, endUtc As Date) As Task(Of List(Of LogItem))
            ' The lower bound takes sub-index 0 of the start base and the upper bound
            ' Integer.MaxValue of the end base, so every item sharing either base is inside the
            ' range, together with everything between them.
            Dim result = Await log.ReadItemsAsync(New LogItemSequence(LogItemSequence.GetSequenceBaseFromUtcDateTime(startUtc), 0),
                                                  New LogItemSequence(LogItemSequence.GetSequenceBaseFromUtcDateTime(endUtc), Integer.MaxValue),
                                                  LogItem.AdditionalInfoEnum.None, "")
            ' A missing result, inner result or item list gives an empty list, so callers can
            ' enumerate without checking for Nothing.
            If result?.Result?.LogItems Is Nothing Then Return New List(Of LogItem)
            Return result.Result.LogItems.ToList
        End Function

        ''' <summary>The start of each whole hour from the hour holding startUtc up to endUtc.</summary>
        Friend Shared Iterator Function HoursInRange(startUtc As Date, endUtc As Date) As IEnumerable(Of Date)
            ' Minutes, seconds and fractions are dropped and the kind is set to Utc. For 09:45 to
            ' 11:10 this yields 09:00, 10:00 and 11:00. An endUtc of exactly 12:00 also yields
            ' 12:00, because the test below is inclusive.
            Dim hourUtc As New Date(startUtc.Year, startUtc.Month, startUtc.Day, startUtc.Hour, 0, 0, DateTimeKind.Utc)
            ' The sequence is lazy, so each caller that enumerates it recomputes the hours from
            ' these two bounds.
            Do While hourUtc <= endUtc
                Yield hourUtc
                hourUtc = hourUtc.AddHours(1)
            Loop
        End Function

        ''' <summary>A report built from the log's hours and items over the range.</summary>
        Public MustInherit Class LogHoursReportBase
            Inherits ReportBase

            ''' <summary>
            ''' It must be set before a run. When it is Nothing, DoCreateReportWorkAsync returns
            ''' False without reading anything.
            ''' </summary>
            Public Property Log As ILog

            Public Overrides ReadOnly Property UsesRunDates As Boolean = True

            ''' <summary>
            ''' Called once per run, after both the hour starts and the items have been read. The
            ''' rows come back in the order the subclass builds them and are appended to results
            ''' unchanged.
            ''' </summary>
            Protected MustOverride Function BuildReportRows(hours As List(Of ILog.HourStartItem), items As List(Of LogItem)) As List(Of ReportItem)

            ''' <summary>
            ''' The hour starts are read first with the cancellation token, then the items. False
            ''' means no log or a cancelled read, and in either case nothing is added to results.
            ''' </summary>
            Protected Overrides Async Function DoCreateReportWorkAsync(results As IList(Of ReportItem), progress As ProgressClass, props As Dictionary(Of String, String), metrics As Dictionary(Of String, Double), ct As CancellationToken) As Task(Of Boolean)
                If Log Is Nothing Then Return False
                Dim hours = Await Log.ReadHourStartItemsAsync(StartDateUtc, EndDateUtc, ct, SilentMode)
                ' The check sits between the two reads, so a run cancelled during the hour read
                ' never reads the items.
                If ct.IsCancellationRequested Then Return False
                ' ReadLogItemsAsync takes no token, so this read cannot be cancelled and nothing
                ' is checked after it.
                Dim items = Await ReadLogItemsAsync(Log, StartDateUtc, EndDateUtc)
                For Each row In BuildReportRows(hours, items)
                    results.Add(row)
                Next
                Return True
            End Function
        End Class

        Public Class ScheduleWarningsReport
            Inherits LogHoursReportBase

            ''' <summary>
            ''' The work is passed to the Shared BuildRows, which needs only the range and the two
            ''' lists, so the rows can be built without a live log.
            ''' </summary>
            Protected Overrides Function BuildReportRows(hours As List(Of ILog.HourStartItem), items As List(Of LogItem)) As List(Of ReportItem)
                Return BuildRows(StartDateUtc, EndDateUtc, hours, items)
            End Function

            ''' <summary>
            ''' One row per warning, in hour order: an hour missing from the log, a slot the
            ''' scheduler left without media, an item marked bad, an item whose media is missing.
            ''' </summary>
            Public Shared Function BuildRows(startUtc As Date, endUtc As Date, hours As IEnumerable(Of ILog.HourStartItem), items As IEnumerable(Of LogItem)) As List(Of ReportItem)
                Dim rows As New List(Of ReportItem)
                ' ToDictionary throws if two hour starts share a start time. A Nothing list is
                ' treated as empty.
                Dim hourStarts = If(hours, Enumerable.Empty(Of ILog.HourStartItem)).ToDictionary(Function(h) h.HourStartDateTimeUtc)
                ' Indexing a lookup with a key it does not hold gives an empty sequence, so hours
                ' with no items add no rows.
                Dim itemsByHour = If(items, Enumerable.Empty(Of LogItem)).ToLookup(Function(i) i.SequenceBase)
                For Each hourUtc In HoursInRange(startUtc, endUtc)
                    Dim hourStart As ILog.HourStartItem = Nothing
                    ' A missing hour adds a single row and its items are skipped, even when items
                    ' with that sequence base were passed in.
                    If Not hourStarts.TryGetValue(hourUtc, hourStart) Then
                        rows.Add(New ReportItem(hourUtc, HourCaption(hourUtc), "The hour is not in the log"))
                        Continue For
                    End If
                    ' The key is made with the same conversion ReadLogItemsAsync uses for its
                    ' bounds. Items keep their input order within the hour.
                    For Each item In itemsByHour(LogItemSequence.GetSequenceBaseFromUtcDateTime(hourUtc))
                        Dim warning = GetWarning(item)
                        ' Each item adds at most one row, because GetWarning returns only the
                        ' first warning that applies.
                        If warning IsNot Nothing Then rows.Add(New ReportItem(item, HourCaption(hourUtc), warning))
                    Next
                Next
                Return rows
            End Function

            ''' <summary>
            ''' The checks run in a fixed order and the first match wins. A song with MediaId 0 that
            ''' is also flagged bad reports only the empty slot.
            ''' </summary>
            Private Shared Function GetWarning(item As LogItem) As String
                Dim caption = $"{item.ItemTypeDescriptionMedium} '{item.ItemTitle}'"
                ' Only Song and Link items with a MediaId of zero or below count as empty slots.
                ' Other types with no media fall through to the status checks.
                If item.MediaId <= 0 AndAlso (item.ItemType = MyriadItemTypes.Song OrElse item.ItemType = MyriadItemTypes.Link) Then
                    Return $"No {item.ItemTypeDescriptionMedium} could be scheduled in this slot"
                End If
                ' Masking the status tests one flag alone, so other bits set on the item do not
                ' stop the match.
                If (item.ItemStatus And LogItemStatusEnum.UnableToFindMedia) = LogItemStatusEnum.UnableToFindMedia Then Return $"{caption}: media {item.MediaId} could not be found"
                If (item.ItemStatus And LogItemStatusEnum.Bad) = LogItemStatusEnum.Bad Then Return $"{caption} is marked bad"
                Return Nothing
            End Function
        End Class

        Public Class ScheduledLogDiscrepancyReport
            Inherits ReportBase

            Public Property Log As ILog
            ''' <summary>
            ''' It must hold a MyriadDatabase instance. Any other MyriadDatabaseBase makes the run
            ''' return False.
            ''' </summary>
            Public Property MyriadDatabase As MyriadDatabaseBase

            Public Overrides ReadOnly Property UsesRunDates As Boolean = True

            ''' <summary>A play of a log item, from the play history.</summary>
            Public Class PlayRecord
                Public Property LogReference As Integer
                Public Property MediaId As Integer
                Public Property LocationName As String
            End Class

            Public Class DiscrepancyReportItem
                Inherits ReportItem
                Public Property ScheduledHour As String
                Public Property MediaId As Integer
                Public Property Title As String
                Public Property Artist As String
                Public Property ItemType As String
                Public Property Category As String
                Public Property Status As String
                Public Property LocationName As String
            End Class

            Protected Overrides Async Function DoCreateReportWorkAsync(results As IList(Of ReportItem), progress As ProgressClass, props As Dictionary(Of String, String), metrics As Dictionary(Of String, Double), ct As CancellationToken) As Task(Of Boolean)
                ' TryCast gives Nothing when the value is not a MyriadDatabase, and the next line
                ' then stops the run.
                Dim db = TryCast(MyriadDatabase, MyriadDatabase)
                ' StationInfo supplies the station id for the play history query.
                If Log Is Nothing OrElse db Is Nothing OrElse Log.StationInfo Is Nothing Then Return False
                ' The log items are read before the connection is opened, and this read takes no
                ' cancellation token.
                Dim items = Await ReadLogItemsAsync(Log, StartDateUtc, EndDateUtc)
                Dim plays As New List(Of PlayRecord)
                Try
                    Using connection As SqlConnection = Await db.GetNewDbConnectionAsync(False)
                        ' Only plays with a log reference are read. The LEFT JOIN keeps plays that
                        ' have no location row, and SafeItem then turns their missing name into an
                        ' empty string.
                        Using cmd As New SqlCommand("SELECT p.LogReference, p.MediaId, l.LocationName FROM PlayLogs p LEFT JOIN Locations l ON l.LocationId = p.PlayedLocationId
WHERE p.StationID = @stationId AND p.LogReference IS NOT NULL AND p.StartDateTimeUtc >= @startUtc AND p.StartDateTimeUtc < @endUtc", connection)
                            cmd.Parameters.AddWithValue("@stationId", Log.StationInfo.StationId)
                            ' Plays may run late, so an hour after the range is read as well.
                            cmd.Parameters.AddWithValue("@startUtc", StartDateUtc)
                            ' The window is half-open: for an end of 12:00, plays starting up to
                            ' but not at 13:00 are read.
                            cmd.Parameters.AddWithValue("@endUtc", EndDateUtc.AddHours(1))
                            ' The reader runs with the token, and any exception here, including
                            ' one raised by cancelling, is caught below.
                            Using dr = Await ExecuteReaderRetryAsync(cmd, ct)
                                Do While Await dr.ReadAsync(ct)
                                    plays.Add(New PlayRecord With {.LogReference = SafeItem(dr, "LogReference", 0), .MediaId = SafeItem(dr, "MediaId", 0), .LocationName = SafeItem(dr, "LocationName", "")})
                                Loop
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' The rows are built only after this block, so a failed read adds nothing to
                    ' results.
                    ReportError("reading the play history for the scheduled log discrepancy report", ex, SilentMode)
                    Return False
                End Try
                ' The current time is taken once, so every item is judged against the same moment.
                ' The lambda captures db for the category lookups.
                For Each row In BuildRows(items, plays, Date.UtcNow, Function(i) CategoryCaption(i, db))
                    results.Add(row)
                Next
                Return True
            End Function

            ''' <summary>
            ''' The category the log shows for a music, spot, weather or live item: the description
            ''' the scheduler wrote into it, else the station's category attribute of its number.
            ''' </summary>
            Private Function CategoryCaption(item As LogItem, db As MyriadDatabase) As String
                ' Text in InformationString(2) takes priority. Otherwise the number in
                ' Information(2) is looked up as a category attribute under the log's attributes
                ' station, with a negative id raised to 0, and a missing attribute gives Nothing
                ' through ?.
                Select Case item.ItemType
                    Case MyriadItemTypes.Music, MyriadItemTypes.MusicSlot, MyriadItemTypes.Spot, MyriadItemTypes.Weather, MyriadItemTypes.LiveEvent
                        If item.InformationString(2) > "" Then Return item.InformationString(2)
                        Return db.GetStationAttribute(Math.Max(Log.AttributesStationId, 0), item.ItemType, AttributeTypeInfo.AttributesTypeEnum.Category, item.Information(2))?.Description
                    Case Else
                        ' Item types outside the five listed have no category and show an empty
                        ' string.
                        Return ""
                End Select
            End Function

            ''' <summary>
            ''' One row for each log item with media, due before nowUtc, that was not played as
            ''' scheduled: dropped, not played, or played with other media.
            ''' </summary>
            Public Shared Function BuildRows(items As IEnumerable(Of LogItem), plays As IEnumerable(Of PlayRecord), nowUtc As Date, categoryOf As Func(Of LogItem, String)) As List(Of ReportItem)
                ' An item can match several plays, for example when it ran more than once, so the
                ' plays are grouped by log reference.
                Dim playsByItem = plays.ToLookup(Function(p) p.LogReference)
                Dim rows As New List(Of ReportItem)
                ' Items without media, and items due at or after nowUtc, are never reported, so
                ' parts of the log still to come add no rows.
                For Each item In items.Where(Function(i) i.MediaId > 0 AndAlso i.EstimatedStartDateTimeUtc < nowUtc)
                    Dim itemPlays = playsByItem(item.Reference).ToList
                    Dim status As String
                    Dim location As String = ""
                    If itemPlays.Count = 0 Then
                        ' With no play, the Dropped flag alone decides between "Dropped" and "Not
                        ' played".
                        status = If((item.ItemStatus And LogItemStatusEnum.Dropped) = LogItemStatusEnum.Dropped, "Dropped", "Not played")
                    Else
                        ' Only the first play with different media is reported. An item with media
                        ' 100 played as 100 and then 200 gives "Played media 200 instead".
                        Dim other = itemPlays.FirstOrDefault(Function(p) p.MediaId <> item.MediaId)
                        ' When every play used the scheduled media, the item was played as planned
                        ' and adds no row.
                        If other Is Nothing Then Continue For
                        status = $"Played media {other.MediaId} instead"
                        location = other.LocationName
                    End If
                    ' Both the hour column and FirstColumn come from the item's sequence base
                    ' time, not its estimated start. SecondColumn reads, for example, "100 Title:
                    ' Not played".
                    rows.Add(New DiscrepancyReportItem With {
                        .Reference = item,
                        .ScheduledHour = HourCaption(item.SequenceBaseDateTimeUtc),
                        .MediaId = item.MediaId, .Title = item.ItemTitle, .Artist = item.ItemSubTitle,
                        .ItemType = item.ItemTypeDescriptionMedium, .Category = categoryOf(item), .Status = status, .LocationName = location,
                        .FirstColumn = HourCaption(item.SequenceBaseDateTimeUtc), .SecondColumn = $"{item.MediaId} {item.ItemTitle}: {status}"})
                Next
                Return rows
            End Function
        End Class

        Public Class ScheduledHourInformationReport
            Inherits ReportBase

            Public Property Log As ILog
            Public Property MyriadDatabase As MyriadDatabaseBase

            Public Overrides ReadOnly Property UsesRunDates As Boolean = True

            ''' <summary>
            ''' OutsideRange marks the hour slots of a day row that fall outside the run range, and
            ''' it has no caption.
            ''' </summary>
            Public Enum HourStateEnum
                OutsideRange
                NotInLog
                Imported
                Scheduled
                AdvertsMerged
                Edited
            End Enum

            ''' <summary>One hour of a day row: its state, a one-letter caption and a description.</summary>
            Public Class HourStatusItem
                Inherits ReportItem
                Public Property State As HourStateEnum
                ''' <summary>
                ''' OutsideRange reaches Case Else, so it shows as blank.
                ''' </summary>
                Public ReadOnly Property Caption As String
                    Get
                        Select Case State
                            Case HourStateEnum.NotInLog : Return "-"
                            Case HourStateEnum.Imported : Return "I"
                            Case HourStateEnum.Scheduled : Return "S"
                            Case HourStateEnum.AdvertsMerged : Return "A"
                            Case HourStateEnum.Edited : Return "E"
                            Case Else : Return ""
                        End Select
                    End Get
                End Property
            End Class

            Public Class DayReportItem
                Inherits ReportItem
                Public Property Header As String
                ''' <summary>
                ''' A VB array bound of 23 gives 24 slots, indexed 0 to 23 by local clock hour.
                ''' </summary>
                Public Property HourStatus As HourStatusItem() = New HourStatusItem(23) {}
            End Class

            ''' <summary>
            ''' Only the hour starts are needed here. No log items or database reads are used.
            ''' </summary>
            Protected Overrides Async Function DoCreateReportWorkAsync(results As IList(Of ReportItem), progress As ProgressClass, props As Dictionary(Of String, String), metrics As Dictionary(Of String, Double), ct As CancellationToken) As Task(Of Boolean)
                If Log Is Nothing Then Return False
                Dim hours = Await Log.ReadHourStartItemsAsync(StartDateUtc, EndDateUtc, ct, SilentMode)
                If ct.IsCancellationRequested Then Return False
                For Each row In BuildRows(StartDateUtc, EndDateUtc, hours)
                    results.Add(row)
                Next
                Return True
            End Function

            ''' <summary>
            ''' One row per local day of the range, 24 hours each: hours outside the range are
            ''' blank, hours in range show whether they are in the log and how they got there.
            ''' </summary>
            Public Shared Function BuildRows(startUtc As Date, endUtc As Date, hours As IEnumerable(Of ILog.HourStartItem)) As List(Of ReportItem)
                Dim hourStarts = If(hours, Enumerable.Empty(Of ILog.HourStartItem)).ToDictionary(Function(h) h.HourStartDateTimeUtc)
                ' An hour is in range under the same rule HoursInRange uses: from the hour holding
                ' startUtc up to endUtc, inclusive.
                Dim inRange = New HashSet(Of Date)(HoursInRange(startUtc, endUtc))
                Dim rows As New List(Of ReportItem)
                ' Days are walked on the local calendar from the start's local date to the end's
                ' local date inclusive, so the first and last rows can be partly blank.
                Dim dayLocal = startUtc.ToLocalTime.Date
                Do While dayLocal <= endUtc.ToLocalTime.Date
                    Dim row As New DayReportItem With {.Header = dayLocal.ToString("ddd dd MMM yyyy"), .FirstColumn = dayLocal.ToString("ddd dd MMM yyyy")}
                    For hour As Integer = 0 To 23
                        ' The local clock hour is converted to UTC, so that it can be compared
                        ' with the UTC keys of the range set and the hour dictionary.
                        Dim hourUtc = DateTime.SpecifyKind(dayLocal.AddHours(hour), DateTimeKind.Local).ToUniversalTime
                        Dim hourStart As ILog.HourStartItem = Nothing
                        Dim state As HourStateEnum
                        ' The tests run in priority order: Edited beats AdvertsMerged, which beats
                        ' Scheduled. An hour both edited and merged shows "E", and an hour with
                        ' none of the three flags counts as Imported.
                        If Not inRange.Contains(hourUtc) Then
                            state = HourStateEnum.OutsideRange
                        ElseIf Not hourStarts.TryGetValue(hourUtc, hourStart) Then
                            state = HourStateEnum.NotInLog
                        ElseIf hourStart.IsEdited Then
                            state = HourStateEnum.Edited
                        ElseIf hourStart.AdvertsMerged Then
                            state = HourStateEnum.AdvertsMerged
                        ElseIf hourStart.Scheduled Then
                            state = HourStateEnum.Scheduled
                        Else
                            state = HourStateEnum.Imported
                        End If
                        ' Reference holds the hour's UTC start as an object, and is Nothing for
                        ' blank hours. SecondColumn is the description attribute of the state.
                        row.HourStatus(hour) = New HourStatusItem With {.State = state, .Reference = If(state = HourStateEnum.OutsideRange, Nothing, CObj(hourUtc)),
                            .FirstColumn = HourCaption(hourUtc), .SecondColumn = EnumFunctions.GetEnumDescription(state)}
                    Next
                    rows.Add(row)
                    dayLocal = dayLocal.AddDays(1)
                Loop
                Return rows
            End Function
        End Class

        Public Class ScheduledHourSummaryReport
            Inherits LogHoursReportBase

            Public Property MyriadDatabase As MyriadDatabaseBase

            Protected Overrides Function BuildReportRows(hours As List(Of ILog.HourStartItem), items As List(Of LogItem)) As List(Of ReportItem)
                Return BuildRows(StartDateUtc, EndDateUtc, hours, items)
            End Function

            ''' <summary>
            ''' Description and value rows: the hours of the range, how many are in the log,
            ''' edited or with adverts merged, then for each item type its item count and length.
            ''' </summary>
            Public Shared Function BuildRows(startUtc As Date, endUtc As Date, hours As IEnumerable(Of ILog.HourStartItem), items As IEnumerable(Of LogItem)) As List(Of ReportItem)
                ' The range hours are materialised once, because they are both counted and
                ' searched below.
                Dim rangeHours = HoursInRange(startUtc, endUtc).ToList
                ' Hour starts outside the range are dropped, so hours read beyond the range never
                ' affect the counts.
                Dim logHours = If(hours, Enumerable.Empty(Of ILog.HourStartItem)).Where(Function(h) rangeHours.Contains(h.HourStartDateTimeUtc)).ToList
                Dim rows As New List(Of ReportItem) From {
                    New ReportItem("Hours in the range", rangeHours.Count.ToString),
                    New ReportItem("Hours in the log", logHours.Count.ToString),
                    New ReportItem("Hours missing from the log", (rangeHours.Count - logHours.Count).ToString),
                    New ReportItem("Hours edited", logHours.Where(Function(h) h.IsEdited).Count.ToString),
                    New ReportItem("Hours with adverts merged", logHours.Where(Function(h) h.AdvertsMerged).Count.ToString)
                }
                ' Groups are ordered by item type value, and each group is named from its first
                ' item's description.
                For Each typeGroup In If(items, Enumerable.Empty(Of LogItem)).GroupBy(Function(i) i.ItemType).OrderBy(Function(g) g.Key)
                    Dim typeName = typeGroup.First.ItemTypeDescriptionMedium
                    ' Lengths are summed as ticks and then turned back into a single TimeSpan.
                    Dim totalLength = TimeSpan.FromTicks(typeGroup.Sum(Function(i) i.TotalLength.Ticks))
                    rows.Add(New ReportItem($"{typeName} items", typeGroup.Count.ToString))
                    ' Whole hours come from TotalHours, so totals past a day do not wrap. One day,
                    ' 2 hours, 5 minutes and 3 seconds shows as 26:05:03.
                    rows.Add(New ReportItem($"{typeName} length", $"{CInt(Math.Floor(totalLength.TotalHours)):00}:{totalLength.Minutes:00}:{totalLength.Seconds:00}"))
                Next
                Return rows
            End Function
        End Class

    End Class

End Namespace
