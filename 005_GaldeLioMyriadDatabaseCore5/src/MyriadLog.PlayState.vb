' Writes play-related status for a single log row, identified by its Reference, into the table
' named by _TableName. Each method opens a fresh connection from _MyriadDatabase and builds a
' parameterised UPDATE that also stamps LastModifiedDateUtc with GETUTCDATE(). It runs the update
' through DatabaseFn.ExecuteNonQueryRetryAsync and raises ItemChangedEvent when at least one row
' was affected. Exceptions are handed to ReportError and turned into a False result, so callers
' only ever see success or failure.
Imports System.Data.SqlClient

Imports GaldeLio.Common5

Partial Public Class MyriadLog
    Implements ILog

    ''' <summary>
    ''' Stores a failure code on a log row and returns True only if a row was actually updated.
    ''' Listeners learn the new code through ItemChangedEvent.
    ''' </summary>
    Public Async Function SetItemFailureCodeAsync(logReference As Double, failureCode As LogItemFailureCodeFlags, silentMode As Boolean) As Task(Of Boolean)

        ' A zero reference cannot identify a row, so the method returns False without opening a
        ' connection.
        If logReference.Equals(0) Then Return False

        Try
            'make a connection to the database
            Using connection As SqlConnection = Await _MyriadDatabase.GetNewDbConnectionAsync(False)
                'create the command text to update the record
                Dim commandText = "UPDATE [" & _TableName & "] " &
                                 " Set FailureCode=@FailureCode,LastModifiedDateUtc=GETUTCDATE() " &
                                 "WHERE [Reference]=@Reference"

                ' The Using blocks make sure the command and connection are disposed on every
                ' path, including the early Returns inside the Try.
                Using command As New SqlCommand(commandText, connection)
                    'add the parameters
                    command.Parameters.Add("@FailureCode", SqlDbType.Int).Value = failureCode
                    command.Parameters.Add("@Reference", SqlDbType.Int).Value = logReference
                    Try
                        ' The update is run through DatabaseFn.ExecuteNonQueryRetryAsync with the
                        ' arguments 5 and 10. Its returned count of affected rows decides both the
                        ' event and the result.
                        Dim recordsUpdated As Integer = Await DatabaseFn.ExecuteNonQueryRetryAsync(command, 5, 10)
                        Select Case recordsUpdated
                            ' The event fires only for a positive count. For example, a reference
                            ' with no matching row gives 0, so no event is raised and False is
                            ' returned.
                            Case > 0
                                'advise that the item has been updated
                                RaiseEvent ItemChangedEvent(Me, CInt(logReference), ILog.ItemChangeTypeEnum.FailureCodeChanged, failureCode)
                        End Select
                        Return recordsUpdated > 0
                    Catch ex As Data.SqlClient.SqlException
                        ' SQL errors and other errors are reported with different wording, and
                        ' both honour the caller's silentMode flag.
                        ReportError(String.Format("setting the Log Item ({0}) FailureCode to {1} in the SQL database", logReference, failureCode), ex, silentMode)
                        Return False
                    Catch ex As Exception
                        ReportError(String.Format("setting the Log Item ({0}) FailureCode to {1} in the database", logReference, failureCode), ex, silentMode)
                        Return False
                    Finally
                        ' The connection is closed explicitly in Finally, before the Using block
                        ' disposes it.
                        connection.Close()
                    End Try
                End Using
            End Using
        Catch ex As Exception
            ' This outer handler catches failures that happen before the inner Try, such as being
            ' unable to obtain the connection.
            ReportError(String.Format("opening a connection to the database to set the Log Item ({0}) FailureCode to {1}", logReference, failureCode), ex, silentMode)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Records which location is playing a log item and in what state, and tags the row with this
    ''' database's LocationId as the last editor. Errors are always reported silently here.
    ''' </summary>
    Public Async Function SetItemPlayingStateAsync(logReference As Integer, state As LogItemPlayingStateEnum, playingLocation As Integer) As Task(Of Boolean)
        EnterMethod2(DebugMode.Maximum, $"logReference{logReference},playingLocation:{playingLocation}")

        If logReference.Equals(0) Then
            ExitMethod2(DebugMode.Maximum, "No LogReference")
            Return False
        End If

        ' A missing database object returns False instead of failing inside the Try when the
        ' connection is requested.
        If _MyriadDatabase Is Nothing Then
            ExitMethod2(DebugMode.Maximum, "No _MyriadDatabase object")
            Return False
        End If

        Try
            'make a connection to the database
            Using connection As SqlConnection = Await _MyriadDatabase.GetNewDbConnectionAsync(False).ConfigureAwait(False)
                'create the command text to update the record
                Dim commandText = "UPDATE [" & _TableName & "] " &
                                  " SET PlayingLocation=@playingLocation," &
                                  "PlayingState=@playingState," &
                                  "LastModifiedDateUtc=GETUTCDATE(), " &
                                  "LastEditLocationId=@LastEditLocationId " &
                                  "WHERE [Reference]=@Reference"

                Using command As New SqlCommand(commandText, connection)
                    'add the parameters
                    command.Parameters.Add("@playingLocation", SqlDbType.Int).Value = playingLocation
                    command.Parameters.Add("@playingState", SqlDbType.Int).Value = state
                    command.Parameters.Add("@Reference", SqlDbType.Int).Value = logReference
                    command.Parameters.Add("@LastEditLocationId", SqlDbType.Int).Value = _MyriadDatabase.LocationId
                    Try
                        ' ConfigureAwait(False) lets the rest of the method continue without
                        ' returning to the caller's synchronisation context, so the event below
                        ' may be raised on a pool thread.
                        Dim recordsUpdated As Integer = Await DatabaseFn.ExecuteNonQueryRetryAsync(command, 5, 10).ConfigureAwait(False)
                        'send a change notification
                        If recordsUpdated Then
                            ' The event carries the new state value, so listeners can act on it
                            ' without re-reading the row.
                            RaiseEvent ItemChangedEvent(Me, logReference, ILog.ItemChangeTypeEnum.PlayingStateChanged, state)
                        End If
                        ExitMethod2(DebugMode.Maximum, $"RecordsUpdated:{recordsUpdated}")
                        Return recordsUpdated > 0
                    Catch ex As SqlException
                        ' The value True is passed in place of a caller-supplied silent flag, so
                        ' these failures are reported quietly.
                        ReportError($"marking the Log Item '{logReference}' as playing", ex, True)
                        ExitMethod2(DebugMode.Maximum, "failed")
                        Return False
                    Catch ex As Exception
                        ReportError($"marking the Log Item '{logReference}' as playing", ex, True)
                        ExitMethod2(DebugMode.Maximum, "failed")
                        Return False
                    Finally
                        connection.Close()
                    End Try
                End Using
            End Using
        Catch ex As Exception
            ' This path covers failures to obtain the connection. The message is also written to
            ' the method trace.
            ReportError($"opening a connection to mark a log item as Playing", ex, True)
            ExitMethod2(DebugMode.Maximum, $"Failed to open connection to DB:{ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Note that this sets the LastEditLocationId to this location, as it is a user action
    ''' </summary>
    Public Async Function SetItemPlayedAsync(item As LogItem, silentMode As Boolean) As Task(Of Boolean)
        ' Marks an item as played by copying its played time, length and location into the row.
        ' The same UPDATE clears PlayingLocation and PlayingState back to 0.
        EnterMethod2(DebugMode.Maximum, "")
        If item Is Nothing Then
            ExitMethod2(DebugMode.Maximum, "No item supplied")
            Return False
        End If
        ' The null-conditional operator makes a missing _MyriadDatabase and a missing
        ' DatabaseDescription take the same early-return path.
        If _MyriadDatabase?.DatabaseDescription Is Nothing Then
            ExitMethod2(DebugMode.Maximum, "No database connection")
            Return False
        End If
        Dim aItem = item
        Append($"Reference:{aItem.Reference},PlayedAt:{aItem.PlayedDateTime},PlayedLength:{aItem.PlayedLength},PlayedLocation:{aItem.PlayedLocation}", DebugMode.Maximum, DebugIndent.None)
        ' The Reference is checked only after the trace line above, so even rejected items are
        ' logged.
        If aItem.Reference.Equals(0) Then
            ExitMethod2(DebugMode.Maximum, "No Log Reference")
            Return False
        End If

        Try
            'make a connection to the database
            Using connection As SqlClient.SqlConnection = Await _MyriadDatabase.GetNewDbConnectionAsync(False).ConfigureAwait(False)

                'create the command text to update the record
                Dim commandText As String = "UPDATE [" & _TableName & "] " &
                                            " SET PlayingLocation=0," &
                                            "PlayingState=0," &
                                            "PlayedDateUtc=@PlayedDateUtc," &
                                            "PlayedLength=@PlayedLength," &
                                            "PlayedLocation=@PlayedLocation," &
                                            "LastModifiedDateUtc=GETUTCDATE(), " &
                                            "LastEditLocationId=@LastEditLocationId " &
                                            " WHERE [Reference]=@Reference"

                'create the command object
                Using command As New SqlClient.SqlCommand(commandText, connection)

                    'add the parameters
                    command.Parameters.Add("@PlayedDateUtc", SqlDbType.DateTime2).Value = aItem.PlayedDateTime.ToUniversalTime
                    ' The played length is stored as a float number of seconds, so a TimeSpan of 3
                    ' minutes 30 seconds is written as 210. The played time above is converted to
                    ' UTC to match the PlayedDateUtc column.
                    command.Parameters.Add("@PlayedLength", SqlDbType.Float).Value = aItem.PlayedLength.TotalSeconds
                    command.Parameters.Add("@PlayedLocation", SqlDbType.Int).Value = aItem.PlayedLocation
                    command.Parameters.Add("@Reference", SqlDbType.Int).Value = aItem.Reference
                    ' The editing location comes from the database object rather than from the
                    ' item, because this is a local user action.
                    command.Parameters.Add("@LastEditLocationId", SqlDbType.Int).Value = _MyriadDatabase.LocationId

                    Try
                        'execute the SQL
                        Dim recordsUpdated As Integer = Await DatabaseFn.ExecuteNonQueryRetryAsync(command, 5, 50).ConfigureAwait(False)

                        ExitMethod2(DebugMode.Maximum, $"RecordsUpdated:{recordsUpdated}")

                        ' Two events are raised: one reports the playing state as None, mirroring
                        ' the PlayingState=0 reset in the SQL, and one hands the whole item to
                        ' listeners as the played change.
                        If Not recordsUpdated = 0 Then
                            'send notification of the change
                            RaiseEvent ItemChangedEvent(Me, aItem.Reference, ILog.ItemChangeTypeEnum.PlayingStateChanged, LogItemPlayingStateEnum.None)
                            RaiseEvent ItemChangedEvent(Me, aItem.Reference, ILog.ItemChangeTypeEnum.PlayedStateChanged, item)
                        End If
                        ' The method returns True once the update runs without an exception, even
                        ' when no row matched, unlike the two methods above.
                        Return True

                    Catch ex As SqlException
                        ReportError(String.Format("marking the Log Item '{0}' as played in the SQL database", aItem.Reference), ex, silentMode)
                        ExitMethod2(DebugMode.Maximum, "failed")
                        Return False
                    Catch ex As Exception
                        ReportError(String.Format("marking the Log Item '{0}' as played in the database", aItem.Reference), ex, silentMode)
                        ExitMethod2(DebugMode.Maximum, "failed")
                        Return False
                    Finally
                        connection.Close()
                    End Try
                End Using
            End Using
        Catch ex As Exception
            ' Any failure before the inner Try is reported with the item's Reference, which was
            ' already checked to be non-zero.
            ReportError(String.Format("opening a connection to the database to mark the Log Item '{0}' as played", aItem.Reference), ex, silentMode)
            ExitMethod2(DebugMode.Maximum, "Failed")
            Return False
        End Try

    End Function


End Class
