' Reads, reshuffles and rewrites the order of scheduling deck entries in the MediaDeck table, and
' writes per-item scheduling statistics back to it. ShuffleDeckItemsAsync loads the media IDs of
' one deck (station, item type and category), randomises their order and assigns evenly spaced
' positions. It then passes the pairs to UpdateDeckPositionsInternalAsync on the same open
' connection. That helper and WriteDeckItemSchedulingChangesAsync each reuse one parameterised
' UPDATE command per item inside a single transaction, so a batch is either saved whole or rolled
' back. The public methods report failures through the debug helper, honouring the caller's
' silent-mode flag, and signal them by return value rather than by throwing.
Imports System.ComponentModel
Imports System.Data.SqlClient

Imports GaldeLio.Common5.DatabaseUtilities
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.ScheduleDefinitions
Imports GaldeLio.MyriadDatabaseCore5.Media
Imports System.Transactions
Imports write = GaldeLio.Common5.DatabaseUtilities.WriteFunctions
Imports RF = GaldeLio.Common5.DatabaseUtilities.ReadFunctions
Imports GaldeLio.Common5

Namespace Schedule
    Partial Public Class Storage
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Returns the new (media ID, position) pairs in deck order. Nothing means there is no
        ''' database object, or something threw while connecting, reading or starting the
        ''' transaction. An empty list means the deck had no entries or the position write was
        ''' rolled back.
        ''' </summary>
        Public Async Function ShuffleDeckItemsAsync(ByVal stationId As Integer, ByVal itemType As MediaItemTypes, ByVal categoryNumber As Integer, ByVal silentMode As Boolean) As Task(Of List(Of Tuple(Of Integer, Integer)))
            ___BRDebug.EnterMethod2(DebugMode.Normal, "", "ShuffleDeckItemsAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Schedule\Storage.vb", 4049)
            If _MyriadDatabase Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.Normal, "No DB Object", "ShuffleDeckItemsAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Schedule\Storage.vb", 4052)
                Return Nothing
            End If

            Try
                Using cn As SqlConnection = Await _MyriadDatabase.GetNewDbConnectionAsync(False)
                    Dim SQL As String = "SELECT [MediaID] FROM [MediaDeck] WHERE StationId=@stationId AND ItemType=@itemType AND CategoryNumber=@categoryNumber"
                    Dim mediaIds As New List(Of Integer)

                    Using ca As New SqlCommand(SQL, cn)
                        ca.Parameters.AddWithValue("@stationid", stationId)
                        ca.Parameters.AddWithValue("@itemType", CInt(itemType))
                        ca.Parameters.AddWithValue("@categoryNumber", categoryNumber)
                        ' This block closes the reader before the update transaction starts on the
                        ' same connection. SqlClient refuses a new command while a reader is still
                        ' open on that connection unless multiple active result sets are enabled.
                        Using dr As SqlDataReader = Await ca.ExecuteReaderRetryAsync(5, 250)
                            While Await dr.ReadAsync
                                mediaIds.Add(CInt(dr("MediaId")))
                            End While
                        End Using
                    End Using


                    ' Shuffle the list
                    Dim results As List(Of Tuple(Of Integer, Integer)) = New List(Of Tuple(Of Integer, Integer))
                    ' An empty deck skips the shuffle and the write, so an empty list comes back
                    ' without a second trip to the database.
                    If mediaIds.Count > 0 Then
                        RandomizeList(mediaIds)

                        ' Now write the media items back out to the database with their new positions.
                        Dim pos As Integer = DECK_ITEM_SPACING
                        For Each i In mediaIds
                            results.Add(New Tuple(Of Integer, Integer)(i, pos))
                            pos += DECK_ITEM_SPACING
                        Next

                        ' On a failed write the list is cleared, so the caller never receives
                        ' positions that were not saved. The helper has already reported the
                        ' error.
                        If Not Await UpdateDeckPositionsInternalAsync(cn, stationId, itemType, categoryNumber, results, silentMode) Then
                            results.Clear()
                        End If

                    End If
                    ___BRDebug.ExitMethod2(DebugMode.Normal, "updated " & mediaIds.Count, "ShuffleDeckItemsAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Schedule\Storage.vb", 4092)
                    Return results
                End Using
            Catch ex As Exception
                ' This catch also covers BeginTransaction inside the helper, which is not wrapped
                ' there.
                ___BRDebug.ReportError("opening a connection to the database to shuffle the Scheduling Decks", ex, silentMode)
                ___BRDebug.ExitMethod2(DebugMode.Normal, "", "ShuffleDeckItemsAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Schedule\Storage.vb", 4099)
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Applies each (media ID, position) pair to one deck in a single transaction on the
        ''' caller's open connection. It returns True only if every update and the commit succeed.
        ''' The first failing update rolls back and ends the loop, so no partial reordering is kept.
        ''' An empty list commits an empty transaction and returns True.
        ''' </summary>
        Private Async Function UpdateDeckPositionsInternalAsync(cn As SqlConnection,
                                                          stationId As Integer,
                                                          itemType As MediaItemTypes,
                                                          categoryNumber As Integer,
                                                          items As List(Of Tuple(Of Integer, Integer)),
                                                          silentMode As Boolean) As Task(Of Boolean)
            Using tx As SqlTransaction = cn.BeginTransaction
                ' The command is built once, and only the per-item parameters change inside the
                ' loop. Station, type and category stay fixed because every pair belongs to the
                ' same deck.
                Dim ca As New SqlCommand("UPDATE [MediaDeck] SET Position=@position WHERE StationId=@stationId AND ItemType=@itemType AND CategoryNumber=@categoryNumber AND MediaId=@mediaId", cn, tx)
                ca.Parameters.AddWithValue("@stationid", stationId)
                ca.Parameters.AddWithValue("@itemType", CInt(itemType))
                ca.Parameters.AddWithValue("@categoryNumber", categoryNumber)

                ' These two are declared by type only and get their values on each pass of the
                ' loop.
                ca.Parameters.Add("@mediaid", SqlDbType.Int)
                ca.Parameters.Add("@position", SqlDbType.Int)

                For Each i In items
                    ca.Parameters("@mediaId").Value = i.Item1
                    ca.Parameters("@position").Value = i.Item2
                    Try
                        Await ca.ExecuteNonQueryRetryAsync(5, 250)
                    Catch ex As Exception
                        ' Rollback is wrapped so that any error it raises is dropped and the
                        ' original update error is the one reported.
                        Try
                            tx.Rollback()
                        Catch
                        End Try
                        ___BRDebug.ReportError("shuffling the deck", ex, silentMode)
                        ' Returning here leaves the Using block, which disposes the transaction.
                        Return False
                    End Try
                Next

                ' A commit failure is reported with its own message and also yields False.
                Try
                    tx.Commit()
                    Return True
                Catch ex As Exception
                    ___BRDebug.ReportError("saving the changes to the Deck order", ex, silentMode)
                    Return False
                End Try

            End Using

        End Function

        ''' <summary>
        ''' Writes position and test-count statistics for a batch of deck items. Each item supplies
        ''' its own station, type and category, so one batch may span several decks, yet all rows go
        ''' into one transaction. Nothing yields False, while an empty list yields True because
        ''' there is nothing to write.
        ''' </summary>
        Public Async Function WriteDeckItemSchedulingChangesAsync(ByVal items As List(Of MediaDeckItem), ByVal silentMode As Boolean) As Task(Of Boolean)
            ___BRDebug.EnterMethod2(DebugMode.Normal, "", "WriteDeckItemSchedulingChangesAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Schedule\Storage.vb", 4157)
            If _MyriadDatabase Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.Normal, "No DB Object", "WriteDeckItemSchedulingChangesAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Schedule\Storage.vb", 4160)
                Return False
            End If
            If items Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.Normal, "No items specified", "WriteDeckItemSchedulingChangesAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Schedule\Storage.vb", 4165)
                Return False
            End If
            If items.Count = 0 Then
                ___BRDebug.ExitMethod2(DebugMode.Normal, "No items to write", "WriteDeckItemSchedulingChangesAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Schedule\Storage.vb", 4170)
                Return True
            End If

            Try
                Using cn As SqlConnection = Await _MyriadDatabase.GetNewDbConnectionAsync(False)
                    Using tx As SqlTransaction = cn.BeginTransaction

                        Dim ca As New SqlCommand("UPDATE [MediaDeck]
        SET [Position] = @Position
            ,[CurTimesTested] = @CurTimesTested
            ,[AvgTimesTestedBeforeSchedule] = @AvgTimesTestedBeforeSchedule
            ,[NumTimesInAverage] = @NumTimesInAverage
WHERE StationId=@stationId AND ItemType=@itemType AND CategoryNumber=@categoryNumber AND MediaId=@mediaId", cn, tx)

                        ' All key parameters are declared without values because, unlike in the
                        ' shuffle helper, each item may belong to a different deck and sets them
                        ' itself.
                        ca.Parameters.Add("@stationid", SqlDbType.Int)
                        ca.Parameters.Add("@itemType", SqlDbType.Int)
                        ca.Parameters.Add("@categoryNumber", SqlDbType.Int)
                        ca.Parameters.Add("@mediaid", SqlDbType.Int)
                        ca.Parameters.Add("@position", SqlDbType.Int)
                        ca.Parameters.Add("@CurTimesTested", SqlDbType.Int)
                        ca.Parameters.Add("@AvgTimesTestedBeforeSchedule", SqlDbType.Int)
                        ca.Parameters.Add("@NumTimesInAverage", SqlDbType.Int)

                        For Each i In items
                            ca.Parameters("@stationid").Value = i.StationId
                            ' The enum is sent as its integer value, matching how the shuffle path
                            ' filters on ItemType.
                            ca.Parameters("@itemType").Value = CInt(i.ItemType)
                            ca.Parameters("@categoryNumber").Value = i.CategoryNumber
                            ca.Parameters("@mediaId").Value = i.MediaId
                            ca.Parameters("@position").Value = i.Position
                            ca.Parameters("@CurTimesTested").Value = i.CurTimesTested
                            ca.Parameters("@AvgTimesTestedBeforeSchedule").Value = i.AvgTimesTestedBeforeSchedule
                            ca.Parameters("@NumTimesInAverage").Value = i.NumTimesInAverage

                            ' Any failing item rolls back every earlier item in the batch, so the
                            ' decks are left exactly as they were before the call.
                            Try
                                Await ca.ExecuteNonQueryRetryAsync(5, 250)
                            Catch ex As Exception
                                Try
                                    tx.Rollback()
                                Catch
                                End Try

                                ___BRDebug.ReportError("writing deck item changes to the category  deck", ex, silentMode)
                                Return False
                            End Try
                        Next

                        ' Only reaching the commit means every item was written. A failure here is
                        ' reported separately and returns False.
                        Try
                            tx.Commit()
                            ___BRDebug.ExitMethod2(DebugMode.Normal, "result: true", "WriteDeckItemSchedulingChangesAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Schedule\Storage.vb", 4235)
                            Return True
                        Catch ex As Exception
                            ___BRDebug.ReportError("saving the changes to the category deck", ex, silentMode)
                            ___BRDebug.ExitMethod2(DebugMode.Normal, "Failed", "WriteDeckItemSchedulingChangesAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Schedule\Storage.vb", 4240)
                            Return False
                        End Try

                    End Using
                End Using
            Catch ex As Exception
                ' This catch is reached for failures in opening the connection or beginning the
                ' transaction. Per-item and commit errors are handled and returned above.
                ___BRDebug.ReportError("opening a connection to the database to write the changes to the decks", ex, silentMode)
                ___BRDebug.ExitMethod2(DebugMode.Normal, "", "WriteDeckItemSchedulingChangesAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Schedule\Storage.vb", 4250)
                Return False
            End Try
        End Function

    End Class

End Namespace
