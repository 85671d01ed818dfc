Imports System.Data.SqlClient
Imports System.Threading
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5.Schedule
Imports GaldeLio.MyriadMediaEngineCore5

Namespace Reports

    ''' <summary>
    ''' Reports on what the scheduler tested and turned down (table ScheduledRejectedItems, kept
    ''' when the station's Scheduling.KeepTestedItemsList is set).
    ''' </summary>
    Public Class SchedulingReports

        ''' <summary>
        ''' Builds one RejectedItem from the current row, with the default passed to SafeItem for
        ''' each column. RuleNumber and ItemType are read as integers and cast to their enums; the
        ''' nullable columns stay Nothing rather than 0, so RejectionDetails can tell "not set" from
        ''' a real value.
        ''' </summary>
        Friend Shared Function ReadRejectedItem(dr As IDataRecord) As RejectedItem
            Return New RejectedItem With {
                .StationId = SafeItem(dr, "StationId", 0), .LogReference = SafeItem(dr, "LogReference", 0), .LogSequenceBase = SafeItem(dr, "LogSequenceBase", 0),
                .ReferenceDateUtc = SafeItem(Of Date?)(dr, "ReferenceDateUtc", Nothing),
                .RuleNumber = CType(SafeItem(dr, "RuleNumber", 0), Rules.RuleBase.RuleNumberEnum), .RuleReason = SafeItem(Of Integer?)(dr, "RuleReason", Nothing),
                .PassNumber = SafeItem(dr, "PassNumber", 0), .MediaId = SafeItem(dr, "MediaId", 0), .ItemType = CType(SafeItem(dr, "ItemType", 0), MyriadItemTypes),
                .RelatedItemId1 = SafeItem(Of Integer?)(dr, "RelatedItemId1", Nothing), .RelatedItemId2 = SafeItem(Of Integer?)(dr, "RelatedItemId2", Nothing),
                .RelatedDateUtc = SafeItem(Of Date?)(dr, "RelatedDateUtc", Nothing)}
        End Function

        ''' <summary>The rejected items that whereSql (with its parameters) selects, in log order.</summary>
        Friend Shared Async Function ReadRejectedItemsAsync(db As MyriadDatabase, whereSql As String, parameters As Dictionary(Of String, Object), ct As CancellationToken) As Task(Of List(Of RejectedItem))
            ' Returns an empty list when nothing matches. whereSql is placed into the SQL text as
            ' it stands, so callers put only column names and @parameter names in it and pass
            ' every value through parameters.
            Dim items As New List(Of RejectedItem)
            Using connection As SqlConnection = Await db.GetNewDbConnectionAsync(False)
                ' LogSequenceBase orders rows by scheduled hour, and Reference keeps the order
                ' within an hour, which gives log order.
                Using cmd As New SqlCommand($"SELECT * FROM ScheduledRejectedItems WHERE {whereSql} ORDER BY LogSequenceBase, Reference", connection)
                    ' Each key must match an @name used in whereSql. AddWithValue takes the SQL
                    ' type from the .NET value, which is why callers pass ItemType as an Integer.
                    For Each parameter In parameters
                        cmd.Parameters.AddWithValue(parameter.Key, parameter.Value)
                    Next
                    ' The reader and the ReadAsync loop both take ct, so cancelling stops the
                    ' query or the row loop with an exception that reaches the caller's Catch.
                    Using dr = Await ExecuteReaderRetryAsync(cmd, ct)
                        Do While Await dr.ReadAsync(ct)
                            items.Add(ReadRejectedItem(dr))
                        Loop
                    End Using
                End Using
            End Using
            Return items
        End Function

        ''' <summary>
        ''' Returns the description the enum member carries, which is what both reports show as the
        ''' rule's name.
        ''' </summary>
        Friend Shared Function RuleName(ruleNumber As Rules.RuleBase.RuleNumberEnum) As String
            Return EnumFunctions.GetEnumDescription(ruleNumber)
        End Function

        ''' <summary>Why the rule failed and what the item clashed with.</summary>
        Friend Shared Function RejectionDetails(item As RejectedItem) As String
            ' RuleReason is a set of bit flags, and a missing reason counts as 0, which adds no
            ' flag text. For example, reason 5 (1 + 4) with RelatedItemId1 = 12 and RelatedItemId2
            ' = 40 gives "below its minimum in a row, too close, clashes with 12 and 40". The
            ' result is empty when nothing is set.
            Dim reasons As New List(Of String)
            Dim reason = item.RuleReason.GetValueOrDefault
            If (reason And 1) = 1 Then reasons.Add("below its minimum in a row")
            If (reason And 2) = 2 Then reasons.Add("over its maximum")
            If (reason And 4) = 4 Then reasons.Add("too close")
            If (reason And 8) = 8 Then reasons.Add("not allowed")
            If item.RelatedItemId1.HasValue Then reasons.Add($"clashes with {item.RelatedItemId1}{If(item.RelatedItemId2.HasValue, $" and {item.RelatedItemId2}", "")}")
            ' The clash time is stored in UTC and shown in local time, in the current culture's
            ' general short date and time.
            If item.RelatedDateUtc.HasValue Then reasons.Add($"at {item.RelatedDateUtc.Value.ToLocalTime:g}")
            Return String.Join(", ", reasons)
        End Function

        ''' <summary>
        ''' Lists each rejection with its rule, pass and details. It covers either one log item or
        ''' one media item across the report's run dates, chosen by ReportType at construction.
        ''' </summary>
        Public Class ItemTestedItemsReport
            Inherits ReportBase

            Public Enum ReportTypeEnum
                ''' <summary>What was tested for one log item.</summary>
                LogItem
                ''' <summary>Where one media item was tested over a date range.</summary>
                MediaItem
            End Enum

            Public ReadOnly Property ReportType As ReportTypeEnum
            Public Property MyriadDatabase As MyriadDatabaseBase
            Public Property Log As ILog
            Public Property LogItem As LogItem
            Public Property MediaItem As MediaItem

            Public Sub New(reportType As ReportTypeEnum)
                Me.ReportType = reportType
            End Sub

            ''' <summary>
            ''' Only the media item report is bounded by StartDateUtc and EndDateUtc. The log item
            ''' report selects by the log reference alone.
            ''' </summary>
            Public Overrides ReadOnly Property UsesRunDates As Boolean
                Get
                    Return ReportType = ReportTypeEnum.MediaItem
                End Get
            End Property

            Public Class TestedItemReportItem
                Inherits ReportItem
                Public Property MediaId As Integer
                Public Property ScheduledHour As String
                Public Property Title As String
                Public Property Artist As String
                Public Property RuleName As String
                Public Property PassNumber As Integer
                Public Property Details As String
            End Class

            Protected Overrides Async Function DoCreateReportWorkAsync(results As IList(Of ReportItem), progress As ProgressClass, props As Dictionary(Of String, String), metrics As Dictionary(Of String, Double), ct As CancellationToken) As Task(Of Boolean)
                ' The property is typed as the base class, but only a MyriadDatabase can open the
                ' connection used here. Anything else, or a log without station info, ends the
                ' report with False.
                Dim db = TryCast(MyriadDatabase, MyriadDatabase)
                If db Is Nothing OrElse Log?.StationInfo Is Nothing Then Return False
                ' @stationId is common to both where clauses. Each branch adds only the parameters
                ' its own clause names.
                Dim parameters As New Dictionary(Of String, Object) From {{"@stationId", Log.StationInfo.StationId}}
                Dim whereSql As String
                If ReportType = ReportTypeEnum.LogItem Then
                    If LogItem Is Nothing Then Return False
                    whereSql = "StationId = @stationId AND LogReference = @logReference"
                    parameters("@logReference") = LogItem.Reference
                Else
                    If MediaItem Is Nothing Then Return False
                    ' The range is half-open: a row stamped exactly at EndDateUtc belongs to the
                    ' next period and is left out.
                    whereSql = "StationId = @stationId AND MediaId = @mediaId AND ReferenceDateUtc >= @startUtc AND ReferenceDateUtc < @endUtc"
                    parameters("@mediaId") = MediaItem.MediaId
                    parameters("@startUtc") = StartDateUtc
                    parameters("@endUtc") = EndDateUtc
                End If
                Try
                    Dim rejected = Await ReadRejectedItemsAsync(db, whereSql, parameters, ct)
                    ' All the titles come from one read of the distinct media ids. Duplicate ids
                    ' are also grouped away before ToDictionary, which would otherwise throw. If
                    ' the read gives no result, the rows are still built, with blank titles and
                    ' artists.
                    Dim media = Await db.Media.ReadItemsAsync(rejected.Select(Function(r) r.MediaId).Distinct.ToList, Log.AttributesStationId, False, MediaItem.AdditionalInfoEnum.None)
                    Dim titles = If(media?.Result, New MediaItems).GroupBy(Function(m) m.MediaId).ToDictionary(Function(g) g.Key, Function(g) g.First)
                    For Each row In BuildRows(rejected, titles)
                        results.Add(row)
                    Next
                    Return True
                Catch ex As Exception
                    ' Any failure while reading is reported through ReportError, honouring
                    ' SilentMode, and turns into False. No rows are added in that case, because
                    ' rows are only added after both reads succeed.
                    ReportError("reading the tested items of the scheduler", ex, SilentMode)
                    Return False
                End Try
            End Function

            ''' <summary>One row per rejected item, with the media's title and artist where known.</summary>
            Public Shared Function BuildRows(rejected As IEnumerable(Of RejectedItem), media As IDictionary(Of Integer, MediaItem)) As List(Of ReportItem)
                Dim rows As New List(Of ReportItem)
                For Each item In rejected
                    Dim mediaItem As MediaItem = Nothing
                    media.TryGetValue(item.MediaId, mediaItem)
                    ' A sequence base of 0 or less has no hour, so the caption is left empty
                    ' instead of being converted.
                    Dim hourCaption = If(item.LogSequenceBase > 0, ScheduledLog.HourCaption(LogItemSequence.GetUtcDateTimeFromSequenceBase(item.LogSequenceBase)), "")
                    rows.Add(New TestedItemReportItem With {
                        .Reference = item, .MediaId = item.MediaId, .ScheduledHour = hourCaption,
                        .Title = If(mediaItem?.SimpleTitle(True), ""), .Artist = If(mediaItem?.ToString, ""),
                        .RuleName = RuleName(item.RuleNumber), .PassNumber = item.PassNumber, .Details = RejectionDetails(item),
                        .FirstColumn = $"{item.MediaId} {mediaItem?.SimpleTitle(True)}".Trim, .SecondColumn = RuleName(item.RuleNumber)})
                Next
                Return rows
            End Function
        End Class

        ''' <summary>
        ''' Counts the scheduler's rejections of one item type across the run dates, for each hour
        ''' and rule.
        ''' </summary>
        Public Class TopItemTestedItemsReport
            Inherits ReportBase

            Public Property MyriadDatabase As MyriadDatabaseBase
            Public Property Log As ILog
            Public Property ItemType As MyriadItemTypes

            ''' <summary>
            ''' This report is always limited to the run dates.
            ''' </summary>
            Public Overrides ReadOnly Property UsesRunDates As Boolean = True

            Public Class RuleFailReportItem
                Inherits ReportItem
                Public Property ScheduledHour As String
                Public Property RuleName As String
                Public Property RejectedCount As Integer
            End Class

            Protected Overrides Async Function DoCreateReportWorkAsync(results As IList(Of ReportItem), progress As ProgressClass, props As Dictionary(Of String, String), metrics As Dictionary(Of String, Double), ct As CancellationToken) As Task(Of Boolean)
                Dim db = TryCast(MyriadDatabase, MyriadDatabase)
                If db Is Nothing OrElse Log?.StationInfo Is Nothing Then Return False
                Try
                    Dim rejected = Await ReadRejectedItemsAsync(db, "StationId = @stationId AND ItemType = @itemType AND ReferenceDateUtc >= @startUtc AND ReferenceDateUtc < @endUtc",
                                                                New Dictionary(Of String, Object) From {{"@stationId", Log.StationInfo.StationId}, {"@itemType", CInt(ItemType)}, {"@startUtc", StartDateUtc}, {"@endUtc", EndDateUtc}}, ct)
                    For Each row In BuildRows(rejected)
                        results.Add(row)
                    Next
                    Return True
                Catch ex As Exception
                    ReportError("reading the rule fails of the scheduler", ex, SilentMode)
                    Return False
                End Try
            End Function

            ''' <summary>For each scheduled hour in turn, each rule that turned items down, most fails first.</summary>
            Public Shared Function BuildRows(rejected As IEnumerable(Of RejectedItem)) As List(Of ReportItem)
                Dim rows As New List(Of ReportItem)
                ' Hours come out in ascending sequence base, which is chronological order.
                For Each hourGroup In rejected.GroupBy(Function(r) r.LogSequenceBase).OrderBy(Function(g) g.Key)
                    Dim hourCaption = ScheduledLog.HourCaption(LogItemSequence.GetUtcDateTimeFromSequenceBase(hourGroup.Key))
                    ' Within an hour, rules with the most rejections come first, and ties go by
                    ' ascending rule number. For example, counts A=3, B=3, C=1 with A's number
                    ' lower than B's give A, B, C. Each row's second column then reads like "A:
                    ' 3".
                    For Each ruleGroup In hourGroup.GroupBy(Function(r) r.RuleNumber).OrderByDescending(Function(g) g.Count).ThenBy(Function(g) g.Key)
                        rows.Add(New RuleFailReportItem With {
                            .ScheduledHour = hourCaption, .RuleName = RuleName(ruleGroup.Key), .RejectedCount = ruleGroup.Count,
                            .FirstColumn = hourCaption, .SecondColumn = $"{RuleName(ruleGroup.Key)}: {ruleGroup.Count}"})
                    Next
                Next
                Return rows
            End Function
        End Class

    End Class

End Namespace
