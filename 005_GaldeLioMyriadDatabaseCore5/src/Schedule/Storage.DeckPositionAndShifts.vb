' Reads scheduling deck data for one station: the highest position used in a category's deck (from
' MediaDeck) and the per-day, per-hour shift values of categories (from MediaDeckShifts). Each
' method opens its own connection from _MyriadDatabase and runs a parameterised query through the
' retrying DatabaseFn helpers. Failures are not thrown to callers: they are reported through
' ___BRDebug with the caller's silentMode flag and turned into sentinel results, -1 for the
' position and Nothing for the shift list.
Imports GaldeLio.MyriadDatabaseCore5.Media

Namespace Schedule
    Partial Public Class Storage
        Inherits Object

#Region "Protected Methods"

        ''' <summary>
        ''' Returns the last position that was used for a category
        ''' </summary>
        ''' <param name="stationId">The ID of the station</param>
        ''' <param name="itemType">The media item type of the category</param>
        ''' <param name="categoryNumber">The category number of the deck</param>
        Public Async Function ReadLastDeckPositionAsync(ByVal stationId As Integer, ByVal itemType As MyriadMediaEngineCore5.MediaItemTypes, ByVal categoryNumber As Integer, ByVal silentMode As Boolean) As Task(Of Integer)
            Dim completeCommand As String
            Dim returnValue As Integer
            Dim sqlResults As Object

            ' Without a database object no connection can be made, so the same -1 sentinel used
            ' for errors is returned.
            If _MyriadDatabase Is Nothing Then
                Return -1
            End If

            ' open the connection to the database
            Try
                ' The Using disposes the connection on every exit path, including the early
                ' returns and the exceptions caught below. The query sorts positions in descending
                ' order and keeps the top one, so it yields the largest position stored for the
                ' category.
                Using sqlConnection As SqlClient.SqlConnection = Await _MyriadDatabase.GetNewDbConnectionAsync(False)

                    ' setup the command
                    completeCommand = "SELECT TOP 1 Position FROM MediaDeck" & vbCrLf _
                        & "WHERE MediaDeck.StationId=@StationId AND MediaDeck.ItemType=@ItemType and AttributeType=@attributeType and AttributeNumber=@categoryNumber" & vbCrLf _
                        & "ORDER BY Position DESC"

                    Using insertCommand As New SqlClient.SqlCommand(completeCommand, sqlConnection)

                        ' create the parameters
                        insertCommand.Parameters.AddWithValue("@stationid", stationId)
                        insertCommand.Parameters.AddWithValue("@itemType", CInt(itemType))
                        ' The attribute type is fixed to Category, so only category decks are
                        ' matched, and categoryNumber picks which category.
                        insertCommand.Parameters.AddWithValue("@attributeType", MyriadMediaEngineCore5.AttributeTypeInfo.AttributesTypeEnum.Category)
                        insertCommand.Parameters.AddWithValue("@categoryNumber", categoryNumber)

                        ' fire the command
                        Try
                            sqlResults = Await DatabaseFn.ExecuteScalarRetryAsync(insertCommand, 5, 250)
                            ' The scalar is the largest position in the deck; for example, stored
                            ' positions 1, 4 and 9 give 9.
                            returnValue = CInt(sqlResults)
                            Return returnValue
                        Catch ex As Exception
                            ' A failed query is reported and returns -1, the same as a connection
                            ' failure, so callers do not read it as an empty deck.
                            ___BRDebug.ReportError("reading the last position of the Scheduling Decks", ex, silentMode)
                            Return -1
                        End Try
                    End Using
                End Using
            Catch ex As Exception
                ' This outer handler catches failures in opening the connection or setting up the
                ' command; they are reported and return -1 like the other failures.
                ___BRDebug.ReportError("opening a connection to the database to read the Scheduling Decks", ex, silentMode)
                Return -1
            End Try
        End Function


        ''' <summary>
        ''' Returns the total deck shifts defined in the system for the scheduling 
        ''' </summary>
        Public Async Function ReadDeckShiftsAsync(ByVal stationId As Integer, ByVal itemType As MyriadMediaEngineCore5.MediaItemTypes?, ByVal categoryNumber As Integer?, ByVal shiftType As ShiftTypeEnum?, ByVal silentMode As Boolean) As Task(Of List(Of CategoryDeckShifts))
#If DEBUG Then
            ' Entry and exit traces exist only in DEBUG builds and are compiled out of release
            ' builds.
            ___BRDebug.EnterMethod2(DebugMode.Normal, "", "ReadDeckShiftsAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Schedule\Storage.vb", 4609)
#End If
            If _MyriadDatabase Is Nothing Then
#If DEBUG Then
                ___BRDebug.ExitMethod2(DebugMode.Normal, "No DB Object", "ReadDeckShiftsAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Schedule\Storage.vb", 4612)
#End If
                ' Nothing here, rather than an empty list, means the shifts could not be read. An
                ' empty list means no rows matched, so callers must tell the two apart.
                Return Nothing
            End If

            ' open the connection to the database
            Try
                Using sqlConnection As SqlClient.SqlConnection = Await _MyriadDatabase.GetNewDbConnectionAsync(False)

                    ' setup the command
                    Dim completeCommand As String = "SELECT [ItemType],[CategoryNumber],[ShiftType],[DayNumber],[HourNumber],[ShiftValue] " & vbCrLf _
                        & "FROM [MediaDeckShifts] " & vbCrLf _
                        & "WHERE StationId=@StationId"
                    ' Each optional filter adds its clause only when it has a value, and its
                    ' parameter is added below under the same test, so the SQL text and the
                    ' parameter set stay in step. With all three filters Nothing, every shift row
                    ' of the station is read.
                    If itemType.HasValue = True Then completeCommand &= " AND ItemType=@itemType"
                    If categoryNumber.HasValue = True Then completeCommand &= " AND CategoryNumber=@categoryNumber"
                    If shiftType.HasValue = True Then completeCommand &= " AND ShiftType=@shiftType"
                    ' This order makes all rows sharing an item type, category and shift type
                    ' consecutive, which the grouping loop below relies on. Without it, one
                    ' category could be split into several entries.
                    completeCommand &= " ORDER BY ItemType,CategoryNumber,ShiftType,DayNumber,HourNumber"

                    ' The list stays empty when no rows match, so an empty list is returned rather
                    ' than Nothing.
                    Dim returnValue As New List(Of CategoryDeckShifts)
                    Using shiftRetrieve As New SqlClient.SqlCommand(completeCommand, sqlConnection)

                        ' create the parameters
                        shiftRetrieve.Parameters.AddWithValue("@stationid", stationId)
                        If itemType.HasValue = True Then
                            shiftRetrieve.Parameters.AddWithValue("@itemType", CInt(itemType.Value))
                        End If
                        If categoryNumber.HasValue = True Then
                            shiftRetrieve.Parameters.AddWithValue("@categoryNumber", categoryNumber.Value)
                        End If
                        If shiftType.HasValue = True Then
                            shiftRetrieve.Parameters.AddWithValue("@shiftType", CInt(shiftType.Value))
                        End If

                        ' fire the command

                        ' read the rows
                        Using sqlReader As SqlClient.SqlDataReader = Await DatabaseFn.ExecuteReaderRetryAsync(shiftRetrieve, 5, 250)
                            Dim currentCategory As CategoryDeckShifts = Nothing

                            ' read the fields of the row
                            While Await sqlReader.ReadAsync()
                                ' Null key columns fall back to Music, 0 and Kick, so such rows
                                ' are grouped with real rows that carry those values.
                                Dim currentRecoveredItemType As MyriadMediaEngineCore5.MediaItemTypes = DatabaseFn.SafeItem(Of MyriadMediaEngineCore5.MediaItemTypes)(sqlReader, "ItemType", MyriadMediaEngineCore5.MediaItemTypes.Music)
                                Dim currentRecoveredCategoryNumber As Integer = DatabaseFn.SafeItem(Of Integer)(sqlReader, "CategoryNumber", 0)
                                Dim currentRecoveredShiftType As ShiftTypeEnum = DatabaseFn.SafeItem(Of ShiftTypeEnum)(sqlReader, "ShiftType", ShiftTypeEnum.Kick)

                                ' if we are working on a new category, create an entry for it
                                If currentCategory Is Nothing OrElse currentCategory.ItemType <> currentRecoveredItemType OrElse currentCategory.CategoryNumber <> currentRecoveredCategoryNumber OrElse currentCategory.ShiftType <> currentRecoveredShiftType Then
                                    Dim newCat As New CategoryDeckShifts
                                    newCat.StationId = stationId
                                    newCat.ItemType = currentRecoveredItemType
                                    newCat.ShiftType = currentRecoveredShiftType
                                    newCat.CategoryNumber = currentRecoveredCategoryNumber
                                    currentCategory = newCat
                                    returnValue.Add(currentCategory)
                                End If

                                ' reopen the current category
                                With currentCategory

                                    ' recover the day and hour for the shift
                                    Dim dayNumber As Integer = DatabaseFn.SafeItem(Of Integer)(sqlReader, "DayNumber", 0)
                                    Dim hourNumber As Integer = DatabaseFn.SafeItem(Of Integer)(sqlReader, "HourNumber", 0)

                                    ' if there is a new shift, then save it for future use
                                    If IsInRange(dayNumber, 1, 14) AndAlso IsInRange(hourNumber, 0, 23) Then
                                        ' Days 1 to 14 map to indexes 0 to 13, and hours 0 to 23
                                        ' index ItemCount directly. Rows outside these ranges are
                                        ' skipped, but their group entry has already been created.
                                        ' For example, DayNumber 3, HourNumber 7 and ShiftValue 12
                                        ' set DayShifts(2).ItemCount(7) to 12.
                                        .DayShifts(dayNumber - 1).ItemCount(hourNumber) = DatabaseFn.SafeItem(Of Integer)(sqlReader, "ShiftValue", 0)
                                    End If

                                End With

                            End While

                        End Using

                    End Using

#If DEBUG Then
                    ___BRDebug.ExitMethod2(DebugMode.Normal, "Returning " & CStr(returnValue.Count), "ReadDeckShiftsAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Schedule\Storage.vb", 4691)
#End If

                    Return returnValue
                End Using
            Catch ex As Exception
                ' Any failure while connecting, querying or reading rows ends here. The partly
                ' built list is discarded, and Nothing is returned after the error is reported.
                ___BRDebug.ReportError("opening a connection to the database to read the Deck Shifts", ex, silentMode)
#If DEBUG Then
                ___BRDebug.ExitMethod2(DebugMode.Normal, "", "ReadDeckShiftsAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Schedule\Storage.vb", 4698)
#End If
                Return Nothing
            End Try

        End Function


#End Region
    End Class
End Namespace
