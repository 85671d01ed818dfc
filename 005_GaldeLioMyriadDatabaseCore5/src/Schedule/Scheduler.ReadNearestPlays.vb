' Looks up, in the playout log table, the start times of Good plays nearest a given moment for one
' media item, item title, album or artist, and returns them split into plays after that moment and
' plays at or before it. A caller fills a ReadNearestPlaysParams and passes it to
' ReadNearestPlaysAsync. That method picks one SQL text by HistoryType, passes it through the
' station's shared playout log, binds the parameters the text names and reads the rows into a
' ReadNearestResults. The adjacent-day history types look a day either side instead, ranking plays
' by how close they sit to the same clock time yesterday and tomorrow. The four finder methods on
' ReadNearestResults then query those two lists, consider only UTC-kind entries and return
' DateTime.MinValue when nothing matches. Database errors are reported through ___BRDebug and
' become Nothing, as do an unset test time and an unsupported history type.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports GaldeLio.Common5
Imports GaldeLio.HardwareServiceCore5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadDatabaseCore5.MyriadLog
Imports GaldeLio.MyriadMediaEngineCore5
Namespace Schedule

Partial Public Class Scheduler
    Implements INotifyPropertyChanged

#Region "Check For Repeats"

    ''' <summary>
    '''Used to return results for the Read Nearest Plays 
    ''' </summary>
    Public Class ReadNearestResults
        ''' <summary>
        ''' The lookup kind the results came from, copied from the request.
        ''' </summary>
        Public Property HistoryType As HistoryTypeEnum
        ''' <summary>
        ''' Id of the looked-up media item, item title, album or artist; it stays Nothing for
        ''' ItemTitleAdjacentDayHistory and ArtistAdjacentDay, which no case in the filling code
        ''' sets.
        ''' </summary>
        Public Property ItemNumber As Integer?
        ''' <summary>
        ''' Start times later than the requested test time, added by ReadNearestPlaysAsync in the
        ''' query's row order and marked UTC. The list is created with the object and is read-only,
        ''' so it is never null.
        ''' </summary>
        Public ReadOnly Property NextPlaysUtc As New List(Of DateTime)
        ''' <summary>
        ''' Start times at or before the requested test time, filled the same way.
        ''' </summary>
        Public ReadOnly Property PreviousPlaysUtc As New List(Of DateTime)


        ''' <summary>
        '''Finds the play most recently played in the future at the time specified 
        ''' </summary>
        ''' <param name="TestTimeUtc">Enter the time as Universal Time</param>
        ''' <returns></returns>
        Public Function MostRecentFuturePlay(TestTimeUtc As Date) As DateTime
            'goes backwards in time
            If TestTimeUtc.Kind <> DateTimeKind.Utc Then
                ' A Local or Unspecified time is converted here (ToUniversalTime treats
                ' Unspecified as local), so the comparison below is done in UTC.
                TestTimeUtc = TestTimeUtc.ToUniversalTime
            End If
            ' Latest NextPlaysUtc entry at or before the test time; entries not marked UTC are
            ' skipped, and with no match FirstOrDefault gives DateTime.MinValue. Example: next
            ' plays 10:00 and 12:00 with test 11:00 give 10:00, while test 09:00 gives MinValue.
            Return (From itm In Me.NextPlaysUtc
                Where itm.Kind = DateTimeKind.Utc AndAlso
                    itm <= TestTimeUtc
                Order By itm Descending
                Select itm).FirstOrDefault
        End Function

        ''' <summary>
        '''Finds the play Most recently played In the past at the time specified 
        ''' </summary>
        ''' <param name="TestTimeUtc">Enter the time as Universal Time</param>
        ''' <returns></returns>
        Public Function MostRecentPastPlay(TestTimeUtc As Date) As DateTime
            'goes backwards in time
            If TestTimeUtc.Kind <> DateTimeKind.Utc Then
                TestTimeUtc = TestTimeUtc.ToUniversalTime
            End If
            ' Latest PreviousPlaysUtc entry at or before the test time, or DateTime.MinValue.
            ' Example: previous plays 08:00 and 09:30 with test 09:00 give 08:00.
            Return (From itm In Me.PreviousPlaysUtc
                Where itm.Kind = DateTimeKind.Utc AndAlso
                    itm <= TestTimeUtc
                Order By itm Descending
                Select itm).FirstOrDefault
        End Function

        ''' <summary>
        '''Finds the next play in the future after the time specified 
        ''' </summary>
        ''' <param name="TestTimeUtc">Enter the time as Universal Time</param>
        ''' <returns></returns>
        Public Function NextFuturePlay(TestTimeUtc As Date) As DateTime
            'goes forwards in time
            If TestTimeUtc.Kind <> DateTimeKind.Utc Then
                TestTimeUtc = TestTimeUtc.ToUniversalTime
            End If
            ' Earliest NextPlaysUtc entry strictly after the test time, or DateTime.MinValue.
            ' Example: next plays 10:00 and 12:00 with test 10:00 give 12:00, because an equal
            ' time doesn't count.
            Return (From itm In Me.NextPlaysUtc
                Where itm.Kind = DateTimeKind.Utc AndAlso
                    itm > TestTimeUtc
                Order By itm
                Select itm).FirstOrDefault
        End Function

        ''' <summary>
        '''Finds the next past play after the time specified 
        ''' </summary>
        ''' <param name="TestTimeUtc">Enter the time as Universal Time</param>
        ''' <returns></returns>
        Public Function NextPastPlay(TestTimeUtc As Date) As DateTime
            'goes forwards in time
            If TestTimeUtc.Kind <> DateTimeKind.Utc Then
                TestTimeUtc = TestTimeUtc.ToUniversalTime
            End If
            ' Earliest PreviousPlaysUtc entry strictly after the test time, or DateTime.MinValue
            ' when none is later.
            Return (From itm In Me.PreviousPlaysUtc
                Where itm.Kind = DateTimeKind.Utc AndAlso
                    itm > TestTimeUtc
                Order By itm
                Select itm).FirstOrDefault
        End Function


    End Class

    ''' <summary>
    ''' Used to input parameters for the read nearest plays call
    ''' </summary>
    Public Class ReadNearestPlaysParams

        ''' <summary>
        ''' Leaves every property at its default, with NearestCount at 3. The ids and
        ''' TestDateTimeUtc must then be set before the call.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Sets the values every lookup needs. The id that matches HistoryType (MediaId,
        ''' ItemTitleId, AlbumId or ArtistId) and the ignore values are set separately.
        ''' </summary>
        Public Sub New(historyType As HistoryTypeEnum, itemType As MyriadItemTypes?, database As MyriadDatabase, stationId As Integer, testDateTimeUtc As DateTime, nearestCount As Integer)
            Me.HistoryType = historyType
            Me.ItemType = itemType
            Me.Database = database
            Me.StationId = stationId
            Me.TestDateTimeUtc = testDateTimeUtc
            Me.NearestCount = nearestCount
        End Sub

        ''' <summary>
        ''' Supplies the connection and the shared playout log that ReadNearestPlaysAsync uses.
        ''' </summary>
        Public Property Database As MyriadDatabase
        Public Property HistoryType As HistoryTypeEnum
        ''' <summary>
        ''' Every query leaves out log rows whose Reference equals this value.
        ''' </summary>
        Public Property IgnoreLogReference As Long
        ''' <summary>
        ''' Only the ArtistHistory query reads this, leaving out plays of that MediaId.
        ''' </summary>
        Public Property IgnoreMediaId As Integer
        ''' <summary>
        ''' When Nothing, the ItemType condition is left out of the SQL and its parameter isn't
        ''' bound.
        ''' </summary>
        Public Property ItemType As MyriadItemTypes?
        Public Property MediaId As Integer
        Public Property ItemTitleId As Integer
        Public Property AlbumId As Integer
        Public Property ArtistId As Integer
        ''' <summary>
        ''' Row limit for each half of the query, so up to twice this many times can come back.
        ''' </summary>
        Public Property NearestCount As Integer = 3
        Public Property StationId As Integer
        ''' <summary>
        ''' Moment the plays are measured from; if it stays at its default, ReadNearestPlaysAsync
        ''' returns Nothing.
        ''' </summary>
        Public Property TestDateTimeUtc As DateTime
    End Class

    ''' <summary>
    '''Reads the nearest plays to the date specified 
    ''' </summary>
    ''' <returns></returns>
    Public Shared Async Function ReadNearestPlaysAsync(ByVal params As ReadNearestPlaysParams, silentMode As Boolean) As Task(Of ReadNearestResults)

        ' A default DateTime (DateTime.MinValue) means no test time was given, so nothing is
        ' looked up.
        If params.TestDateTimeUtc = Nothing Then Return Nothing

        Dim cmdTxt As String
        ' Each history type has its own SQL. All of them keep only rows with ItemStatus Good and
        ' leave out @ignoreLogReference. The optional ItemType clause is spliced in only when
        ' ItemType has a value, matching the parameter bound later.
        Select Case params.HistoryType
            Case HistoryTypeEnum.MediaItemHistory
                ' Two TOP subqueries, one taking the nearestCount newest plays at or before
                ' @testDate and one the nearestCount earliest after it. UNION joins them, which
                ' also drops duplicate times, and the result is sorted ascending. Example with
                ' nearestCount 3: plays at 1, 2, 4, 5, 6 and 7 o'clock and test 3 give 1, 2, 4, 5,
                ' 6.
                cmdTxt =
$"
SELECT * FROM (
  SELECT TOP (@nearestCount) [Log].EstimatedStartDateUtc
    FROM  [Log]
    WHERE {If(params.ItemType Is Nothing, "", " [Log].ItemType=@itemType AND ")} [Log].MediaId=@mediaId and [Log].EstimatedStartDateUtc<=@testDate  AND [Log].ItemStatus=@itemStatus
           AND [Log].Reference<>@ignoreLogReference
    ORDER BY [Log].EstimatedStartDateUtc DESC) as Set1
UNION
 SELECT * FROM(
  SELECT TOP (@nearestCount) [Log].EstimatedStartDateUtc
    FROM  [Log]
    WHERE {If(params.ItemType Is Nothing, "", " [Log].ItemType=@itemType AND ")} [Log].MediaId=@mediaId and [Log].EstimatedStartDateUtc>@testDate  AND [Log].ItemStatus=@itemStatus
           AND [Log].Reference<>@ignoreLogReference
    ORDER BY [Log].EstimatedStartDateUtc ASC) as Set2
ORDER BY EstimatedStartDateUtc  ASC"

            Case HistoryTypeEnum.MediaItemAdjacentDay
                ' Takes plays whose SequenceBase falls in the local day before or the local day
                ' after the test time, not a time window. Each half is ranked by absolute minutes
                ' from the test time shifted back or forward 24 hours. ISNULL gives a null start a
                ' fixed date so DATEDIFF still yields a number. Example: with test 14:30, a play
                ' yesterday at 14:10 has SepMins 20.
                cmdTxt =
$"
SELECT * FROM
 (
 SELECT * FROM (
  SELECT TOP(@nearestCount) [Log].EstimatedStartDateUtc,ABS(DATEDIFF(minute, @yesterdayDate, ISNULL([Log].EstimatedStartDateUtc, '2000-01-01 00:00:00'))) AS SepMins
    FROM  [Log]
    WHERE {If(params.ItemType Is Nothing, "", " [Log].ItemType=@itemType AND ")} [Log].MediaId=@mediaId and ([Log].SequenceBase>=@yesterdaySequenceStart AND [Log].SequenceBase<=@yesterdaySequenceEnd)  AND [Log].ItemStatus=@itemStatus
           AND [Log].Reference<>@ignoreLogReference
    ORDER BY SepMins ASC) as Set1
 UNION
 SELECT * FROM (
    SELECT TOP(@nearestCount) [Log].EstimatedStartDateUtc,ABS(DATEDIFF(minute, @tomorrowDate, ISNULL([Log].EstimatedStartDateUtc, '2000-01-01 00:00:00'))) AS SepMins
    FROM  [Log]
    WHERE {If(params.ItemType Is Nothing, "", " [Log].ItemType=@itemType AND ")} [Log].MediaId=@mediaId and ([Log].SequenceBase>=@tomorrowSequenceStart AND [Log].SequenceBase<=@tomorrowSequenceEnd)  AND [Log].ItemStatus=@itemStatus
           And [Log].Reference<>@ignoreLogReference
    ORDER BY SepMins ASC) as Set2
  ) as t
ORDER BY SepMins ASC"

            ' Same shape as the media item query, keyed on ItemTitleId.
            Case HistoryTypeEnum.ItemTitleHistory
                cmdTxt =
$"
SELECT * FROM (
  SELECT TOP (@nearestCount) [Log].EstimatedStartDateUtc
    FROM  [Log]
    WHERE {If(params.ItemType Is Nothing, "", " [Log].ItemType=@itemType AND ")} [Log].ItemTitleId=@ItemTitleId and [Log].EstimatedStartDateUtc<=@testDate  AND [Log].ItemStatus=@itemStatus
           AND [Log].Reference<>@ignoreLogReference
    ORDER BY [Log].EstimatedStartDateUtc DESC) as Set1
UNION
 SELECT * FROM(
  SELECT TOP (@nearestCount) [Log].EstimatedStartDateUtc
    FROM  [Log]
    WHERE {If(params.ItemType Is Nothing, "", " [Log].ItemType=@itemType AND ")} [Log].ItemTitleId=@ItemTitleId and [Log].EstimatedStartDateUtc>@testDate  AND [Log].ItemStatus=@itemStatus
           AND [Log].Reference<>@ignoreLogReference
    ORDER BY [Log].EstimatedStartDateUtc ASC) as Set2
ORDER BY EstimatedStartDateUtc  ASC"


            ' Adjacent-day form keyed on ItemTitleId.
            Case HistoryTypeEnum.ItemTitleAdjacentDayHistory
                cmdTxt =
$"
SELECT * FROM
 (
 SELECT * FROM (
  SELECT TOP(@nearestCount) [Log].EstimatedStartDateUtc,ABS(DATEDIFF(minute, @yesterdayDate, ISNULL([Log].EstimatedStartDateUtc, '2000-01-01 00:00:00'))) AS SepMins
    FROM  [Log]
    WHERE {If(params.ItemType Is Nothing, "", " [Log].ItemType=@itemType AND ")} [Log].ItemTitleId=@ItemTitleId and ([Log].SequenceBase>=@yesterdaySequenceStart AND [Log].SequenceBase<=@yesterdaySequenceEnd)  AND [Log].ItemStatus=@itemStatus
           AND [Log].Reference<>@ignoreLogReference
    ORDER BY SepMins ASC) as Set1
 UNION
 SELECT * FROM (
    SELECT TOP(@nearestCount) [Log].EstimatedStartDateUtc,ABS(DATEDIFF(minute, @tomorrowDate, ISNULL([Log].EstimatedStartDateUtc, '2000-01-01 00:00:00'))) AS SepMins
    FROM  [Log]
    WHERE {If(params.ItemType Is Nothing, "", " [Log].ItemType=@itemType AND ")} [Log].ItemTitleId=@ItemTitleId and ([Log].SequenceBase>=@tomorrowSequenceStart AND [Log].SequenceBase<=@tomorrowSequenceEnd)  AND [Log].ItemStatus=@itemStatus
           And [Log].Reference<>@ignoreLogReference
    ORDER BY SepMins ASC) as Set2
  ) as t
ORDER BY SepMins ASC"

            ' Same shape keyed on AlbumId; there is no adjacent-day album case.
            Case HistoryTypeEnum.AlbumHistory
                cmdTxt =
$"
SELECT * FROM (
  SELECT TOP (@nearestCount) [Log].EstimatedStartDateUtc
    FROM  [Log]
    WHERE {If(params.ItemType Is Nothing, "", " [Log].ItemType=@itemType AND ")} [Log].AlbumId=@AlbumId and [Log].EstimatedStartDateUtc<=@testDate  AND [Log].ItemStatus=@itemStatus
           AND [Log].Reference<>@ignoreLogReference
    ORDER BY [Log].EstimatedStartDateUtc DESC) as Set1
UNION
 SELECT * FROM(
  SELECT TOP (@nearestCount) [Log].EstimatedStartDateUtc
    FROM  [Log]
    WHERE {If(params.ItemType Is Nothing, "", " [Log].ItemType=@itemType AND ")} [Log].AlbumId=@AlbumId and [Log].EstimatedStartDateUtc>@testDate  AND [Log].ItemStatus=@itemStatus
           AND [Log].Reference<>@ignoreLogReference
    ORDER BY [Log].EstimatedStartDateUtc ASC) as Set2
ORDER BY EstimatedStartDateUtc  ASC"

            ' Joins MediaArtists, so a play counts for each artist linked to its media. Because
            ' the WHERE tests ArtistId, log rows with no artist row drop out. Plays of
            ' @ignoreMediaId are left out too.
            Case HistoryTypeEnum.ArtistHistory
                cmdTxt =
$"
SELECT * FROM(
  SELECT TOP (@nearestCount) [Log].EstimatedStartDateUtc
    FROM  [Log] LEFT OUTER JOIN  MediaArtists ON [Log].MediaId = MediaArtists.MediaId
    WHERE {If(params.ItemType Is Nothing, "", " [Log].ItemType=@itemType AND ")} MediaArtists.ArtistId =@artistId and [Log].EstimatedStartDateUtc<=@testDate AND [Log].ItemStatus=@itemStatus
           AND [Log].Reference<>@ignoreLogReference  AND [Log].MediaId<>@ignoreMediaId
    ORDER BY [Log].EstimatedStartDateUtc DESC) as Set1
UNION
 SELECT * FROM(
  SELECT TOP (@nearestCount) [Log].EstimatedStartDateUtc
    FROM [Log] LEFT OUTER JOIN MediaArtists ON [Log].MediaId = MediaArtists.MediaId
    WHERE {If(params.ItemType Is Nothing, "", " [Log].ItemType=@itemType AND ")} MediaArtists.ArtistId=@artistId and [Log].EstimatedStartDateUtc>@testDate  AND [Log].ItemStatus=@itemStatus
           AND [Log].Reference<>@ignoreLogReference  AND [Log].MediaId<>@ignoreMediaId
    ORDER BY [Log].EstimatedStartDateUtc ASC) as Set2
ORDER BY EstimatedStartDateUtc  ASC"

            ' Adjacent-day form for an artist; unlike ArtistHistory it does not filter on
            ' @ignoreMediaId.
            Case HistoryTypeEnum.ArtistAdjacentDay
                cmdTxt =
$"
SELECT * FROM
 (
 SELECT * FROM (
  SELECT TOP(@nearestCount) [Log].EstimatedStartDateUtc,ABS(DATEDIFF(minute, @yesterdayDate, ISNULL([Log].EstimatedStartDateUtc, '2000-01-01 00:00:00'))) AS SepMins
    FROM  [Log] LEFT OUTER JOIN  MediaArtists ON [Log].MediaId = MediaArtists.MediaId
    WHERE {If(params.ItemType Is Nothing, "", " [Log].ItemType=@itemType AND ")} MediaArtists.ArtistId =@artistId and ([Log].SequenceBase>=@yesterdaySequenceStart AND [Log].SequenceBase<=@yesterdaySequenceEnd)  AND [Log].ItemStatus=@itemStatus
           AND [Log].Reference<>@ignoreLogReference
    ORDER BY SepMins ASC) as Set1
 UNION
 SELECT * FROM (
    SELECT TOP(@nearestCount) [Log].EstimatedStartDateUtc,ABS(DATEDIFF(minute, @tomorrowDate, ISNULL([Log].EstimatedStartDateUtc, '2000-01-01 00:00:00'))) AS SepMins
    FROM  [Log] LEFT OUTER JOIN  MediaArtists ON [Log].MediaId = MediaArtists.MediaId
    WHERE {If(params.ItemType Is Nothing, "", " [Log].ItemType=@itemType AND ")} MediaArtists.ArtistId =@artistId and ([Log].SequenceBase>=@tomorrowSequenceStart AND [Log].SequenceBase<=@tomorrowSequenceEnd)  AND [Log].ItemStatus=@itemStatus
           And [Log].Reference<>@ignoreLogReference
    ORDER BY SepMins ASC) as Set2
  ) as t
ORDER BY SepMins ASC"

            ' Any other history type has no query and returns Nothing.
            Case Else
                Return Nothing
        End Select

        Try

            ' The connection and command are disposed on every exit, including the early Return
            ' below.
            Using connection = Await params.Database.GetNewDbConnectionAsync(False)

                ' The station's shared playout log is needed to finish the SQL text; without one
                ' there is no result.
                Dim logXRef = CType(params.Database.GetSharedPlayoutLog(params.StationId, silentMode), MyriadLog)
                If logXRef Is Nothing Then Return Nothing
                ' The SQL is passed through the log's ProcessSqlString before it is set on the
                ' command.
                cmdTxt = logXRef.ProcessSqlString(cmdTxt)

                Using command = connection.CreateCommand

                    command.CommandText = cmdTxt
                    ' Bound only when the ItemType clause was spliced into the text above. The two
                    ' must stay in step, or SQL Server rejects the undeclared variable.
                    If params.ItemType IsNot Nothing Then command.Parameters.AddWithValue("@itemType", params.ItemType)
                    command.Parameters.AddWithValue("@nearestCount", params.NearestCount)
                    command.Parameters.AddWithValue("@ignoreLogReference", params.IgnoreLogReference)
                    ' Bound for every type, though only the ArtistHistory query references it.
                    command.Parameters.AddWithValue("@ignoreMediaId", params.IgnoreMediaId)

                    ' Binds the one id parameter that the chosen query names.
                    Select Case params.HistoryType
                        Case HistoryTypeEnum.MediaItemHistory, HistoryTypeEnum.MediaItemAdjacentDay
                            command.Parameters.AddWithValue("@mediaId", params.MediaId)
                        Case HistoryTypeEnum.ItemTitleHistory, HistoryTypeEnum.ItemTitleAdjacentDayHistory
                            command.Parameters.AddWithValue("@ItemTitleId", params.ItemTitleId)
                        Case HistoryTypeEnum.AlbumHistory
                            command.Parameters.AddWithValue("@AlbumId", params.AlbumId)
                        Case HistoryTypeEnum.ArtistHistory, HistoryTypeEnum.ArtistAdjacentDay
                            command.Parameters.AddWithValue("@artistId", params.ArtistId)
                    End Select
                    ' Adjacent-day queries need a sequence range and a reference time for the day
                    ' before and the day after.
                    If params.HistoryType = HistoryTypeEnum.ItemTitleAdjacentDayHistory OrElse
                                params.HistoryType = HistoryTypeEnum.MediaItemAdjacentDay OrElse
                                params.HistoryType = HistoryTypeEnum.ArtistAdjacentDay Then
                        ' Day boundaries are taken in local time: yesterday.Date is local
                        ' midnight, converted back to UTC for the sequence lookup. The end bound
                        ' comes from 23:00 local on that day, not from the next midnight.
                        Dim yesterday As DateTime = params.TestDateTimeUtc.ToLocalTime.AddHours(-24)
                        command.Parameters.AddWithValue("@yesterdaySequenceStart", LogItemSequence.GetSequenceBaseFromUtcDateTime(yesterday.Date.ToUniversalTime))
                        command.Parameters.AddWithValue("@yesterdaySequenceEnd", LogItemSequence.GetSequenceBaseFromUtcDateTime(yesterday.Date.ToUniversalTime.AddHours(23)))
                        ' Reference time for SepMins in the yesterday half: the test time minus 24
                        ' hours, in UTC.
                        command.Parameters.AddWithValue("@yesterdayDate", yesterday.ToUniversalTime)
                        ' Tomorrow mirrors yesterday, 24 hours ahead.
                        Dim tomorrow As DateTime = params.TestDateTimeUtc.ToLocalTime.AddHours(24)
                        command.Parameters.AddWithValue("@tomorrowSequenceStart", LogItemSequence.GetSequenceBaseFromUtcDateTime(tomorrow.Date.ToUniversalTime))
                        command.Parameters.AddWithValue("@tomorrowSequenceEnd", LogItemSequence.GetSequenceBaseFromUtcDateTime(tomorrow.Date.ToUniversalTime.AddHours(23)))
                        command.Parameters.AddWithValue("@tomorrowDate", tomorrow.ToUniversalTime)
                    End If

                    ' Typed as DateTime2 explicitly. ToUniversalTime leaves a UTC value unchanged
                    ' and treats an Unspecified one as local.
                    command.Parameters.Add("@testDate", SqlDbType.DateTime2).Value = params.TestDateTimeUtc.ToUniversalTime
                    ' Only plays with status Good count.
                    command.Parameters.AddWithValue("@itemStatus", LogItemStatusEnum.Good)

                    Try
                        ' The inner Catch handles failures while executing or reading; the outer
                        ' one handles connection and setup failures.
                        Using reader As SqlDataReader = Await DatabaseFn.ExecuteReaderRetryAsync(command, 5, 250)
                            Dim result As New ReadNearestResults
                            result.HistoryType = params.HistoryType
                            ' ItemNumber is set from the id that matches the history type;
                            ' ItemTitleAdjacentDayHistory and ArtistAdjacentDay match no case.
                            Select Case params.HistoryType
                                Case HistoryTypeEnum.MediaItemHistory, HistoryTypeEnum.MediaItemAdjacentDay
                                    result.ItemNumber = params.MediaId
                                Case HistoryTypeEnum.ItemTitleHistory
                                    result.ItemNumber = params.ItemTitleId
                                Case HistoryTypeEnum.AlbumHistory
                                    result.ItemNumber = params.AlbumId
                                Case HistoryTypeEnum.ArtistHistory
                                    result.ItemNumber = params.ArtistId
                            End Select

                            Do While Await reader.ReadAsync
                                ' A NULL or missing value comes back as the default DateTime and
                                ' is skipped by the check below.
                                Dim HistoryEstimatedStartDateUtc As DateTime = DatabaseFn.SafeItem(Of DateTime)(reader, "EstimatedStartDateUtc", Nothing)

                                If HistoryEstimatedStartDateUtc > DateTime.MinValue Then
                                    ' SqlDataReader returns DateTime values with Kind Unspecified.
                                    ' Marking them UTC lets the finder methods, which skip non-UTC
                                    ' entries, see them.
                                    If HistoryEstimatedStartDateUtc.Kind = DateTimeKind.Unspecified Then
                                        HistoryEstimatedStartDateUtc = DateTime.SpecifyKind(HistoryEstimatedStartDateUtc, DateTimeKind.Utc)
                                    End If
                                    'sort them into future and past
                                    If HistoryEstimatedStartDateUtc > params.TestDateTimeUtc.ToUniversalTime Then
                                        ' A time strictly later than the test time goes to
                                        ' NextPlaysUtc. Equal times count as previous, matching
                                        ' the <= used in the history queries.
                                        result.NextPlaysUtc.Add(HistoryEstimatedStartDateUtc)
                                    Else
                                        result.PreviousPlaysUtc.Add(HistoryEstimatedStartDateUtc)
                                    End If
                                End If
                            Loop

                            ' Within each list, rows keep the query's final order: ascending time
                            ' for history queries, smallest SepMins first for adjacent-day ones.
                            Return result
                        End Using
                    Catch ex As Exception
                        ' The error is reported with the id that matches the history type;
                        ' adjacent-day types fall to Case Else and report MediaId.
                        Select Case params.HistoryType
                            Case HistoryTypeEnum.ItemTitleHistory
                                ___BRDebug.ReportError($"reading the Nearest Plays For ItemTitle {params.ItemTitleId}", ex, silentMode)
                            Case HistoryTypeEnum.AlbumHistory
                                ___BRDebug.ReportError($"reading the Nearest Plays For Album {params.AlbumId}", ex, silentMode)
                            Case HistoryTypeEnum.ArtistHistory
                                ___BRDebug.ReportError($"reading the Nearest Plays For Artist {params.ArtistId}", ex, silentMode)
                            Case Else
                                ___BRDebug.ReportError($"reading the Nearest Plays For Media Id {params.MediaId}", ex, silentMode)
                        End Select
                        ' Callers receive Nothing for a failed query, not an empty result.
                        Return Nothing
                    End Try
                End Using
            End Using
        Catch ex As Exception
            ' Covers failures opening the connection, getting the playout log or building the
            ' command.
            Select Case params.HistoryType
                Case HistoryTypeEnum.ItemTitleHistory
                    ___BRDebug.ReportError($"getting a connection To the database To read the {params.HistoryType} Nearest Plays For {params.ItemTitleId}", ex, silentMode)
                Case HistoryTypeEnum.AlbumHistory
                    ___BRDebug.ReportError($"getting a connection To the database To read the {params.HistoryType} Nearest Plays For {params.AlbumId}", ex, silentMode)
                Case HistoryTypeEnum.ArtistHistory
                    ___BRDebug.ReportError($"getting a connection To the database To read the {params.HistoryType} Nearest Plays For {params.ArtistId}", ex, silentMode)
                Case Else
                    ___BRDebug.ReportError($"getting a connection To the database To read the {params.HistoryType} Nearest Plays For {params.MediaId}", ex, silentMode)
            End Select
            Return Nothing
        End Try

    End Function

#End Region

End Class
End Namespace
