Imports System.Data.SqlClient
Imports GaldeLio.MyriadCore5.Connections
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore5.Company
Imports GaldeLio.MyriadDatabaseCore5.Exceptions
Imports GaldeLio.MyriadDatabaseCore5.Media
Imports GaldeLio.MyriadDatabaseCore5.Mercury
Imports GaldeLio.MyriadDatabaseCore5.OBC
Imports GaldeLio.MyriadDatabaseCore5.Security
Imports GaldeLio.MyriadDatabaseCore5.Directory
Imports GaldeLio.MyriadDatabaseCore5.Logging
Imports GaldeLio.MyriadDatabaseCore5.Schedule
Imports GaldeLio.MyriadDatabaseCore5.Scheduler
Imports GaldeLio.Common5.Logging
Imports BARCore = GaldeLio.Common5

Namespace Schedule

    Partial Public Class Storage


        ''' <summary>
        ''' Deletes a Station Rule object from the database.
        ''' Not well tested as yet.
        ''' Does NOT delete from SchedulerCommonEvent etc.!
        ''' </summary>
        ''' <param name="rulesReference">The ID of the station rules tobe deleted</param>
        ''' <returns>a boolean result indicating success or failure</returns>
        Public Async Function DeleteStationRulesAsync(rulesReference As Integer) As Task(Of BooleanResult)
            ___BRDebug.EnterMethod2(DebugMode.Normal, $"rulesReference: {rulesReference}")

            ' Check we actually can do a database operation
            If Me._MyriadDatabase Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.Normal, "No database object")
                Return New BooleanResult(False, "No database object")
            End If

            '
            ' Delete the Station Rules from the table in the database
            '
            Try
                Using conn = Me._MyriadDatabase.GetNewDbConnection(False)
                    Using sqlCmd = New SqlCommand("DELETE FROM  [StationRules] WHERE [RulesReference]=@RulesReference", conn)
                        sqlCmd.Parameters.Add("@RulesReference", SqlDbType.Int).Value = rulesReference
                        Try
                            Dim numRowsAffected = Await BARCore.DatabaseFn.ExecuteNonQueryRetryAsync(sqlCmd, 5, 250)

                            ' Clocks are moved only when a rules row was actually deleted. A
                            ' reference that matches no row leaves clocks untouched and returns
                            ' False without an exception.
                            If numRowsAffected <> 0 Then
                                ' Allow the rules to be deleted even if the set of CommonEvents they pointed to have been removed.
                                ' Move any clocks that point to this rule to use the Station Default rule instead
                                Try
                                    ' StationRulesReference 0 is the station default rule that the
                                    ' clocks fall back to.
                                    Using sqlCmd2 = New SqlCommand("UPDATE Clocks SET StationRulesReference=0 WHERE  StationRulesReference=@RulesReference", conn)
                                        sqlCmd2.Parameters.Add("@RulesReference", SqlDbType.Int).Value = rulesReference
                                        ' This runs as a separate command after the delete. If it
                                        ' fails, the StationRules row is already gone and the
                                        ' failure result is still returned.
                                        Await BARCore.DatabaseFn.ExecuteNonQueryRetryAsync(sqlCmd2, 5, 250)
                                    End Using
                                Catch ex As Exception
                                    Dim ret1 = New BooleanResult(False, ex)
                                    ret1.FailMessage = ___BRDebug.ReportError("updating clocks to use the default Station Rules", ex, True)
                                    ___BRDebug.ExitMethod2(DebugMode.Normal, "")
                                    Return ret1
                                End Try
                            End If

                            Return New BooleanResult(numRowsAffected > 0)
                        Catch ex As Exception
                            Dim ret = New BooleanResult(False, ex)
                            ret.FailMessage = ___BRDebug.ReportError($"deleting the StationRules ({rulesReference}) from the database", ex, True)
                            ___BRDebug.ExitMethod2(DebugMode.Normal, "Failed to write (with exception)")
                            Return ret
                        End Try
                    End Using
                End Using
            Catch ex As Exception
                'did not create connection
                Dim ret = New BooleanResult(False, ex)
                ' Only connection failures reach here, because errors from the delete and the
                ' clock update are caught inside.
                ret.FailMessage = ___BRDebug.ReportError($"getting a connection to the database to delete StationRules ({rulesReference}) from the database", ex, True)
                ___BRDebug.ExitMethod2(DebugMode.Normal, "Failed to connect (with exception)")
                Return ret
            End Try
        End Function


        Public Enum ReadDeckItemsOrderEnum
            ItemTitle
            Position
        End Enum

        ''' <summary>
        ''' Reads all Media Deck Items defined within a given Media Deck from the database
        ''' </summary>
        ''' <returns>An ObjectResult containing the list of deck items</returns>
        Public Async Function ReadDeckItemsAsync(stationId As Integer,
                                                 itemType As MyriadMediaEngineCore5.MediaItemTypes,
                                                 categoryNumber As Integer,
                                                 order As ReadDeckItemsOrderEnum) As Task(Of ObjectResult(Of List(Of MediaDeckItemExtended)))
            ___BRDebug.EnterMethod2(DebugMode.Normal, "")

            ' Check we actually can do a database operation
            If Me._MyriadDatabase Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.Normal, "No DB Object")
                Return New ObjectResult(Of List(Of MediaDeckItemExtended)) With {.FailMessage = "No database object"}
            End If

            '
            ' Read the deck items from the database
            '
            Try
                Using conn = Await Me._MyriadDatabase.GetNewDbConnectionAsync(False)
                    Dim qry As String
                    ' The artist subquery joins names in ArtistIndex order as ", A, B". SUBSTRING
                    ' from character 3 drops the leading comma and space, giving "A, B", and stops after
                    ' 10000 characters. With no artists it yields NULL, read below as "".
                    qry = "SELECT        MediaDeck.MediaId, MediaDeck.CategoryIndex, MediaDeck.CategoryNumber, MediaDeck.Position, MediaDeck.CurTimesTested, MediaDeck.AvgTimesTestedBeforeSchedule, MediaDeck.NumTimesInAverage, 
                         ItemTitles.ItemTitle, SUBSTRING((SELECT ', '+Artists.ArtistName as [text()]
                                                    FROM MediaArtists INNER JOIN 
                                                         Artists ON MediaArtists.ArtistId = Artists.ArtistId 
                                                    WHERE MediaId = MediaDeck.MediaId 
                                                    ORDER BY ArtistIndex 
                                                    FOR XML PATH('')
                                                  ),3,10000) AS ItemSubTitle, Media.ExtroStart
FROM            MediaDeck INNER JOIN
                         Media ON MediaDeck.MediaId = Media.MediaId LEFT JOIN
                         ItemTitles ON Media.ItemTitleId = ItemTitles.ItemTitleId 

WHERE        (MediaDeck.StationId = @StationId) AND (MediaDeck.ItemType = @itemType) AND (MediaDeck.CategoryNumber = @categoryNumber)"

                    ' Only the two enum values add an ORDER BY. Any other value leaves the row
                    ' order unspecified.
                    Select Case order
                        Case ReadDeckItemsOrderEnum.ItemTitle
                            ' Deck items whose title is missing come back through the LEFT JOIN
                            ' with a NULL title, and these sort first.
                            qry = qry + " ORDER by ItemTitles.ItemTitle"
                        Case ReadDeckItemsOrderEnum.Position
                            qry = qry + " ORDER by Position"
                    End Select


                    Dim items As New List(Of MediaDeckItemExtended) ' make a list

                    Using sqlCmd = New SqlCommand(qry, conn)
                        sqlCmd.Parameters.AddWithValue("@stationid", stationId)
                        ' The media item type is compared as its integer value.
                        sqlCmd.Parameters.AddWithValue("@itemType", CInt(itemType))
                        sqlCmd.Parameters.AddWithValue("@categoryNumber", categoryNumber)

                        Using rdr = Await BARCore.DatabaseFn.ExecuteReaderRetryAsync(sqlCmd, 5, 250)

                            While Await rdr.ReadAsync()
                                Dim item = New MediaDeckItemExtended
                                item.ItemTitle = BARCore.DatabaseFn.SafeItem(rdr, "ItemTitle", "")
                                Dim st = BARCore.DatabaseFn.SafeItem(rdr, "ItemSubTitle", "")
                                ' FOR XML PATH turns characters such as & < > in artist names into
                                ' entities like &amp;. Every entity starts with &, so decoding
                                ' only when one is present leaves plain names untouched.
                                If Not String.IsNullOrWhiteSpace(st) AndAlso st.IndexOf("&") >= 0 Then
                                    st = Net.WebUtility.HtmlDecode(st)
                                End If
                                item.ItemSubTitle = st
                                ' ExtroStart is held as seconds, so 12.5 becomes 00:00:12.5. A
                                ' NULL value becomes zero.
                                item.ExtroStart = TimeSpan.FromSeconds(BARCore.DatabaseFn.SafeItem(Of Double)(rdr, "ExtroStart", 0))
                                ' StationId and ItemType come from the arguments rather than the
                                ' row. The WHERE clause guarantees they match.
                                item.StationId = stationId
                                item.ItemType = itemType
                                FillMediaDeckItemFromReader(rdr, item)
                                items.Add(item)
                            End While
                        End Using
                    End Using

                    ___BRDebug.ExitMethod2(DebugMode.Normal, "Returning " & items.Count)
                    ' No matching deck items gives an empty list, which is still a success.
                    Return New ObjectResult(Of List(Of MediaDeckItemExtended))(items)
                End Using
            Catch ex As Exception
                ' Failures while querying or reading rows also end here, not only connection
                ' failures, and return no items.
                Dim ret As String = ___BRDebug.ReportError("opening a connection to the database to read the Scheduling Decks", ex, True)
                ___BRDebug.ExitMethod2(DebugMode.Normal, "")
                Return New ObjectResult(Of List(Of MediaDeckItemExtended))(ret, ex)
            End Try
        End Function

    End Class

End Namespace
