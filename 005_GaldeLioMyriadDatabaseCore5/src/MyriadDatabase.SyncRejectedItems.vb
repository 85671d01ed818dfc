' Deletes rows from the ScheduledRejectedItems table for a station, comparing its LogSequenceBase
' column against sequence bases that LogItemSequence derives from dates. PurgeRejectedItemsAsync
' removes everything before a cutoff a given number of days back, in repeated capped batches, and
' can report progress against a prior count. RemoveRejectedItemsAsync removes an inclusive date
' range in one statement, optionally limited to one item type. Both open their own connection, run
' deletes through DatabaseFn.ExecuteNonQueryRetryAsync with the arguments 5 and 10, and report
' failures through ReportError. The two sync-check overrides complete after an await and do no
' database work.
Imports System.Data.SqlClient
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Logging
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadMediaEngineCore5

Partial Public Class MyriadDatabase
    Inherits MyriadDatabaseBase


#Region "SyncItems"

    ''' <summary>
    ''' Check which media items are not correct against the server
    ''' </summary>
    ''' <param name="items">An array of <see cref="SyncMediaItemsStruct">items</see> to check</param>
    ''' <param name="checkType">What to check the item against</param>
    Public Overrides Async Function CheckMediaItemsSyncedAsync(items As List(Of SyncMediaItemsStruct), checkType As CheckItemsSyncTypeEnum) As Task(Of Boolean)

        ' Yields once, then reports success without examining the items or the check type.
        Await Task.Yield()

        Return True 'i.e. success

    End Function

    ''' <summary>
    ''' Check the last modified date of mediaItemFile
    ''' </summary>
    ''' <param name="mediaId">The id of the item to update</param>
    Public Overrides Async Function CheckMediaItemFileLastModifiedDateAsync(mediaId As Integer) As Task

        ' Completes after a one-millisecond delay and does nothing with the media id.
        Await Task.Delay(1)

    End Function

    Friend Async Function PurgeRejectedItemsAsync(stationId As Integer, removeAfterDays As Integer, progress As ProgressItem) As Task(Of BooleanResult)

        Debug.EnterMethod()

        ' A zero or negative day count disables purging; it returns a False result without raising
        ' or reporting an error.
        If removeAfterDays <= 0 Then
            Debug.ExitMethod(DebugMode.Normal, "Tested items days<=0")
            Return New BooleanResult(False) 'Not required to purge tested items from the database
        End If

        'Work out the startsequence base
        Dim sequenceBase As Integer
        Dim dateTime As Date = Date.Now

        ' Dropping the time part makes the cutoff fall at midnight, so running at 15:30 with
        ' removeAfterDays = 7 gives a cutoff of midnight seven days earlier, and repeated runs on
        ' the same day use the same cutoff.
        dateTime = dateTime.Date 'This should making the time 00:00

        sequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(dateTime.Subtract(TimeSpan.FromDays(removeAfterDays)))

        Try

            Using conn As SqlConnection = Await GetNewDbConnectionAsync(False)

                'Count the number of items to be removed
                Dim numberOfItems As Integer = 0

                ' The count is only needed to scale progress, so it is skipped when no progress
                ' item is supplied.
                If progress IsNot Nothing Then

                    Using countCmd = New SqlCommand("SELECT COUNT (Reference) FROM [ScheduledRejectedItems] " &
                                                     " WHERE StationId=@StationId" &
                                                     " AND LogSequenceBase<@UpToSequenceBase", conn)

                        countCmd.Parameters.AddWithValue("@stationid", stationId)
                        countCmd.Parameters.AddWithValue("@UpToSequenceBase", sequenceBase)

                        Try

                            ' If the count fails, numberOfItems stays 0 and the purge still goes
                            ' ahead.
                            Dim r = Await countCmd.ExecuteScalarAsync

                            numberOfItems = CInt(r)

                        Catch ex As Exception
                            'Do nothing
                        End Try

                    End Using

                End If

                Dim msg As String

                ' Each execution removes at most 50000 rows, keeping each individual delete
                ' bounded; the loop below repeats it until nothing is left.
                msg = "DELETE TOP (50000) FROM [ScheduledRejectedItems] " &
                            " WHERE StationId=@StationId" &
                            " AND LogSequenceBase<@UpToSequenceBase  "

                Using removeFewCmd = New SqlCommand(msg, conn)

                    removeFewCmd.Parameters.Add("@StationId", SqlDbType.Int).Value = stationId
                    removeFewCmd.Parameters.Add("@UpToSequenceBase", SqlDbType.Int).Value = sequenceBase

                    Try

                        Dim deleteCount As Integer = 0
                        Dim itemsRemoved As Integer = 0

                        ' With 120000 matching rows the command runs four times, removing 50000,
                        ' 50000, 20000 and then 0, and the zero ends the loop.
                        Do

                            itemsRemoved = Await DatabaseFn.ExecuteNonQueryRetryAsync(removeFewCmd, 5, 10)

                            Debug.Append($"Deleted {itemsRemoved} tested items")

                            deleteCount += itemsRemoved

                            If progress IsNot Nothing Then
                                ' Adding 1 to the count avoids dividing by zero when the count is
                                ' 0 or failed; with 100 items, deleting all of them gives about 99
                                ' rather than 100.
                                progress.Progress = 100 * (deleteCount / (numberOfItems + 1))
                            End If

                        Loop Until itemsRemoved <= 0

                        ' Success is set when nothing was expected or at least one row was
                        ' deleted, so a count that found rows but deleted none leaves Success
                        ' unset.
                        If progress IsNot Nothing AndAlso (numberOfItems = 0 Or deleteCount > 0) Then
                            progress.Success = ProgressItem.SuccessEnum.Success
                        End If

                        Debug.ExitMethod(DebugMode.Maximum)
                        Return New BooleanResult(True)

                    Catch ex As SqlException
                        Dim err = New BooleanResult(False, ex)
                        err.FailMessage = ReportError("removing old tested ite details from the database", ex, True)
                        Debug.ExitMethod(DebugMode.Maximum, "failed")
                        Return err
                    End Try

                End Using
            End Using

        Catch ex As Exception
            Dim err = New BooleanResult(False, ex)
            err.FailMessage = ReportError("opening a connection to the database to remove old tested items from the database", ex, True)
            Debug.ExitMethod(DebugMode.Maximum, "Failed")
            Return err
        End Try

    End Function

    ''' <summary>
    ''' Remove rejected items from the database
    ''' </summary>
    ''' <param name="stationId">The station associated with the items</param>
    Public Async Function RemoveRejectedItemsAsync(stationId As Integer,
                                                   startDateUtc As Date, endDateUtc As Date, itemType As MyriadItemTypes?, silentmode As Boolean) As Task(Of Boolean)

        Debug.EnterMethod()

        'Work out the startsequence base
        Dim startSequence As Integer = LogItemSequence.GetSequenceBaseFromUtcDateTime(startDateUtc)
        ' Both ends of the range are included, so rows at exactly the start or end sequence base
        ' are deleted.
        Dim endSequence As Integer = LogItemSequence.GetSequenceBaseFromUtcDateTime(endDateUtc)

        Try

            Using conn As SqlConnection = Await GetNewDbConnectionAsync(False)

                Dim msg = "DELETE FROM [ScheduledRejectedItems] " &
                          " WHERE StationId=@StationId" &
                          " AND LogSequenceBase>=@startSequence" &
                          " AND LogSequenceBase<=@endSequence  "

                ' The filter text and the @ItemType parameter added below must stay paired, or the
                ' command would reference an undefined parameter.
                If itemType IsNot Nothing Then
                    msg = msg & " AND ItemType=@ItemType"
                End If

                Using removeCmd = New SqlCommand(msg, conn)

                    removeCmd.Parameters.Add("@StationId", SqlDbType.Int).Value = stationId
                    removeCmd.Parameters.Add("@startSequence", SqlDbType.Int).Value = startSequence
                    removeCmd.Parameters.Add("@endSequence", SqlDbType.Int).Value = endSequence

                    If itemType IsNot Nothing Then
                        removeCmd.Parameters.Add("@ItemType", SqlDbType.Int).Value = itemType.Value
                    End If

                    Try

                        ' The whole range is removed in a single unbatched statement.
                        Dim ItemsRemoved As Integer = Await DatabaseFn.ExecuteNonQueryRetryAsync(removeCmd, 5, 10)
                        Debug.Append($"Deleted {ItemsRemoved} rejected items")
                        Debug.ExitMethod(DebugMode.Maximum, $"ItemsRemoved: {ItemsRemoved}")
                        Return True

                    Catch ex As SqlException
                        ' silentmode is passed to ReportError, and the caller only sees False.
                        ReportError("removing rejected item details from the database", ex, silentmode)
                        Debug.ExitMethod(DebugMode.Maximum, "failed")
                        Return False
                    End Try

                End Using

            End Using

        Catch ex As Exception
            ' Reached when the connection cannot be opened or a non-SQL exception occurs.
            ReportError("opening a connection to the database to remove rejected items from the database", ex, silentmode)
            Debug.ExitMethod(DebugMode.Maximum, "Failed")
            Return False
        End Try

    End Function


#End Region


End Class
