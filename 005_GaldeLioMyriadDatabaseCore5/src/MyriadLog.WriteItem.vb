' Reads and writes rows of the log table over ADO.NET. The two private GetItemSqlReader overloads
' return a SqlDataReader for a chosen set of columns, either relative to a
' SequenceBase/SequenceIndex position or for one Reference. The WriteItem and WriteNewItem chains
' each run from a convenience overload that opens its own connection, to a WriteItemParams
' overload that does the work on a supplied connection and optional transaction. After the row is
' saved they write notes and rejected items, may update hour timings and may raise
' ItemChangedEvent. SetItemFlags updates only the flags column and then refreshes timings for the
' item's sequence.
Imports System.Runtime.CompilerServices
Imports GaldeLio.MyriadDatabaseCore5.LogItemList
Imports GaldeLio.MyriadMediaEngineCore5
Imports CsvHelper
Imports CsvHelper.Configuration
Imports Newtonsoft.Json

Partial Public Class MyriadLog
    Implements ILog

#Region "Events"

#End Region


    ''' <summary>
    ''' Builds a reader relative to a log position. connOrTrans may be a SqlConnection or a
    ''' SqlTransaction, and a transaction lends its own connection. sameHourOnly limits
    ''' Next/Previous to the same SequenceBase. Worked example for NextItem at (10,5) with rows
    ''' (10,6), (10,7) and (11,1): ordering ascending with TOP 1 gives (10,6). If base 10 had no
    ''' later index, the result would be (11,1), or with sameHourOnly an empty reader.
    ''' </summary>
    Private Function GetItemSqlReader(sequenceBase As Integer,
                                      sequenceIndex As Integer,
                                      connOrTrans As Object,
                                      fields As String,
                                      position As ItemReaderPositionEnum,
                                      sameHourOnly As Boolean,
                                      silentMode As Boolean) As SqlClient.SqlDataReader
        'This function will return a SQL Reader based on the connection or transaction passed in
        'based on one of the Log Positions

        Dim sqlConn As SqlClient.SqlConnection
        ' Trans stays Nothing when a plain connection is passed, and that decides which SqlCommand
        ' constructor is used further down.
        Dim Trans As SqlClient.SqlTransaction

        If TypeOf connOrTrans Is SqlClient.SqlConnection Then
            'a connection has been passed in
            sqlConn = CType(connOrTrans, SqlClient.SqlConnection)
            Trans = Nothing
        ElseIf TypeOf connOrTrans Is SqlClient.SqlTransaction Then
            'a Transaction has been passed in
            Trans = CType(connOrTrans, SqlClient.SqlTransaction)
            sqlConn = Trans.Connection
        Else
            ' This error is always reported visibly, because it passes False rather than
            ' silentMode.
            ReportError("calling GetItemSQLReader as the passed in object was neither a Connection nor a Transaction object", Nothing, False)
            Return Nothing
        End If

        'make sure there is a connection and something to read
        If sequenceBase.Equals(0) Or sqlConn Is Nothing Or fields = "" Then Return Nothing

        Dim Sql As String = ""
        Dim sa As SqlClient.SqlCommand

        ' ExactItem and the two single-item cases differ from the Many cases only by TOP 1, so the
        ' Many cases return every matching row in the same order.
        Select Case position
            Case ItemReaderPositionEnum.ExactItem
                'return the exact item
                Sql = "SELECT {0} " &
                "FROM [Log] " &
                "WHERE SequenceBase=@SequenceBase AND SequenceIndex=@SequenceIndex;"
            Case ItemReaderPositionEnum.NextItem
                'return the next item on in the Logs
                Sql = "SELECT TOP 1 {0} " &
                "FROM [Log] " &
                "WHERE (SequenceBase=@SequenceBase AND SequenceIndex>@SequenceIndex)"
                ' Without sameHourOnly, any row in a later SequenceBase also qualifies, regardless
                ' of its SequenceIndex.
                If Not sameHourOnly Then Sql &= " OR (SequenceBase>@SequenceBase)"
                Sql &= " ORDER BY SequenceBase,SequenceIndex;"
            Case ItemReaderPositionEnum.NextMany
                'return all items after the exact item
                Sql = "SELECT {0} " &
                "FROM [Log] " &
                "WHERE (SequenceBase=@SequenceBase AND SequenceIndex>@SequenceIndex)"
                If Not sameHourOnly Then Sql &= " OR (SequenceBase>@SequenceBase)"
                Sql &= " ORDER BY SequenceBase,SequenceIndex;"
            ' Sorting descending makes TOP 1 the nearest earlier row. Example: from (10,5) with
            ' rows (10,3), (10,4) and (9,99), the result is (10,4).
            Case ItemReaderPositionEnum.PreviousItem
                'return the previous item on in the Logs
                Sql = "SELECT TOP 1 {0} " &
                "FROM [Log] " &
                "WHERE (SequenceBase=@SequenceBase AND SequenceIndex<@SequenceIndex)"
                If Not sameHourOnly Then Sql &= " OR (SequenceBase<@SequenceBase)"
                Sql &= " ORDER BY SequenceBase DESC,SequenceIndex DESC;"
            Case ItemReaderPositionEnum.PreviousMany
                'return all items before the exact item in reverse order
                Sql = "SELECT {0} " &
                "FROM [Log] " &
                "WHERE (SequenceBase=@SequenceBase AND SequenceIndex<@SequenceIndex)"
                If Not sameHourOnly Then Sql &= " OR (SequenceBase<@SequenceBase)"
                Sql &= " ORDER BY SequenceBase DESC,SequenceIndex DESC;"
        End Select

        ' The SQL text passes through ProcessSqlString before the field list is substituted in.
        Sql = ProcessSqlString(Sql)

        If Trans Is Nothing Then
            ' fields is column-list text placed into {0} by String.Format, while the sequence
            ' values are sent as typed Int parameters.
            sa = New SqlClient.SqlCommand(String.Format(Sql, fields), sqlConn)
        Else
            sa = New SqlClient.SqlCommand(String.Format(Sql, fields), sqlConn, Trans)
        End If

        With sa
            With .Parameters
                .Add("@SequenceBase", SqlDbType.Int).Value = sequenceBase
                .Add("@SequenceIndex", SqlDbType.Int).Value = sequenceIndex
            End With
            Try

                ' The command is disposed here but the open reader is handed back, so the caller
                ' owns the reader and must close it.
                Dim newReader As SqlClient.SqlDataReader = ExecuteReaderRetry(sa, 5, 250)
                .Dispose()
                Return newReader
            Catch ex As SqlClient.SqlException
                ' Both catch branches report through ReportError, honouring silentMode, and return
                ' Nothing. Only the message wording differs.
                ReportError("getting a Log SQL Database Reader", ex, silentMode)
                .Dispose()
                Return Nothing
            Catch ex As Exception
                ReportError("getting a Log Database Reader", ex, silentMode)
                .Dispose()
                Return Nothing
            End Try
        End With

    End Function

    ''' <summary>
    ''' Reader for the single row whose Reference matches. It queries the table named in _TableName,
    ''' and the connection/transaction handling is the same as in the position-based overload.
    ''' </summary>
    Private Function GetItemSqlReader(reference As Integer,
                                      connOrTrans As Object,
                                      fields As String,
                                      silentMode As Boolean) As Data.SqlClient.SqlDataReader
        'This function will return a SQL Reader based on the connection or transaction passed in
        'for the item with the given reference

        Dim sqlConn As SqlClient.SqlConnection
        Dim Trans As SqlClient.SqlTransaction

        If TypeOf connOrTrans Is SqlClient.SqlConnection Then
            'a connection has been passed in
            sqlConn = CType(connOrTrans, SqlClient.SqlConnection)
            Trans = Nothing
        ElseIf TypeOf connOrTrans Is SqlClient.SqlTransaction Then
            'a Transaction has been passed in
            Trans = CType(connOrTrans, SqlClient.SqlTransaction)
            sqlConn = Trans.Connection
        Else
            ReportError("calling GetItemSQLReader as the passed in object was neither a Connection nor a Transaction object", Nothing, False)
            Return Nothing
        End If

        'make sure there is a connection and something to read
        If reference.Equals(0) Or sqlConn Is Nothing Or fields = "" Then Return Nothing

        Dim Sql As String = ""
        Dim sa As SqlClient.SqlCommand

        Sql = "SELECT {0} " &
            "FROM [" & _TableName & "] " &
            "WHERE [Reference]=@reference;"

        If Trans Is Nothing Then
            sa = New SqlClient.SqlCommand(String.Format(Sql, fields), sqlConn)
        Else
            sa = New SqlClient.SqlCommand(String.Format(Sql, fields), sqlConn, Trans)
        End If

        With sa
            With .Parameters
                ' Reference is the only filter, so at most the one row with that key is expected.
                .Add("@reference", SqlDbType.Int).Value = reference
            End With
            Try
                ' As above, the caller must close the returned reader.
                Dim newReader As SqlClient.SqlDataReader = ExecuteReaderRetry(sa, 5, 250)
                .Dispose()
                Return newReader
            Catch ex As SqlClient.SqlException
                ReportError("getting a Log SQL Database Reader", ex, silentMode)
                .Dispose()
                Return Nothing
            Catch ex As Exception
                ReportError("getting a Log Database Reader", ex, silentMode)
                .Dispose()
                Return Nothing
            End Try
        End With

    End Function

    ''' <summary>
    ''' Interface entry point; hour timings are always updated on this path.
    ''' </summary>
    Public Function WriteItem(item As LogItem,
                              silentMode As Boolean) As Boolean Implements ILog.WriteItem
        Return WriteItem(item, True, silentMode)
    End Function

    ''' <summary>
    ''' Opens a dedicated connection for one update and delegates to the WriteItemParams overload,
    ''' which does the actual writing.
    ''' </summary>
    Public Function WriteItem(item As LogItem,
                              updateHourTimings As Boolean,
                              silentMode As Boolean) As Boolean

        EnterMethod("item: " & If(item Is Nothing, "nothing", item.ToString) &
                    $", silentMode:{silentMode}")

        If item Is Nothing Then
            ExitMethod("no item supplied")
            Return False
        End If

        'sets the last edit id into the main item - this will not be defined if the Sequence Manager is updating the log ojbect
        If item.LastMajorEditAction.HasValue And Not item.LastEditLocationId.HasValue Then
            item.LastEditLocationId = _MyriadDatabase.LocationId
        End If

        'write the item to the Database
        Try
            ' The connection lives only for this call and is disposed when the Using block ends,
            ' including on the early Return.
            Using sqlConn As SqlClient.SqlConnection = _MyriadDatabase.GetNewDbConnection(False)

                'save the item
                Dim result As Boolean = WriteItem(
                New WriteItemParams(item, sqlConn, updateHourTimings, silentMode)
                )

                ExitMethod(DebugMode.Verbose, $"Result {result}")
                Return result

            End Using
        Catch ex As Exception
            ' This catches a failure to create the connection, or anything that escapes the inner
            ' write, and reports it as False.
            ReportError($"opening a connection to the database to write the Log Item '{item.ToString}'", ex, silentMode)
            ExitMethod("Failed to open connection")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Updates an existing row on the supplied connection and optional transaction. It needs a
    ''' non-null item with a non-zero Reference, a positive SequenceBase and a connection; if any of
    ''' these is missing it returns False without touching the database.
    ''' </summary>
    Public Function WriteItem(params As WriteItemParams) As Boolean
        EnterMethod()

        If params Is Nothing Then
            ExitMethod("no parameters supplied")
            Return False
        End If

        With params

            If .LogItem Is Nothing Then
                ExitMethod("No LogItem")
                Return False
            End If

            If .LogItem.Reference = 0 Then
                ExitMethod("No Reference Number")
                Return False
            End If

            If .LogItem.SequenceBase <= 0 Then
                ExitMethod("No Sequence")
                Return False
            End If

            If .Connection Is Nothing Then
                ExitMethod("No Connection supplied")
                Return False
            End If

            'write the item to the Database
            Try
                ' IsDisplayItemOnly is passed to GetUpdateCommand to choose the command for this
                ' item. The outer Try reports a failure to build it as a connection problem.
                Using com As SqlClient.SqlCommand = GetUpdateCommand(.Connection, .Transaction, .LogItem.IsDisplayItemOnly)

                    'write the new values into the command variables
                    With .LogItem
                        ' The modified time is stamped on the item before its values are copied
                        ' into the command, so the stored value and the in-memory item match.
                        .LastModifiedDateTime = Date.UtcNow
                    End With
                    ' The update path passes True as the last argument, while the insert path
                    ' passes False.
                    SetValuesIntoLogCommand(.LogItem, com, True)
                    ' The update command writes CreatedDateUtc too, so an existing item keeps its
                    ' own creation time. An item without one gets the time the command was made.
                    If .LogItem.CreatedDateTime > SqlTypes.SqlDateTime.MinValue.Value Then com.Parameters("@CreatedDateUtc").Value = .LogItem.CreatedDateTime.ToUniversalTime

                    'save the item
                    Try
                        ' Zero affected rows counts as a failure. In that case notes, rejected
                        ' items, timings and the event are all skipped.
                        Dim updates As Integer = ExecuteNonQueryRetry(com, 5, 10)
                        If updates = 0 Then
                            ReportError($"writing the log item '{.LogItem}' to the log", Nothing, .SilentMode)
                            ExitMethod("Failed to update any records")
                            Return False
                        End If

                        'do we need to write any notes?
                        WriteItemNotes(.LogItem, .Connection, .Transaction, .SilentMode)

                        'do we need to write any rejected items record into the rejected items table
                        If .LogItem.RejectedItems IsNot Nothing AndAlso .LogItem.RejectedItems.Count > 0 Then
                            ' Rejected items are written only when the list exists and holds at
                            ' least one entry.
                            WriteItemTestedRejectedItems(.LogItem, .Connection, .Transaction, .SilentMode)
                        End If

                        'update the hour/day/week timings if the item updates them
                        If .UpdateHourTimings Then ItemEditedUpdateTimes(.LogItem.ItemSequence, .LogItem.ItemType, False, True, .SilentMode)

                        ' When the caller gave no WriteReason, WriteExisting is stored back on the
                        ' params before the event is raised, so the caller can see the reason that
                        ' was used.
                        If .RaiseNotifications Then
                            If Not params.WriteReason.HasValue Then params.WriteReason = ILog.ItemChangeTypeEnum.WriteExisting
                            Append($"Raising ItemChangedEvent {params.WriteReason} for '{.LogItem}'", DebugMode.Normal, DebugIndent.None)
                            ' Subscribers receive the reference, the reason and the item object
                            ' itself.
                            RaiseEvent ItemChangedEvent(Me, .LogItem.Reference, params.WriteReason.Value, .LogItem)
                        End If

                        ExitMethod("Success")
                        Return True
                    Catch ex As SqlClient.SqlException
                        ReportError($"saving the Log Item '{params.LogItem}' to the SQL Database", ex, params.SilentMode)
                        ExitMethod("Failed SQL Exception")
                        Return False
                    Catch ex As Exception
                        ReportError($"saving the Log Item '{params.LogItem}' to the Database", ex, params.SilentMode)
                        ExitMethod("Failed Exception")
                        Return False
                    End Try
                End Using
            Catch ex As Exception
                ReportError($"opening a connection to the database to save the Log Item '{params.LogItem}'", ex, params.SilentMode)
                ExitMethod("Failed to open connection")
                Return False
            End Try

        End With

    End Function

    ''' <summary>
    ''' Interface entry point for inserts; hour timings are always updated on this path.
    ''' </summary>
    Public Function WriteNewItem(logItem As LogItem,
                                 silentMode As Boolean) As Boolean Implements ILog.WriteNewItem
        Return WriteNewItem(logItem, True, silentMode)
    End Function

    ''' <summary>
    ''' Opens a dedicated connection, fills in edit tracking for items that lack it, and delegates
    ''' to the WriteItemParams overload.
    ''' </summary>
    Public Function WriteNewItem(logItem As LogItem,
                                 updateHourTimings As Boolean,
                                 silentMode As Boolean) As Boolean
        'write the new item to the Database
        EnterMethod()

        If logItem Is Nothing Then
            ExitMethod("No LogItem")
            Return False
        End If

        If logItem.SequenceBase <= 0 Then
            ExitMethod("No Sequence")
            Return False
        End If

        ' An item with no location is stamped with this database's location and marked as Added.
        ' Items that already have a location keep their existing edit action.
        If logItem.LastEditLocationId Is Nothing Then
            logItem.LastEditLocationId = _MyriadDatabase.LocationId
            logItem.LastMajorEditAction = LogItem.LastMajorEditActionEnum.Added
        End If

        Try
            Using sqlConn As SqlClient.SqlConnection = _MyriadDatabase.GetNewDbConnection(False)

                Dim result As Boolean = WriteNewItem(
                New WriteItemParams(logItem,
                                    sqlConn,
                                    updateHourTimings,
                                    silentMode)
                )

                ' The connection is closed explicitly before the Using block disposes it.
                sqlConn.Close()
                ExitMethod("Result:" & result)
                Return result
            End Using
        Catch ex As Exception
            ReportError($"opening a connection to the database to save the new Log Item '{logItem}'", ex, silentMode)
            ExitMethod("Failed to open connection")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Inserts a new row. Unlike an update, it does not require a Reference, because the database
    ''' supplies one.
    ''' </summary>
    Public Function WriteNewItem(params As WriteItemParams) As Boolean

        EnterMethod()

        If params Is Nothing Then
            ExitMethod("no parameters supplied")
            Return False
        End If

        With params

            If .LogItem Is Nothing Then
                ExitMethod("No LogItem")
                Return False
            End If

            If .LogItem.SequenceBase <= 0 Then
                ExitMethod("No Sequence")
                Return False
            End If

            If .Connection Is Nothing Then
                ExitMethod("No Connection supplied")
                Return False
            End If

            'write the item to the Database
            Try
                Using com As SqlClient.SqlCommand = GetInsertCommand(.Connection, .Transaction)

                    'write the new values into the command variables
                    With .LogItem
                        ' Reference is cleared and both timestamps are set before binding, so a
                        ' reused item never carries its old key or times into the insert.
                        .Reference = 0
                        .LastModifiedDateTime = Date.UtcNow
                        .CreatedDateTime = Date.UtcNow
                    End With
                    SetValuesIntoLogCommand(.LogItem, com, False)

                    'save the item
                    Try
                        ' The insert command returns the new key as a scalar.
                        Dim newRef As Object = ExecuteScalarRetry(com, 5, 10)

                        ' A result of zero is treated as a failed insert, and nothing after it
                        ' runs.
                        If newRef = 0 Then
                            ReportError($"writing the new log item '{.LogItem}' to the log", Nothing, .SilentMode)
                            ExitMethod("Failed to update any records")
                            Return False
                        End If

                        ' The new key is written back onto the caller's item before the notes and
                        ' rejected items are saved, because those writes use the item.
                        params.LogItem.Reference = CInt(newRef)

                        'do we need to write any notes?
                        WriteItemNotes(.LogItem, .Connection, .Transaction, .SilentMode)

                        'do we need to write any rejected items record into the rejected items table
                        If .LogItem.RejectedItems IsNot Nothing AndAlso .LogItem.RejectedItems.Count > 0 Then
                            WriteItemTestedRejectedItems(.LogItem, .Connection, .Transaction, .SilentMode)
                        End If

                        'record the voice links
                        If .LogItem.ItemType = MyriadItemTypes.VoiceLink Then
                            ' Voice-link metrics are sent as invariant-culture millisecond
                            ' strings. Example: a total length of 1.5 seconds becomes "1500".
                            Dim dict As New Dictionary(Of String, String)
                            dict("voiceLinkDuration") = .LogItem.TotalLength.TotalMilliseconds.ToInvariantString
                            dict("voiceLinkExtroLength") = .LogItem.ExtroLength.TotalMilliseconds.ToInvariantString
                            ' Time before play is recorded only when an estimated start is set. It
                            ' is the estimated start minus now, so a start 30 seconds ahead gives
                            ' 30000 and a start already passed gives a negative value.
                            If .LogItem.EstimatedStartDateTimeUtc > Date.MinValue Then
                                dict("voiceLinkTimeBeforePlay") = (.LogItem.EstimatedStartDateTimeUtc - Date.UtcNow).TotalMilliseconds.ToInvariantString
                            End If
                            _MyriadDatabase.MetricsWatcher.TrackEvent("Log.WriteNewVoiceLink", dict, Nothing)
                        End If


                        ' The event is always raised as WriteNew. Here it fires before the timings
                        ' update, whereas the update path raises it after.
                        If .RaiseNotifications Then
                            If Not .WriteReason.HasValue Then .WriteReason = ILog.ItemChangeTypeEnum.WriteExisting
                            Append($"Raising ItemChangedEvent {ILog.ItemChangeTypeEnum.WriteNew} for '{.LogItem}'", DebugMode.Normal, DebugIndent.None)
                            RaiseEvent ItemChangedEvent(Me, .LogItem.Reference, ILog.ItemChangeTypeEnum.WriteNew, .LogItem)
                        End If

                        'update the hour/day/week timings if the item updates them
                        If .UpdateHourTimings Then ItemEditedUpdateTimes(.LogItem.ItemSequence, .LogItem.ItemType, False, True, .SilentMode)

                        ExitMethod("Success")
                        Return True

                    Catch ex As SqlClient.SqlException When ex.Number = 2601 Or ex.Number = 2627
                        ReportError($"inserting the new Log Item ('{params.LogItem}') into the Scheduled Log." & vbCrLf & vbCrLf &
                                    "This is because there are no free spaces left in between the two existing items." & vbCrLf & vbCrLf &
                                    "Try inserting the new item into a different location and moving either of these items to next to it.", "", params.SilentMode)
                        ExitMethod("Failed SQL Exception (Duplicate Index)")
                        Return False
                    Catch ex As SqlClient.SqlException
                        ' Other SQL errors and general errors are reported with silentMode and
                        ' return False.
                        ReportError($"saving the new Log Item '{params.LogItem}' to the SQL database", ex, params.SilentMode)
                        ExitMethod("Failed SQL Exception")
                        Return False
                    Catch ex As Exception
                        ReportError($"saving the new Log Item '{params.LogItem}' to the database", ex, params.SilentMode)
                        ExitMethod("Failed Exception")
                        Return False
                    End Try
                End Using
            Catch ex As Exception
                ReportError($"opening a connection to the database to save the new Log Item '{params.LogItem}'", ex, params.SilentMode)
                ExitMethod("Failed to open connection")
                Return False
            End Try

        End With

    End Function

    ''' <summary>
    ''' Sets only the flags column, along with the server UTC modified time and this location, for
    ''' one Reference. A reference of zero returns False without opening a connection.
    ''' </summary>
    Public Function SetItemFlags(logReference As Double,
                                 itemFlags As LogItemFlagsEnum,
                                 silentMode As Boolean) As Boolean Implements ILog.SetItemFlags
        'sets the Flags associated with a log item

        If logReference.Equals(0) Then
            Return False
        End If

        'write the item to the Database
        Try
            ' This method opens its own connection, so it never joins a caller's transaction.
            Using sqlConn As SqlClient.SqlConnection = _MyriadDatabase.GetNewDbConnection(False)
                ' LastModifiedDateUtc comes from GETUTCDATE on the server rather than from this
                ' machine's clock.
                Dim strSql As String = "UPDATE [" & _TableName & "] " _
                        & " Set ItemFlags=@itemFlags," _
                        & "LastModifiedDateUtc=GETUTCDATE(), " _
                        & "LastEditLocationId=@LastEditLocationId " _
                        & "WHERE [Reference]=@Reference"

                Using com As New SqlClient.SqlCommand(strSql, sqlConn)

                    'write the new values into the command variables
                    With com
                        With .Parameters
                            .Add("@itemFlags", SqlDbType.Int).Value = itemFlags
                            ' The Double reference is bound as an Int parameter.
                            .Add("@Reference", SqlDbType.Int).Value = logReference
                            .Add("@LastEditLocationId", SqlDbType.Int).Value = _MyriadDatabase.LocationId
                        End With
                    End With

                    'save the item
                    Try
                        ' Timings are refreshed only when a row actually changed. The item's
                        ' sequence is read back first, and it is passed with no item type.
                        Dim i As Integer = ExecuteNonQueryRetry(com, 5, 10)
                        If i > 0 Then
                            Dim lis As LogItemSequence = ReadItemSequence(CInt(logReference))
                            ItemEditedUpdateTimes(lis, Nothing, False, True, silentMode)
                        End If
                        ' Returns True only when at least one row was updated.
                        Return (i > 0)
                    Catch ex As SqlClient.SqlException
                        ReportError($"setting the Log Item ({logReference}) flags to {itemFlags} in the SQL database", ex, silentMode)
                        Return False
                    Catch ex As Exception
                        ReportError($"setting the Log Item ({logReference}) flags to {itemFlags} in the database", ex, silentMode)
                        Return False
                    Finally
                        ' The Finally block closes the connection on every exit from the inner
                        ' Try, including the Return statements.
                        sqlConn.Close()
                    End Try
                End Using
            End Using
        Catch ex As Exception
            ' This reports a failure to create the connection or the command before the update
            ' runs.
            ReportError($"opening a connection to the database to set the Log Item ({logReference}) flags to {itemFlags}", ex, silentMode)
            Return False
        End Try

    End Function

End Class
