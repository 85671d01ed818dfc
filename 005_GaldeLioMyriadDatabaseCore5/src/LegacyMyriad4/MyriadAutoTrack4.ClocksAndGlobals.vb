' Reads clock rule references and descriptions from a legacy rules database. It also imports one
' clock rule set and one global rule set from that database into a new station rules object, which
' is then written to schedule storage. ReadClockRulesNamesAsync is a standalone lookup.
' ImportClockAndGlobalRulesAsStationRulesAsync opens one connection and uses it for the global
' rules read, the clock rules set read, the in-memory merge and the final write, in that order.
' Both methods report failures through result objects instead of throwing, and wrap their work in
' DebugEnterMethod and DebugExitMethod calls.
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore5.LegacyMyriad4
Imports GaldeLio.MyriadDatabaseCore5.ScheduleInformation
Imports GaldeLio.MyriadDatabaseCore5.Schedule
Imports GaldeLio.MyriadDatabaseCore5.Schedule.Rules
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Runtime.CompilerServices

Namespace LegacyMyriad4
    Partial Public Class MyriadAutoTrack4

#Region "Import from Myriad v4 'Clocks and Globals'"
        ''' <summary>
        ''' Returns an ObjectResult holding a dictionary that maps each clock rule Reference to its
        ''' Description; callers must handle a Nothing return as well as a failed result.
        ''' </summary>
        Public Shared Async Function ReadClockRulesNamesAsync(
            sqlConnSettings As SqlConnectionSettings,
            dbName As String,
            silentMode As Boolean) _
            As Task(Of ObjectResult(Of Dictionary(Of String, String)))

            DebugEnterMethod()
            ' Missing settings give Nothing rather than a failed ObjectResult, the same as a blank
            ' database name below.
            If sqlConnSettings Is Nothing Then DebugExitMethod("No sqlConn Info") : Return Nothing

            '***********************************************************************************
            'function to read the Reference and Description fields into a dictionary
            'is nothing in the event of a missing connection or database name
            '***********************************************************************************

            If String.IsNullOrWhiteSpace(dbName) Then
                DebugExitMethod("No DB Name")
                Return Nothing
            End If

            Dim rulesNamesDictionary As New Dictionary(Of String, String)
            Try
                ' The connection and the command are both disposed when this block ends, including
                ' when reading throws.
                Using sqlConnAT As SqlConnection = Await sqlConnSettings.GetDatabaseConnectionAsync(dbName, silentMode),
                    sqlCommReadATs As New SqlCommand("SELECT * FROM ClockRules order by Description", sqlConnAT)

                    Using sqlReader As SqlDataReader = Await sqlCommReadATs.ExecuteReaderAsync
                        While Await sqlReader.ReadAsync
                            ' Indexer assignment is used rather than Add, so a duplicate Reference
                            ' does not throw; the row read last, in Description order, supplies
                            ' the Description that is kept.
                            rulesNamesDictionary(DatabaseFn.SafeItem(sqlReader, "Reference", "")) = DatabaseFn.SafeItem(sqlReader, "Description", "")
                        End While
                    End Using
                End Using

            Catch ex As Exception
                ' This catch also covers failures while running the query and reading rows, not
                ' only opening the connection, so the message can name the wrong stage.
                Dim message As String = ReportError($"opening a connection to the Myriad v4/SE database '{dbName}'", ex, silentMode)
                DebugExitMethod("Failed to open AT db")
                Return New ObjectResult(Of Dictionary(Of String, String))(message, ex)
            End Try

            ' An empty dictionary is still a successful result when the table has no rows.
            Return New ObjectResult(Of Dictionary(Of String, String))(rulesNamesDictionary)

        End Function
        ''' <summary>
        ''' Builds new station rules for stationId from the named global and clock rule sets in the
        ''' source database and writes them; a failed BooleanResult carries a message, an exception,
        ''' or both.
        ''' </summary>
        Public Shared Async Function ImportClockAndGlobalRulesAsStationRulesAsync(database As MyriadDatabase,
                                                                           stationId As Integer,
                                                                           schedulePlusEnabled As Boolean,
                                                                           autoTrackDbName As String, 'the source
                                                                           clockRulesReference As String,
                                                                           globalRulesReference As String,
                                                                           newRulesName As String) _
                                                                          As Task(Of BooleanResult)

            DebugEnterMethod()
            ' The null-conditional chain turns a Nothing database or FileLocations into the same
            ' failure as missing connection settings.
            If database?.FileLocations?.SqlConnectionSettings Is Nothing Then
                DebugExitMethod("No database/connection settings")
                Return New BooleanResult(False, "No database/connection settings")
            End If

            '***********************************************************************************
            'function to read the clock rules for the specified clock (Reference) from AutoTrack and any
            'global rules from AutoTrack into the station rules
            'return true if completed successfully, otherwise false
            '***********************************************************************************

            If String.IsNullOrWhiteSpace(autoTrackDbName) Then DebugExitMethod("No DB Name") : Return New BooleanResult(False, "No database name")
            ' Both references are required; a blank one fails here, before any connection is
            ' opened.
            If String.IsNullOrWhiteSpace(clockRulesReference) OrElse String.IsNullOrWhiteSpace(globalRulesReference) Then
                DebugExitMethod("No Reference supplied")
                Return New BooleanResult(False, "No Reference supplied")
            End If

            Try
                ' This one connection is shared by the global and clock rule reads below, and it
                ' is disposed on every return from inside this block.
                Using sqlConnAT As SqlConnection = Await database.FileLocations.SqlConnectionSettings.GetDatabaseConnectionAsync(autoTrackDbName, True)

                    '*************************************************************************
                    'Read in global rules into Station table
                    '*************************************************************************
                    Dim stationRules As StationRules = database.ScheduleStorage.GetNewStationRules(stationId, schedulePlusEnabled, False)

                    '*************************************************************************
                    'add the Rules Name to the StationRules
                    If newRulesName > "" Then
                        ' A Nothing newRulesName compares as an empty string, so it gets the
                        ' generated name; a whitespace-only name is greater than "" and is used
                        ' unchanged. For references "A" and "B" the generated name is 'A' Clock
                        ' Rules and 'B' Global Rules.
                        stationRules.RulesName = newRulesName
                    Else
                        stationRules.RulesName = $"'{clockRulesReference}' Clock Rules and '{globalRulesReference}' Global Rules"
                    End If

                    '*************************************************************************
                    'Read the global rules (these must be fully read before the clock rules to avoid duplicate write errors with the clock matching ClockRulesID...)
                    Dim globalRulesResult As BooleanResult = Await ReadAutoTrackGlobalRulesAsync(database, schedulePlusEnabled, sqlConnAT, globalRulesReference, stationRules, True)
                    ' If the global read returns Nothing, this comparison yields Nothing, which If
                    ' treats as false, so the import goes on to the clock rules.
                    If globalRulesResult?.Result = False Then
                        Return globalRulesResult

                    Else
                        ' V3.06.30 understand the list of rules to be imported and upgrade from the Myriad v4 format if necessary
                        Dim clockRulesSetResult As ObjectResult(Of ClockRulesSet) = Await ReadClockRulesSetFromATInternalAsync(clockRulesReference, sqlConnAT, True)
                        ' A Nothing result object and a result holding no set are handled the same
                        ' way below.
                        Dim clockRulesSet As ClockRulesSet = clockRulesSetResult?.Result
                        If clockRulesSet Is Nothing Then
                            DebugAppend("Clock Rules were not read")
                            ' The exception and fail message come from the clock rules read; both
                            ' are Nothing when that read returned no result object.
                            Return New BooleanResult(False, clockRulesSetResult?.Exception) With {.FailMessage = clockRulesSetResult?.FailMessage}
                        Else
                            'Add the clock rules to the global rules in stationRules in memory
                            'it must be completed to avoid duplicate write errors
                            MergeClockRulesIntoStationRules(clockRulesSet, stationRules, schedulePlusEnabled)

                            '************************
                            'now write out the StationRules
                            If database.ScheduleStorage.WriteStationRules(stationRules, True) = False Then
                                ' The write happens only after the merge, so both rule sets are
                                ' stored together in a single call.
                                DebugAppend("Failed to write Station Rules")
                                Return New BooleanResult(False, $"Failed to write Station Rules '{stationRules.RulesName}' to the database")
                            Else
                                Return New BooleanResult(True)
                            End If

                        End If
                    End If

                End Using
            Catch ex As Exception
                ' ReportError runs in silent mode here whatever the caller wants, and the text it
                ' returns becomes the fail message.
                Return New BooleanResult(False, ex) With {.FailMessage = ReportError("opening a connection to the Myriad v4/SE database to import information from", ex, True)}
            Finally
                ' Runs on every path out of the Try, including the returns inside it, which do not
                ' call DebugExitMethod themselves.
                DebugExitMethod()
            End Try

        End Function

#End Region


    End Class

End Namespace
