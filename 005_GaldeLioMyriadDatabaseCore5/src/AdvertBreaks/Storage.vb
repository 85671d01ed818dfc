Imports System.Data.SqlClient
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadMediaEngineCore5
Imports Newtonsoft.Json

Namespace AdvertBreaks
''' <summary>
''' Keeps [AdvertBreaks] in step with the advert breaks of each station's log: every break time
''' of the log's adverts (a placeholder of an unscheduled break counts as an empty break) has one
''' row, whose Settings hold the break's adverts as JSON.
''' </summary>
Public Class Storage

    Private ReadOnly _MyriadDatabase As MyriadDatabase

    ''' <summary>
    ''' The database is kept for every later call; each read and each write opens its own new
    ''' connection from it.
    ''' </summary>
    Public Sub New(database As MyriadDatabase)
        _MyriadDatabase = database
    End Sub

    ''' <summary>
    ''' BreaksWritten counts inserts and updates together. Result keeps Unknown (0) on every early
    ''' return and when an exception is caught.
    ''' </summary>
    Public Class CheckAndUpdateResults
        Public Enum ResultEnum
            ''' <summary>
            ''' The log or the table could not be read or written.
            ''' </summary>
            Unknown = 0
            ''' <summary>
            ''' The table already matched the log.
            ''' </summary>
            Checked = 1
            ''' <summary>
            ''' Rows were added, changed or removed to match the log.
            ''' </summary>
            Updated = 2
        End Enum
        Public Property Result As ResultEnum
        Public Property BreaksWritten As Integer
        Public Property BreaksRemoved As Integer
    End Class

    ''' <summary>
    ''' Compares the stored breaks between the two times (both inclusive) with the log's adverts at
    ''' those times and writes the differences.
    ''' </summary>
    Public Async Function CheckAndUpdateBreaksAsync(stationId As Integer, firstDateUtc As Date, lastDateUtc As Date, progress As ProgressItem) As Task(Of CheckAndUpdateResults)
        EnterMethod2(DebugMode.Normal, $"stationId:{stationId}, firstDateUtc:{firstDateUtc}, lastDateUtc:{lastDateUtc}")
        Dim result As New CheckAndUpdateResults
        Try
            ' With no database the null-conditional also gives Nothing, which is handled the same
            ' way as a station without a log.
            Dim log = _MyriadDatabase?.GetSharedPlayoutLog(stationId, True)
            If log Is Nothing Then
                ExitMethod2(DebugMode.Normal, "no log for the station")
                Return result
            End If
            If progress IsNot Nothing Then progress.Caption = "Reading advert breaks from the log"

            ' The read runs from the start of the first time's hour to the last entry of the last
            ' time's hour, so it can hold adverts outside the window; the query below trims them
            ' to the exact inclusive times.
            Dim adverts = log.ReadItems(MyriadLog.GetSequenceWithHourStartIndex(firstDateUtc), MyriadLog.GetSequenceWithLastIndex(lastDateUtc),
                                        LogItem.AdditionalInfoEnum.None, "ItemType=" & MyriadItemTypes.Advert.ToInvariantString, True)
            If adverts Is Nothing Then
                ExitMethod2(DebugMode.Normal, "log not read")
                Return result
            End If
            ' There is one break per distinct time. Bad items (the unscheduled-break placeholders)
            ' are left out of Items but still create their group, so a time holding only a
            ' placeholder becomes a break with zero items, stored as an empty JSON array.
            Dim logBreaks = (From a In adverts
                             Where a.ReferenceDateTimeUtc >= firstDateUtc AndAlso a.ReferenceDateTimeUtc <= lastDateUtc
                             Group a By a.ReferenceDateTimeUtc Into Group
                             Select New AdvertBreak With {
                                 .StationId = stationId,
                                 .ReferenceDateTimeUtc = ReferenceDateTimeUtc,
                                 .Items = (From i In Group Where i.ItemStatus <> LogItemStatusEnum.Bad
                                           Select New AdvertBreakItem With {.MediaId = i.MediaId, .Title = i.ItemTitle, .Duration = i.EffectiveMainLength}).ToList
                             }).ToList

            ' Without the stored breaks nothing can be compared, so the method stops with Result
            ' still Unknown.
            Dim stored = Await ReadBreaksAsync(stationId, firstDateUtc, lastDateUtc, True)
            If stored?.Result Is Nothing Then
                ExitMethod2(DebugMode.Normal, "breaks not read")
                Return result
            End If
            If progress IsNot Nothing Then progress.Progress = 50

            ' All inserts, updates and deletes share one transaction, so the table changes
            ' together. An exception before Commit disposes the transaction uncommitted, which
            ' rolls it back.
            Using conn = Await _MyriadDatabase.GetNewDbConnectionAsync(False)
                Using transaction = conn.BeginTransaction
                    For Each logBreak In logBreaks
                        ' Stored rows are matched by time alone; ReadBreaksAsync has already
                        ' limited them to this station and window.
                        Dim storedBreak = stored.Result.FirstOrDefault(Function(b) b.ReferenceDateTimeUtc = logBreak.ReferenceDateTimeUtc)
                        ' Skipping unchanged breaks means a run where the table already matches
                        ' writes nothing and ends as Checked.
                        If storedBreak IsNot Nothing AndAlso storedBreak.HasSameItems(logBreak) Then Continue For
                        ' An existing row only needs its Settings replaced, because its station
                        ' and time are what it was matched on.
                        Dim sql = If(storedBreak Is Nothing,
                                     "INSERT INTO [AdvertBreaks] ([StationId],[ReferenceDateUtc],[Settings]) VALUES (@StationId,@ReferenceDateUtc,@Settings)",
                                     "UPDATE [AdvertBreaks] SET [Settings]=@Settings WHERE [Reference]=@Reference")
                        Using cmd As New SqlCommand(sql, conn, transaction)
                            ' Both statements get all four parameters and each uses only its own.
                            ' @Reference is 0 for an insert, where no row exists yet.
                            cmd.Parameters.Add("@StationId", SqlDbType.Int).Value = stationId
                            cmd.Parameters.Add("@ReferenceDateUtc", SqlDbType.DateTime).Value = logBreak.ReferenceDateTimeUtc
                            ' This is the same JSON list that ReadBreaksAsync turns back into
                            ' Items.
                            cmd.Parameters.Add("@Settings", SqlDbType.NVarChar).Value = JsonConvert.SerializeObject(logBreak.Items)
                            cmd.Parameters.Add("@Reference", SqlDbType.Int).Value = If(storedBreak?.Reference, 0)
                            Await DatabaseFn.ExecuteNonQueryRetryAsync(cmd, 5, 250)
                        End Using
                        result.BreaksWritten += 1
                    Next
                    ' A stored row whose time no longer has any advert or placeholder in the log
                    ' window is deleted.
                    For Each storedBreak In stored.Result.Where(Function(b) Not logBreaks.Any(Function(l) l.ReferenceDateTimeUtc = b.ReferenceDateTimeUtc))
                        Using cmd As New SqlCommand("DELETE FROM [AdvertBreaks] WHERE [Reference]=@Reference", conn, transaction)
                            cmd.Parameters.Add("@Reference", SqlDbType.Int).Value = storedBreak.Reference
                            Await DatabaseFn.ExecuteNonQueryRetryAsync(cmd, 5, 250)
                        End Using
                        result.BreaksRemoved += 1
                    Next
                    ' The commit runs only after both loops have finished without an exception.
                    transaction.Commit()
                End Using
            End Using

            ' For example, 2 written and 0 removed gives Updated, while 0 and 0 gives Checked.
            result.Result = If(result.BreaksWritten + result.BreaksRemoved > 0, CheckAndUpdateResults.ResultEnum.Updated, CheckAndUpdateResults.ResultEnum.Checked)
            If progress IsNot Nothing Then
                progress.Progress = 100
                progress.Success = ProgressItem.SuccessEnum.Success
            End If
        Catch ex As Exception
            ' Counts added before the exception stay in the returned result even though nothing
            ' was committed.
            ReportError($"updating the advert breaks of station {stationId}", ex, True)
            If progress IsNot Nothing Then progress.Success = ProgressItem.SuccessEnum.Failure
        End Try
        ExitMethod2(DebugMode.Normal, result.Result.ToString)
        Return result
    End Function

    ''' <summary>
    ''' The stored breaks of a station between the two times (both inclusive), in time order.
    ''' </summary>
    Public Async Function ReadBreaksAsync(stationId As Integer, firstDateUtc As Date, lastDateUtc As Date, silentMode As Boolean) As Task(Of ObjectResult(Of List(Of AdvertBreak)))
        Try
            Using conn = Await _MyriadDatabase.GetNewDbConnectionAsync(False)
                Using cmd As New SqlCommand("SELECT [Reference],[StationId],[ReferenceDateUtc],[Settings] FROM [AdvertBreaks]
WHERE [StationId]=@StationId AND [ReferenceDateUtc]>=@FirstDate AND [ReferenceDateUtc]<=@LastDate ORDER BY [ReferenceDateUtc]", conn)
                    cmd.Parameters.Add("@StationId", SqlDbType.Int).Value = stationId
                    ' Both bounds are inclusive, matching the window CheckAndUpdateBreaksAsync
                    ' filters the log with.
                    cmd.Parameters.Add("@FirstDate", SqlDbType.DateTime).Value = firstDateUtc
                    cmd.Parameters.Add("@LastDate", SqlDbType.DateTime).Value = lastDateUtc
                    Dim breaks As New List(Of AdvertBreak)
                    Using reader = Await DatabaseFn.ExecuteReaderRetryAsync(cmd, 5, 250)
                        Do While Await reader.ReadAsync
                            ' A null Settings column reads as an empty string.
                            Dim settingsText As String = DatabaseFn.SafeItem(reader, "Settings", "")
                            breaks.Add(New AdvertBreak With {
                                .Reference = DatabaseFn.SafeItem(reader, "Reference", 0),
                                .StationId = DatabaseFn.SafeItem(reader, "StationId", 0),
                                .ReferenceDateTimeUtc = DateTime.SpecifyKind(DatabaseFn.SafeItem(reader, "ReferenceDateUtc", Date.MinValue), DateTimeKind.Utc),
                                .Items = If(JsonConvert.DeserializeObject(Of List(Of AdvertBreakItem))(settingsText), New List(Of AdvertBreakItem))
                            })
                        Loop
                    End Using
                    ' The list keeps the query's time order.
                    Return New ObjectResult(Of List(Of AdvertBreak))(breaks)
                End Using
            End Using
        Catch ex As Exception
            ' On failure the result carries the text ReportError returns together with the
            ' exception. silentMode is passed to ReportError with it.
            Return New ObjectResult(Of List(Of AdvertBreak))(ReportError($"reading the advert breaks of station {stationId}", ex, silentMode), ex)
        End Try
    End Function

End Class
End Namespace
