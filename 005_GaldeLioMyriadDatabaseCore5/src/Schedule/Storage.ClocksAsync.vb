' Reads and deletes schedule clocks in the Storage class, working against the Clocks, ClockItems
' and ScheduleRules tables. ReadClockAsync loads a clock's header row, its schedule rules and, for
' advanced clocks, its lines in LineNumber order. When asked, it replaces each line that refers to
' another clock with that clock's own lines, recursing through a shared set of references to stop
' cycles. DeleteClockAsync removes the header, the matching rules and the lines inside one
' transaction, so a failure part way leaves nothing deleted. Both methods report errors through
' ReportError and return Nothing or False rather than throwing.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Transactions
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5.Schedule.Rules
Imports GaldeLio.MyriadMediaEngineCore5

Namespace Schedule
Partial Public Class Storage
    Implements INotifyPropertyChanged

#Region "Clocks"

    ''' <summary>
    ''' asynchronously reads a Clock object
    ''' </summary>
    ''' <param name="clockReference">unique prime key for Clock</param>
    ''' <param name="attributesStationId">the station for which attributes will be read</param>
    ''' <param name="expandClockInClock">should sub-clocks be expanded?</param>
    ''' <param name="silentMode">if TRUE, then don't show splash screen</param>
    ''' <param name="expansionPath">the clocks being expanded above this one (set by the recursion)</param>
    ''' <returns>Clock object</returns>
    Public Async Function ReadClockAsync(
        ByVal clockReference As Integer,
        ByVal attributesStationId As Integer,
        ByVal expandClockInClock As Boolean,
        ByVal silentMode As Boolean,
        Optional ByVal expansionPath As HashSet(Of Integer) = Nothing
        ) As Task(Of Clock)
        Const THIS_PROCEDURE As String = "ReadClockAsync()"

        ' Without a database, or with a reference of zero or less, the method returns Nothing
        ' without opening a connection.
        If _MyriadDatabase Is Nothing Then Return Nothing
        If clockReference <= 0 Then Return Nothing

        Dim clock As Clock

        Try
            Using Connection = Await _MyriadDatabase.GetNewDbConnectionAsync(False)
                clock = Nothing
                Using Command As New SqlCommand("SELECT * FROM Clocks WHERE ClockReference=@clockReference", Connection)
                    Command.Parameters.AddWithValue("@clockReference", clockReference)
                    Try
                        Using Reader As SqlDataReader = Await DatabaseFn.ExecuteReaderRetryAsync(Command, 5, 250)
                            ' Only the first matching row is used, since the reference is the
                            ' table's key.
                            If Await Reader.ReadAsync Then
                                clock = FillClockFromReader(Reader, attributesStationId) ' read first Clock
                                ' If the reader row cannot be turned into a Clock, the whole read
                                ' ends with Nothing.
                                If clock Is Nothing Then Return Nothing
                            End If
                        End Using
                    Catch ex As Exception
                        ReportError($"reading Clock {clockReference}", ex, silentMode)
                        Return Nothing
                    End Try
                End Using

                ' Reached with Nothing when no row matched the reference.
                If clock Is Nothing Then Return Nothing

                ' Rules are read on the same open connection for every clock type, before any
                ' lines are loaded.
                ReadClockScheduleRulesFromConnection(Connection, clock, silentMode)

                ' Clocks of other types are returned with no lines read here.
                If clock.ClockType = Clock.ClockTypeEnum.AdvancedClock Then
                    Using Command As New SqlCommand("SELECT * FROM ClockItems WHERE ClockReference=@ClockReference ORDER BY LineNumber", Connection)
                        Command.Parameters.AddWithValue("@ClockReference", clock.ClockReference)
                        Try
                            Using Reader As SqlDataReader = Await DatabaseFn.ExecuteReaderRetryAsync(Command, 5, 250)
                                Do While Await Reader.ReadAsync
                                    Dim clockItem As LogItem = FillClockLineFromReader(Reader, silentMode)
                                    ' A line that cannot be filled is skipped and the rest of the
                                    ' lines are still read.
                                    If clockItem Is Nothing Then Continue Do

                                    If expandClockInClock = True AndAlso clockItem.ItemType = MyriadItemTypes.Clock Then
                                        ' Information(1) holds the sub-clock's reference; a
                                        ' non-numeric value makes CInt throw, the Catch below
                                        ' reports it, and the whole read returns Nothing.
                                        Dim subClockReference As Integer = CInt(clockItem.Information(1))
                                        Dim subClock As Clock = Nothing
                                        ' The set is created once at the top level and the same
                                        ' instance is passed down every recursive call.
                                        If expansionPath Is Nothing Then expansionPath = New HashSet(Of Integer)
                                        ' The reference is added before recursing and removed
                                        ' after, so it only blocks clocks above this one. For
                                        ' example, clock 10 holding a line for clock 20, which
                                        ' holds a line for 10: reading 10 adds 10, reading 20 then
                                        ' finds 10 in the set and drops that line. Because 10 is
                                        ' removed afterwards, a second line in clock 10 that
                                        ' refers to clock 20 is expanded again.
                                        If subClockReference <> clockReference AndAlso Not expansionPath.Contains(subClockReference) Then
                                            expansionPath.Add(clockReference)
                                            subClock = Await ReadClockAsync(subClockReference, attributesStationId, True, silentMode, expansionPath)
                                            expansionPath.Remove(clockReference)
                                        End If
                                        ' A sub-clock that cannot be read, or is already being
                                        ' expanded, contributes no lines, and the clock line
                                        ' itself is dropped too.
                                        If subClock IsNot Nothing Then
                                            ' The sub-clock's lines, already expanded themselves,
                                            ' are spliced in where the clock line stood.
                                            For Each subClockItem In subClock.ClockItems
                                                clock.ClockItems.Add(subClockItem)
                                            Next
                                        End If
                                    Else
                                        ' Lines are kept unchanged when expansion is off or the
                                        ' line is not a clock.
                                        clock.ClockItems.Add(clockItem)
                                    End If
                                Loop
                            End Using
                        Catch ex As Exception
                            ' Any failure while reading lines discards the partly built clock.
                            ReportError($"reading the lines for Clock '{clock.ClockName}'", ex, silentMode)
                            Return Nothing
                        End Try
                    End Using
                End If

                Return clock
            End Using
        Catch ex As Exception
            ' Also catches failures from opening the connection and from the rules read.
            ReportError($"getting an asynchronous connection to the database to read the Clock {clockReference}", ex, silentMode)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' asynchronously deletes the Clock with the given reference
    ''' </summary>
    ''' <param name="stationId">stationId of Clock owner</param>
    ''' <param name="clockReference">unique prime key for Clock</param>
    ''' <param name="silentMode">if TRUE, then don't show splash screen</param>
    ''' <returns>TRUE if successful; FALSE otherwise</returns>
    Public Async Function DeleteClockAsync(
        ByVal stationId As Integer,
        ByVal clockReference As Integer,
        ByVal silentMode As Boolean
        ) As Task(Of Boolean)
        Const THIS_PROCEDURE As String = "DeleteClockAsync()"

        If _MyriadDatabase Is Nothing Then Return False
        If clockReference <= 0 Then Return False

        Try
            ' The three deletes share one transaction scope; none is kept unless the scope is
            ' completed.
            Using Scope As TransactionScope = DatabaseFn.CreateTransactionScope(System.Transactions.IsolationLevel.ReadCommitted)
                Using Connection = Await _MyriadDatabase.GetNewDbConnectionAsync(False)
                    Dim CommandText = "DELETE FROM [Clocks] WHERE clockReference=@clockReference"
                    Using Command As New SqlCommand(CommandText, Connection)
                        Command.Parameters.Add("@clockReference", SqlDbType.Int).Value = clockReference

                        Try
                            ' Zero affected rows is only logged; the method still goes on to
                            ' delete rules and lines and can return True.
                            If DatabaseFn.ExecuteNonQueryRetry(Command, 5, 10) = 0 Then
                                Append("failed to delete Clock " & clockReference, DebugMode.Normal, DebugIndent.None)
                            End If
                        Catch ex As Exception
                            ReportError($"deleting the Clock {clockReference} from the database", ex, silentMode)
                            Return False
                        End Try

                    End Using

                    ' delete the appropriate rules
                    Using Command As New SqlCommand("DELETE FROM ScheduleRules WHERE StationId=@stationId AND SetType=@SetType AND SetReference=@SetReference", Connection)
                        ' Rules are matched by station, the clock category set type and the clock
                        ' reference as the set reference.
                        Command.Parameters.AddWithValue("@StationId", stationId)
                        Command.Parameters.AddWithValue("@ItemType", 0)
                        Command.Parameters.AddWithValue("@SetType", RuleSet.SetTypeEnum.ClockCategory)
                        Command.Parameters.AddWithValue("@SetReference", clockReference)
                        Try
                            Command.Parameters("@ItemType").Value = MyriadItemTypes.Song
                            DatabaseFn.ExecuteNonQueryRetry(Command, 5, 10)
                            Command.Parameters("@ItemType").Value = MyriadItemTypes.Link
                            DatabaseFn.ExecuteNonQueryRetry(Command, 5, 10)
                        Catch ex As Exception
                            ReportError($"deleting the Rules for Clock {clockReference} from the database", ex, silentMode)
                            Return False
                        End Try
                    End Using

                    ' Lines are deleted last, inside the same transaction as the header and rules.
                    CommandText = "DELETE FROM [ClockItems] WHERE clockReference=@clockReference"
                    Using Command As New SqlCommand(CommandText, Connection)
                        Command.Parameters.Add("@clockReference", SqlDbType.Int).Value = clockReference

                        Try
                            DatabaseFn.ExecuteNonQueryRetry(Command, 5, 10)
                        Catch ex As Exception
                            ReportError($"deleting the Clock {clockReference} from the database", ex, silentMode)
                            Return False
                        End Try
                    End Using
                End Using

                ' Only reached when no step returned early; an early Return False disposes the
                ' scope without Complete, which rolls the transaction back.
                Scope.Complete()
                Return True
            End Using

        Catch ex As Exception
            ' Also reached when creating the scope or opening the connection fails.
            ReportError($"getting a connection to the database to delete the Clock {clockReference}", ex, silentMode)
            Return False
        End Try

    End Function

#End Region

End Class
End Namespace
