' Gathers media library statistics from the database over one connection obtained from
' MyriadDatabase for each call: a count and total length of active items, and optionally both
' figures again broken down by item type. Every query treats an item as active when ItemStatus is
' NULL or 0. Each query sits in its own Try block, so the first failing query ends the call with
' an error result and throws away whatever was already gathered.
Imports System.ComponentModel
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadMediaEngineCore5
Imports Newtonsoft.Json

Partial Public Class MyriadMedia
    Implements IMedia, INotifyPropertyChanged

    ''' <summary>
    ''' fullDetails decides whether the per-type breakdown is filled. The result wraps either the
    ''' finished statistics or an error string together with its exception.
    ''' </summary>
    Public Async Function ReadMediaStatisticsAsync(fullDetails As Boolean) As Task(Of ObjectResult(Of MediaStatistics))
        Try
            Using dbConnection = Await MyriadDatabase.GetNewDbConnectionAsync(False)
                Dim statistics = New MediaStatistics
                Try
                    Using dbCommand = New SqlClient.SqlCommand("SELECT count([MediaId]) FROM [Media]" _
                                    & " WHERE (ItemStatus is NULL or ItemStatus=0) ", dbConnection)
                        ' COUNT over no rows gives 0 rather than NULL, so an empty table yields a
                        ' TotalItemCount of 0.
                        statistics.TotalItemCount = CInt(Await dbCommand.ExecuteScalarAsync)
                    End Using
                Catch ex As Exception
                    Dim exceptionString = ___BRDebug.ReportError("reading basic database media Item statistics", ex, True)
                    Return New ObjectResult(Of MediaStatistics)(exceptionString, ex)
                End Try
                Try
                    Using dbCommand = New SqlClient.SqlCommand("SELECT round(sum([Media].[Length]),0) FROM [Media] " _
                        & " WHERE [Media].[Length]>0 AND (ItemStatus is NULL or ItemStatus=0) ", dbConnection)
                        Dim result = Await dbCommand.ExecuteScalarAsync
                        ' SUM over no matching rows returns DBNull, which is turned into 0 here so
                        ' CDbl gets a number; for example, lengths 120.4 and 59.7 sum to 180.1,
                        ' round to 180 and become three minutes.
                        Dim total = If(IsDBNull(result), 0, result)
                        statistics.TotalDuration = TimeSpan.FromSeconds(CDbl(total))
                    End Using
                Catch ex As Exception
                    Dim exceptionString = ___BRDebug.ReportError("reading basic database media Item statistics", ex, True)
                    Return New ObjectResult(Of MediaStatistics)(exceptionString, ex)
                End Try
                If fullDetails = True Then
                    ' Both grouped queries below share this dictionary, keyed by type, so the
                    ' count and the duration of the same type end up on one MediaStatisticsItem.
                    statistics.ItemTypes = New Dictionary(Of MediaItemTypes, MediaStatisticsItem)
                    Try
                        Using dbCommand = New SqlClient.SqlCommand(
                        "SELECT ItemType,count([MediaId]) as [Count] " _
                        & " FROM [Media] WHERE (ItemStatus is NULL or ItemStatus=0) " _
                        & " Group By ([ItemType])", dbConnection)
                            Using dbReader = Await dbCommand.ExecuteReaderAsync
                                Do While Await dbReader.ReadAsync
                                    ' -1 is the fallback when no usable type is read, and the
                                    ' check below skips such rows so they never become a key.
                                    Dim itemType = SafeItem(Of MediaItemTypes)(dbReader, "ItemType", -1)
                                    If itemType >= 0 Then
                                        Dim statItem As MediaStatisticsItem = Nothing
                                        ' Either query may be the first to see a type, so each one
                                        ' creates the entry when it is missing instead of assuming
                                        ' the other did.
                                        If Not statistics.ItemTypes.TryGetValue(itemType, statItem) Then
                                            statItem = New MediaStatisticsItem With {.ItemType = itemType}
                                            statistics.ItemTypes.Add(itemType, statItem)
                                        End If
                                        statItem.Count = SafeItem(dbReader, "Count", 0)
                                    End If
                                Loop
                            End Using
                        End Using
                    Catch ex As Exception
                        Dim exceptionString = ___BRDebug.ReportError("reading basic database mediaItem ItemType statistics", ex, True)
                        Return New ObjectResult(Of MediaStatistics)(exceptionString, ex)
                    End Try
                    ' This query keeps only items with Length above 0, so a type whose items all
                    ' have zero length gets no row here and keeps the default TotalDuration of its
                    ' entry.
                    Try
                        Using dbCommand = New SqlClient.SqlCommand(
                        "SELECT ItemType,round(sum([Media].[Length]),0) as [TotalDuration]" _
                        & " FROM [Media] WHERE [Media].[Length]>0 " _
                        & " AND (ItemStatus is NULL or ItemStatus=0) " _
                        & " Group By ([ItemType])", dbConnection)
                            Using dbReader = Await dbCommand.ExecuteReaderAsync
                                Do While Await dbReader.ReadAsync
                                    Dim itemType = SafeItem(Of MediaItemTypes)(dbReader, "ItemType", -1)
                                    If itemType >= 0 Then
                                        Dim statItem As MediaStatisticsItem = Nothing
                                        If Not statistics.ItemTypes.TryGetValue(itemType, statItem) Then
                                            statItem = New MediaStatisticsItem With {
                                                .ItemType = itemType
                                                }
                                            statistics.ItemTypes.Add(itemType, statItem)
                                        End If
                                        ' A NULL rounded sum falls back to 0 seconds through the
                                        ' SafeItem default.
                                        statItem.TotalDuration = TimeSpan.FromSeconds(SafeItem(dbReader, "TotalDuration", 0))
                                    End If
                                Loop
                            End Using
                        End Using
                    Catch ex As Exception
                        Dim exceptionString = ___BRDebug.ReportError("reading basic database mediaItem ItemType statistics", ex, True)
                        Return New ObjectResult(Of MediaStatistics)(exceptionString, ex)
                    End Try
                End If
                ' Success is returned only after every requested query has finished without an
                ' exception.
                Return New ObjectResult(Of MediaStatistics)(statistics)
            End Using
        Catch ex As Exception
            ' Catches failures in opening the connection and in anything outside the inner Try
            ' blocks, such as constructing MediaStatistics.
            Dim exceptionString = ___BRDebug.ReportError("opening the database to gather database statistics", ex, True)
            Return New ObjectResult(Of MediaStatistics)(exceptionString, ex)
        End Try
    End Function

End Class
