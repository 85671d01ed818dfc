Imports System
Imports System.IO.Path
Imports Microsoft.VisualBasic.FileIO

Imports System.ComponentModel
Imports System.Data
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Text
Imports System.Transactions

Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadMediaEngineCore5.MyriadFileEncodingHelper
Imports GaldeLio.Common5.FTPHelper
Imports GaldeLio.MyriadMediaEngineCore5

Partial Public Class MyriadLog
    Implements ILog, System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Read down the hour, a list of just the titles and times of all Hours.
    ''' </summary>
    ''' <param name="startSequenceBase"></param>
    ''' <param name="startHourIndex"></param>
    ''' <param name="endSequenceBase"></param>
    ''' <param name="endHourIndex"></param>
    ''' <param name="silentMode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadItemsTiming(startSequenceBase As Integer, startHourIndex As Integer, endSequenceBase As Integer, endHourIndex As Integer, silentMode As Boolean) As List(Of LogItemTiming)
        If startSequenceBase = 0 And endSequenceBase = 0 Then
            Append("No Start or End sequence specifed when calling ReadItemsTiming", DebugMode.Normal, DebugIndent.None)
            Return Nothing
        End If
        Try

            Using SQLConnection1 As SqlConnection = _MyriadDatabase.GetNewDbConnection(False)
                Dim SqlText As String = "SELECT " &
                                        " [Log].Reference, [Log].SequenceBase, [Log].SequenceIndex, [Log].ItemType AS LogItemType, [Log].ItemStatus, [Log].ItemFlags, [Log].EstimatedStartDateUtc, [Log].ActualLength, [Log].ReferenceDateUtc, 
                                            [Log].Information1, [Log].InformationString1, 
                                            [Log].ItemTitle, [Log].PlayedDateUtc,[Log].PlayedLength, [Log].AutoTrimMode, [Log].AutoTrim,[Log].AutoTrimPlayRate, [Log].StartOffset,[Log].ExtroOffset, [Log].ChainType, [Log].MediaId as LogMediaId, [Log].MediaExternalReference as LogMediaExternalReference,
                                            Media.ContentType as MediaContentType,Media.MediaId as MediaMediaId,Media.Length as MediaLength, Media.MediaStart, Media.IntroStart, Media.IntroEnd, Media.ExtroStart, Media.MediaEnd,Media.TimeStretchOption, Media.Ending,Media.StartDateUtc as MediaStartDateUtc,Media.EndDateUtc as MediaEndDateUtc,Media.Loops
                                    FROM [Log] LEFT OUTER JOIN
                                            Media ON [Log].MediaId = Media.MediaId
                                    WHERE   
                                            ([Log].SequenceBase = @startSequenceBase) AND ([Log].SequenceIndex >= @StartHourIndex) AND ([Log].SequenceBase = @EndBaseHour) AND ([Log].SequenceIndex <= @EndHourIndex) OR
                                            ([Log].SequenceBase = @startSequenceBase) AND ([Log].SequenceIndex >= @StartHourIndex) AND ([Log].SequenceBase <@EndBaseHour) OR
                                            ([Log].SequenceBase > @startSequenceBase) AND ([Log].SequenceIndex <= @EndHourIndex) AND ([Log].SequenceBase = @EndBaseHour) OR
                                            ([Log].SequenceBase > @startSequenceBase) AND ([Log].SequenceBase <@EndBaseHour)
                                    ORDER BY 
                                            [Log].SequenceBase, [Log].SequenceIndex"

                SqlText = ProcessSqlString(SqlText)
                Using SqlCommand1 As New SqlCommand(SqlText, SQLConnection1)
                    ' Some parameter names here differ in letter case from the placeholders in the
                    ' SQL text (@StartHourIndex, @EndBaseHour), so binding relies on the server
                    ' matching parameter names without regard to case.
                    SqlCommand1.Parameters.Add("@startSequenceBase", SqlDbType.Int).Value = startSequenceBase
                    SqlCommand1.Parameters.Add("@startHourIndex", SqlDbType.Int).Value = startHourIndex
                    SqlCommand1.Parameters.Add("@endBaseHour", SqlDbType.Int).Value = endSequenceBase
                    SqlCommand1.Parameters.Add("@endHourIndex", SqlDbType.Int).Value = endHourIndex

                    ' ExecuteReaderRetry is called with the same 5 and 250 arguments as every
                    ' other retry call in this file, and the reader it returns is read row by row
                    ' below.
                    Dim SqlDataReader1 As SqlDataReader = ExecuteReaderRetry(SqlCommand1, 5, 250)
                    Dim ItemList As New List(Of LogItemTiming)
                    ' Each row becomes one LogItemTiming, added in ORDER BY order, so the list
                    ' runs from the start position to the end position.
                    Do While SqlDataReader1.Read
                        Dim ItemTiming As New LogItemTiming
                        With ItemTiming
                            ' The Reference, SequenceBase and SequenceIndex triple places the row
                            ' in the log; Reference is also the key used by the UPDATE and the
                            ' change event further down.
                            .ItemSequence = New LogItemSequence With {
                                .Reference = SafeItem(Of Int32)(SqlDataReader1, "Reference", 0),
                                .SequenceBase = SafeItem(Of Int32)(SqlDataReader1, "SequenceBase", 0),
                                .SequenceIndex = SafeItem(Of Int32)(SqlDataReader1, "SequenceIndex", 0)
                            }
                            ' Passing Nothing as the default gives the zero value of the enum or
                            ' type, since Nothing for a value type in Visual Basic is its default
                            ' value.
                            .ItemType = SafeItem(Of GaldeLio.MyriadMediaEngineCore5.MyriadItemTypes)(SqlDataReader1, "LogItemType", Nothing)
                            .ItemStatus = SafeItem(Of LogItemStatusEnum)(SqlDataReader1, "ItemStatus", Nothing)
                            .ItemFlags = SafeItem(Of Int32)(SqlDataReader1, "ItemFlags", 0)
                            Dim ReferenceDateUtc As DateTime = SafeItem(Of DateTime)(SqlDataReader1, "ReferenceDateUtc", Nothing)
                            ' For a DateTime, Nothing is DateTime.MinValue, so this test is true
                            ' only for a real date; the value is rebuilt from its ticks with Kind
                            ' set to Utc because SqlDataReader returns datetime values with an
                            ' unspecified Kind.
                            If ReferenceDateUtc > Nothing Then
                                .ReferenceDateTimeUtc = New DateTime(ReferenceDateUtc.Ticks, DateTimeKind.Utc)
                            End If

                            .ItemTitle = SafeItem(SqlDataReader1, "ItemTitle", "")
                            ' Only whether the item has played is kept, true for any PlayedDateUtc
                            ' later than DateTime.MinValue; the played date itself is not stored
                            ' on the timing.
                            .HasPlayed = SafeItem(Of DateTime)(SqlDataReader1, "PlayedDateUtc", Nothing) > Nothing
                            ' Lengths and offsets are held in the database as seconds and turned
                            ' into TimeSpans, so a value of 185.5 becomes 3 minutes 5.5 seconds.
                            .PlayedLength = TimeSpan.FromSeconds(SafeItem(Of Double)(SqlDataReader1, "PlayedLength", 0))

                            Dim EstimatedStartDateTimeUtc As DateTime = SafeItem(Of DateTime)(SqlDataReader1, "EstimatedStartDateUtc", Nothing)
                            If EstimatedStartDateTimeUtc > Nothing Then
                                .EstimatedStartDateTimeUtc = New DateTime(EstimatedStartDateTimeUtc.Ticks, DateTimeKind.Utc)
                            End If
                            .ActualLength = TimeSpan.FromSeconds(SafeItem(Of Double)(SqlDataReader1, "ActualLength", 0))

                            ' StartOffset is assigned only when the column holds a value, so a
                            ' NULL start offset stays apart from a zero offset, whereas
                            ' ExtroOffset on the next line is always set and becomes zero when
                            ' empty.
                            If SafeItem(SqlDataReader1, "StartOffset", DBNull.Value) IsNot DBNull.Value Then .StartOffset = TimeSpan.FromSeconds(SafeItem(Of Double)(SqlDataReader1, "StartOffset", 0))
                            .ExtroOffset = TimeSpan.FromSeconds(SafeItem(Of Double)(SqlDataReader1, "ExtroOffset", 0))

                            ' A value in MediaMediaId means the LEFT OUTER JOIN found the Media
                            ' row; otherwise the Else branch below may try to resolve the media
                            ' through the external reference.
                            If SafeItem(SqlDataReader1, "MediaMediaId", DBNull.Value) IsNot DBNull.Value Then
                                Dim MediaTiming As New LogItemTiming.MediaItemTimingClass
                                With MediaTiming
                                    .MediaId = SafeItem(Of Int32)(SqlDataReader1, "MediaMediaId", 0)

                                    ' An empty content type is read as AudioFile, which sends the
                                    ' item down the plain branch that takes its timings from the
                                    ' joined row.
                                    .ContentType = SafeItem(Of MediaItem.ContentTypesEnum)(SqlDataReader1, "MediaContentType", MediaItem.ContentTypesEnum.AudioFile)
                                    Select Case .ContentType
                                        ' For the three media list types the timings are built
                                        ' from the media item read in full and expanded, instead
                                        ' of from the joined row.
                                        Case MediaItem.ContentTypesEnum.MediaListAll, MediaItem.ContentTypesEnum.MediaListRotate, MediaItem.ContentTypesEnum.MediaListRandom

                                            Dim CartMediaItem As MediaItem = _MyriadDatabase.Media.ReadItem(.MediaId, silentMode)
                                            If CartMediaItem IsNot Nothing Then
                                                ' The related items are given the log item's
                                                ' estimated start and sequence index before the list
                                                ' is flattened.
                                                CartMediaItem.UpdateTimingFromRelated(ItemTiming.EstimatedStartDateTimeUtc, ItemTiming.ItemSequence.SequenceIndex)
                                                ' Random is seeded with the SequenceIndex, so the
                                                ' same log position yields the same pseudo-random
                                                ' sequence on each read, which keeps the chosen
                                                ' related items and their timings stable between
                                                ' calls.
                                                Dim MultiList As New MediaList(CartMediaItem.GetSelfAndRelatedAsFlattened(New Random(ItemTiming.ItemSequence.SequenceIndex), ItemTiming.EstimatedStartDateTimeUtc), False)
                                                If MultiList.Items.Count >= 0 Then
                                                    ' When flattening leaves exactly one item, the
                                                    ' timing reports that item's MediaId and
                                                    ' ContentType; with several items, the list's own id
                                                    ' and type stay in place.
                                                    If MultiList.Items.Count = 1 Then
                                                        .MediaId = MultiList.Items.Item(0).MediaItem.MediaId
                                                        .ContentType = MultiList.Items.Item(0).MediaItem.ContentType
                                                    End If
                                                    ' All timing points in this branch come from the
                                                    ' list's summary media item; StartDateTime and
                                                    ' EndDateTime are not set here, unlike the plain
                                                    ' branch.
                                                    Dim SummaryMediaItem As MediaItem = MultiList.SummaryMediaItem()
                                                    .MediaStart = SummaryMediaItem.MediaLength.Start
                                                    Dim length = SummaryMediaItem.MediaLength.Length
                                                    .MediaEnd = SummaryMediaItem.MediaLength.End
                                                    .IntroStart = SummaryMediaItem.Intro.Start
                                                    .IntroEnd = SummaryMediaItem.Intro.End
                                                    .ExtroStart = SummaryMediaItem.Extro.Start
                                                    .TimeStretchOption = SummaryMediaItem.TimeStretchOption
                                                    .Ending = SummaryMediaItem.Ending
                                                    .HasLoops = SummaryMediaItem.HasLoops
                                                End If
                                            End If

                                        Case Else

                                            ' Plain media: every timing point is read straight
                                            ' from the joined Media columns, in seconds.
                                            .MediaStart = TimeSpan.FromSeconds(SafeItem(Of Double)(SqlDataReader1, "MediaStart", Nothing))
                                            Dim ml As Double
                                            ml = SafeItem(Of Double)(SqlDataReader1, "MediaLength", Nothing)
                                            ' MediaEnd falls back to the media length read just
                                            ' above, so an item with no MediaEnd but a Length of
                                            ' 200 ends at 200 seconds.
                                            .MediaEnd = TimeSpan.FromSeconds(SafeItem(Of Double)(SqlDataReader1, "MediaEnd", ml))
                                            .IntroStart = TimeSpan.FromSeconds(SafeItem(Of Double)(SqlDataReader1, "IntroStart", Nothing))
                                            .IntroEnd = TimeSpan.FromSeconds(SafeItem(Of Double)(SqlDataReader1, "IntroEnd", Nothing))
                                            .ExtroStart = TimeSpan.FromSeconds(SafeItem(Of Double)(SqlDataReader1, "ExtroStart", Nothing))
                                            .TimeStretchOption = SafeItem(Of Int32)(SqlDataReader1, "TimeStretchOption", Nothing)
                                            .Ending = SafeItem(Of MediaItem.MediaEndingEnum)(SqlDataReader1, "Ending", Nothing)
                                            ' HasLoops is true for any non-blank Loops text; the
                                            ' loop data itself is not parsed here.
                                            .HasLoops = Not String.IsNullOrWhiteSpace(SafeItem(SqlDataReader1, "Loops", CType(Nothing, String)))

                                            Dim StartDateTime As DateTime = SafeItem(Of DateTime)(SqlDataReader1, "MediaStartDateUtc", Nothing)
                                            ' The media validity dates are set only when present,
                                            ' and unlike the log dates they are not re-stamped
                                            ' with a UTC Kind.
                                            If StartDateTime > Nothing Then .StartDateTime = StartDateTime

                                            Dim EndDateTime As DateTime = SafeItem(Of DateTime)(SqlDataReader1, "MediaEndDateUtc", Nothing)
                                            If EndDateTime > Nothing Then .EndDateTime = EndDateTime

                                    End Select
                                End With
                                .MediaItemTiming = MediaTiming
                            Else
                                ' No joined Media row: when either the main or the advert log
                                ' settings treat the media field as an external reference, the
                                ' row's external reference is used to look up a media id.
                                If StationSettings.MainLogs.MediaFieldIsExternalReference OrElse StationSettings.AdvertLogs.MediaFieldIsExternalReference Then
                                    ' In Visual Basic a Nothing string compares as empty, so this
                                    ' is true only for a non-empty external reference.
                                    If SafeItem(SqlDataReader1, "LogMediaExternalReference", CType(Nothing, String)) > "" Then
                                        Dim ReturnMediaId As Int32 = _MyriadDatabase.Media.FindMediaIdByExternalReference(SafeItem(SqlDataReader1, "LogMediaExternalReference", CType(Nothing, String)), True)
                                        ' Only a positive id counts as found; the log row is then
                                        ' pointed at that media.
                                        If ReturnMediaId > 0 Then
                                            ' The repair is best effort: any exception inside it
                                            ' is caught and ignored, and the item is still added
                                            ' with its original status and without media timing.
                                            Try
                                                Dim SqlText_2 As String = "UPDATE [Log] SET MediaID=@MediaId,ItemStatus=@ItemStatus, LastModifiedDateUtc=GETUTCDATE() WHERE [Reference]=@Reference"
                                                SqlText_2 = ProcessSqlString(SqlText_2)
                                                ' A second connection is opened because the first is
                                                ' busy with the open reader, and a SqlConnection
                                                ' cannot run another command while a reader is open
                                                ' on it unless MARS is enabled.
                                                Using lSqlConnection As SqlConnection = _MyriadDatabase.GetNewDbConnection(False)
                                                    Using lSqlCommand As New SqlCommand(SqlText_2, lSqlConnection)

                                                        ' The Good flag is set and UnableToFindMedia is
                                                        ' cleared, and every other status bit is kept as it
                                                        ' was.
                                                        Dim NewItemStatus = (.ItemStatus Or LogItemStatusEnum.Good) And Not (LogItemStatusEnum.UnableToFindMedia)
                                                        lSqlCommand.Parameters.AddWithValue("@MediaId", ReturnMediaId)
                                                        lSqlCommand.Parameters.AddWithValue("@ItemStatus", CInt(NewItemStatus))
                                                        lSqlCommand.Parameters.AddWithValue("@Reference", .ItemSequence.Reference)

                                                        ' Only when the UPDATE changed a row does the
                                                        ' in-memory item take the new status and the media
                                                        ' timing, and ItemChangedEvent with MediaItemUpdated
                                                        ' is raised so that listeners can refresh that item.
                                                        If ExecuteNonQueryRetry(lSqlCommand, 5, 250) > 0 Then
                                                            .ItemStatus = NewItemStatus
                                                            Dim CartMediaItem As MediaItem = _MyriadDatabase.Media.ReadItem(ReturnMediaId, True)
                                                            If CartMediaItem IsNot Nothing Then .MediaItemTiming = New LogItemTiming.MediaItemTimingClass(CartMediaItem)
                                                            RaiseEvent ItemChangedEvent(Me, .ItemSequence.Reference, ILog.ItemChangeTypeEnum.MediaItemUpdated, Nothing)
                                                        End If
                                                    End Using
                                                End Using

                                            Catch ex As Exception
                                            End Try
                                        End If
                                    End If
                                End If
                            End If
                            ' These fields are read for every row, whether or not media was found;
                            ' ChainType defaults to Auto and AutoTrimPlayRate to 1.
                            .ChainType = SafeItem(Of LogItemChainTypeEnum)(SqlDataReader1, "ChainType", LogItemChainTypeEnum.Auto)
                            .FirstInformationString = SafeItem(SqlDataReader1, "InformationString1", "")
                            .FirstInformation = SafeItem(Of Single)(SqlDataReader1, "Information1", 0)
                            .AutoTrimMode = SafeItem(Of LogItem.AutoTrimModeEnum)(SqlDataReader1, "AutoTrimMode", LogItem.AutoTrimModeEnum.None)
                            .AutoTrim = TimeSpan.FromSeconds(SafeItem(Of Double)(SqlDataReader1, "AutoTrim", 0))
                            .AutoTrimPlayRate = SafeItem(Of Double)(SqlDataReader1, "AutoTrimPlayRate", 1)
                        End With
                        ItemList.Add(ItemTiming)
                    Loop
                    ' The reader and connection are closed before the list is returned; the Using
                    ' blocks then dispose of them.
                    SqlDataReader1.Close()
                    SQLConnection1.Close()

                    Return ItemList

                End Using
            End Using


        Catch ex As SqlException
            ' Any failure in opening, querying or reading ends here: it is reported through
            ' ReportError with silentMode, and the caller gets Nothing rather than a partial list.
            ReportError("opening a connection To the database To read Log Items' Timing", ex, silentMode)
            Return Nothing
        Catch ex As Exception
            ReportError("opening a connection to the database to read Log Items' Timing", ex, silentMode)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns a list of LogItems from everything between startSequence to endSequence sequences
    ''' </summary>
    ''' <param name="startSequence">Item Reference and sequence to start reading the LogItems from</param>
    ''' <param name="endSequence">If LogItem as a sequence base to 0 or not set then start Sequence hour is just read. It must be a later base other wise an error is reported</param>
    ''' <returns></returns>
    Public Function ReadItems(startSequence As LogItemSequence, endSequence As LogItemSequence, additionalInfo As LogItem.AdditionalInfoEnum, additionalWhereSQL As String, silentMode As Boolean) As LogItems Implements ILog.ReadItems
        ' Both bases must be non-zero; numberItems is passed as 0 so that prvReadItems builds the
        ' range query.
        If startSequence.SequenceBase = 0 Or endSequence.SequenceBase = 0 Then
            Append("No Start Or End SequenceBase specifed when calling ReadItems", DebugMode.Normal, DebugIndent.None)
            Return Nothing
        End If
        ' False is passed for the ByRef end-reached flag, so this overload does not return that
        ' result to its caller.
        Return prvReadItems(startSequence, endSequence, 0, additionalInfo, additionalWhereSQL, False, silentMode)
    End Function

    ''' <summary>
    ''' Reads the list of items by start reference or numberItems if present
    ''' </summary>
    ''' <param name="startSequence">If count is set to 0 or Not set Then start Sequence Is just read And all subsequent items to End Of hour read</param>
    ''' <param name="numberItems"></param>
    ''' <returns></returns>
    Public Function ReadItems(startSequence As LogItemSequence, numberItems As Integer, additionalInfo As LogItem.AdditionalInfoEnum, additionalWhereSQL As String, silentMode As Boolean) As LogItems Implements ILog.ReadItems
        ' Count overload: Nothing is passed as the end sequence, so prvReadItems builds the TOP
        ' query that reads forward from the start position.
        If startSequence.SequenceBase = 0 Or numberItems = 0 Then
            Append("No StartSequence Or numberItems specifed when calling ReadItems", DebugMode.Normal, DebugIndent.None)
            Return Nothing
        End If
        Return prvReadItems(startSequence, Nothing, numberItems, additionalInfo, additionalWhereSQL, False, silentMode)
    End Function

    ''' <summary>
    ''' Builds one of three queries from the inputs that are set: a full range between two
    ''' positions, up to numberItems items forward from the start, or up to numberItems items back
    ''' from the end; it fills LogItems through FillLogItemFromSqlReader.
    ''' </summary>
    Private Function prvReadItems(startSequence As LogItemSequence, endSequence As LogItemSequence, numberItems As Integer, additionalInfo As LogItem.AdditionalInfoEnum, addionalWhereSQL As String, ByRef retEndReached As Boolean, silentMode As Boolean) As LogItems
        If startSequence.SequenceBase = 0 And (endSequence.SequenceBase = 0 Or numberItems = 0) Then
            Append("No Start Or End base hour/number items specifed when calling prvReadItems", DebugMode.Normal, DebugIndent.None)
            Return Nothing
        End If
        Try
            Using SQLConnection1 As SqlConnection = _MyriadDatabase.GetNewDbConnection(False)

                Dim WhereClauseBuilder As StringBuilder
                Dim reverseDirection As Boolean = False
                Dim sqlWhereClause As String
                Dim OrderByClause As String
                Dim SelectFields As String = "*"
                ' The range branch takes priority, so when both bases are set, numberItems is
                ' ignored and no TOP is applied.
                If startSequence.SequenceBase > 0 And endSequence.SequenceBase > 0 Then
                    WhereClauseBuilder = New StringBuilder(String.Format("SELECT {0} ", SelectFields))
                    ' Rows must lie at or after the start position and at or before the end
                    ' position; with a start of (10,5) and an end of (12,3), that gives base 10
                    ' from index 5, all of base 11 and base 12 up to index 3. Any extra SQL is
                    ' appended as it stands, joined with And.
                    sqlWhereClause = "WHERE ( ((([Log].[SequenceBase]=@startSequenceBase And [Log].[SequenceIndex]>=@StartHourIndex)" & " Or [Log].[SequenceBase]>@startSequenceBase)" & " And (([Log].[SequenceBase]=@EndBaseHour And [Log].[SequenceIndex]<=@EndHourIndex)" & " Or [Log].[SequenceBase]<@EndbaseHour))" & IIf(addionalWhereSQL > "", " And " & addionalWhereSQL, "") & ")"
                    OrderByClause = "ORDER BY [Log].[SequenceBase],[Log].[SequenceIndex];"
                ElseIf startSequence.SequenceBase > 0 And numberItems > 0 Then
                    ' TOP with ascending order returns the first numberItems items at or after the
                    ' start position.
                    WhereClauseBuilder = New StringBuilder(String.Format("SELECT TOP {0} {1} ", numberItems, SelectFields))
                    sqlWhereClause = "WHERE ( (([Log].[SequenceBase]=@startSequenceBase And [Log].[SequenceIndex]>=@StartHourIndex)" & " Or [Log].[SequenceBase]>@startSequenceBase)" & IIf(addionalWhereSQL > "", " And " & addionalWhereSQL, "") & ")"
                    OrderByClause = "ORDER BY [Log].[SequenceBase],[Log].[SequenceIndex] ASC;"

                ElseIf endSequence.SequenceBase > 0 And numberItems > 0 Then
                    WhereClauseBuilder = New StringBuilder(String.Format("SELECT TOP {0} {1} ", numberItems, SelectFields))
                    ' TOP with descending order picks the numberItems items nearest to the end
                    ' position, working backwards from it.
                    sqlWhereClause = "WHERE ( (([Log].[SequenceBase]=@EndBaseHour And [Log].[SequenceIndex]<=@EndHourIndex)" & " Or [Log].[SequenceBase]<@EndbaseHour)" & IIf(addionalWhereSQL > "", " And " & addionalWhereSQL, "") & ")"
                    OrderByClause = "ORDER BY [Log].[SequenceBase] DESC, [Log].[SequenceIndex] DESC;"
                    ' Because the rows arrive newest first, each one is inserted at the front; for
                    ' an end of (12,3) and three items, the rows read as (12,3), (12,2), (12,1)
                    ' and are stored as (12,1), (12,2), (12,3).
                    reverseDirection = True
                Else
                    Return Nothing
                End If
                ' A bitwise test of the HasNotes flag, in which a non-zero result counts as True;
                ' the extra column is appended after the selected fields and before FROM.
                If additionalInfo And LogItem.AdditionalInfoEnum.HasNotes Then
                    WhereClauseBuilder.Append(",[LogNotes].Reference AS FirstNoteReference")
                End If
                WhereClauseBuilder.Append(" FROM [Log] ")
                If additionalInfo And LogItem.AdditionalInfoEnum.HasNotes Then
                    ' OUTER APPLY takes at most one note per log row and still returns rows that
                    ' have no notes, with FirstNoteReference set to NULL.
                    WhereClauseBuilder.Append(" OUTER APPLY (SELECT TOP 1 Reference FROM [LogNotes] WHERE [LogNotes].LogReference=[Log].Reference) [LogNotes]")
                End If
                Dim WhereClauseText As String = WhereClauseBuilder.ToString
                ' Unlike ReadItemsTiming, which always passes its SQL through ProcessSqlString,
                ' this method does so only when StationId is positive.
                If StationId > 0 Then
                    WhereClauseText = ProcessSqlString(WhereClauseText)
                    sqlWhereClause = ProcessSqlString(sqlWhereClause)
                    OrderByClause = ProcessSqlString(OrderByClause)
                End If

                Using SqlCommand1 As New SqlCommand(String.Format("{0} {1} {2}", WhereClauseText, sqlWhereClause, OrderByClause), SQLConnection1)
                    ' Parameters are added only for the sequences in use, which matches the
                    ' placeholders in the branch chosen above.
                    If startSequence.SequenceBase > 0 Then
                        SqlCommand1.Parameters.Add("@startSequenceBase", SqlDbType.Int).Value = startSequence.SequenceBase
                        SqlCommand1.Parameters.Add("@startHourIndex", SqlDbType.Int).Value = startSequence.SequenceIndex
                    End If
                    If endSequence.SequenceBase > 0 Then
                        SqlCommand1.Parameters.Add("@endBaseHour", SqlDbType.Int).Value = endSequence.SequenceBase
                        SqlCommand1.Parameters.Add("@endHourIndex", SqlDbType.Int).Value = endSequence.SequenceIndex
                    End If
                    Dim retItems As New LogItems
                    Try
                        Using SqlDataReader1 As SqlDataReader = ExecuteReaderRetry(SqlCommand1, 5, 250)
                            ' The loop ends when Read returns False or when the reader is closed;
                            ' an error on a single row is reported and reading goes on with the
                            ' next row.
                            Do
                                Try
                                    If SqlDataReader1.Read Then
                                        Dim logItem As New LogItem

                                        ' A row that FillLogItemFromSqlReader rejects by returning
                                        ' False is skipped without being reported.
                                        If FillLogItemFromSqlReader(logItem, SqlDataReader1, additionalInfo, silentMode) Then
                                            If reverseDirection Then
                                                retItems.Insert(0, logItem)
                                            Else
                                                retItems.Add(logItem)
                                            End If
                                        End If
                                    Else
                                        Exit Do
                                    End If
                                Catch ex As Exception
                                    ReportError("reading a LogItem from a SqlReader", ex, silentMode)
                                End Try
                            Loop Until SqlDataReader1.IsClosed
                            SqlDataReader1.Close()
                        End Using
                    Catch ex As SqlException
                        ReportError("reading Log Items from the SQL database", ex, silentMode)
                        Return Nothing
                    Catch ex As Exception
                        ReportError("reading Log Items from the database", ex, silentMode)
                        Return Nothing
                    End Try
                    ' In count mode, fewer rows than requested means the log ran out before the
                    ' count was reached; range mode always gives False.
                    If numberItems > 0 And retItems.Count < numberItems Then
                        retEndReached = True
                    Else
                        retEndReached = False
                    End If

                    SQLConnection1.Close()

                    Return retItems
                End Using
            End Using


        Catch ex As SqlException
            ReportError("opening a connection to the SQL database to read Log Items", ex, silentMode)
            Return Nothing
        Catch ex As Exception
            ReportError("opening a connection to the database to read Log Items", ex, silentMode)
            Return Nothing
        End Try
    End Function


End Class
