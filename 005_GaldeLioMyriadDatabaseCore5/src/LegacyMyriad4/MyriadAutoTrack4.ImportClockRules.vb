' Reads rule data from an external SQL database and converts it for local storage. One method
' returns a map of global rule set references to descriptions. The other imports clock rule sets
' in two passes over one connection. The first pass collects each clock rule reference whose
' "reference: description" name is not already a station rules set. The second pass seeds each set
' from the default global rules, merges in its clock rules and writes it. Failures become result
' objects, and message boxes appear only when silentMode is False.
Imports System.Data.SqlClient
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore5.Schedule.Rules

Namespace LegacyMyriad4
Partial Public Class MyriadAutoTrack4
    '''<summary> Read the list of Global Rules present in the AT Db </summary>
    Public Shared Async Function ReadGlobalRulesNamesAsync(sqlConnSettings As SqlConnectionSettings, dbName As String, silentMode As Boolean) As Task(Of ObjectResult(Of Dictionary(Of String, String)))
        EnterMethod2(DebugMode.Normal, "")
        If sqlConnSettings Is Nothing Then
            ExitMethod2(DebugMode.Normal, "No sqlConn Info")
            ' Invalid arguments return Nothing rather than a failure result, so callers must test
            ' for Nothing as well as for failure.
            Return Nothing
        End If
        If String.IsNullOrWhiteSpace(dbName) Then
            ExitMethod2(DebugMode.Normal, "No DB Name")
            Return Nothing
        End If

        Dim names = New Dictionary(Of String, String)
        Try
            ' Reader, command and connection are disposed in reverse order when the block ends.
            Using connection = Await sqlConnSettings.GetDatabaseConnectionAsync(dbName, silentMode),
                cmdGlobals = New SqlCommand("SELECT * FROM GlobalRules order by Description", connection),
                reader = Await cmdGlobals.ExecuteReaderAsync
                Do While Await reader.ReadAsync
                    ' Keys are the Reference column, so a repeated reference overwrites the
                    ' earlier entry. Because rows come in Description order, the later description
                    ' wins. Missing values fall back to "".
                    names(SafeItem(reader, "Reference", "")) = SafeItem(reader, "Description", "")
                Loop
            End Using
        Catch ex As Exception
            ' Any exception from opening, querying or reading ends here, and no partially filled
            ' dictionary is returned.
            Dim msg = ReportError($"opening a connection to the Myriad v4/SE database '{dbName}'", ex, silentMode)
            ExitMethod2(DebugMode.Normal, "Failed to open AT db")
            Return New ObjectResult(Of Dictionary(Of String, String))(msg, ex)
        End Try
        Return New ObjectResult(Of Dictionary(Of String, String))(names)
    End Function

    Public Shared Async Function ImportClockRulesFromAutoTrackAsync(database As MyriadDatabase, stationId As Integer, schedulePlusEnabled As Boolean, dbName As String, silentMode As Boolean) As Task(Of BooleanResult)
        EnterMethod2(DebugMode.Normal, "")
        If database?.FileLocations?.SqlConnectionSettings Is Nothing Then
            ExitMethod2(DebugMode.Normal, "No database/connection settings")
            Return New BooleanResult(False, "No database/connection settings")
        End If
        If String.IsNullOrWhiteSpace(dbName) Then
            ExitMethod2(DebugMode.Normal, "No DB Name")
            Return New BooleanResult(False, "No database name")
        End If

        Try
            ' The connection is always opened with silent set to True, so connection errors arrive
            ' in the Catch below and are reported under the caller's silentMode.
            Using connection = Await database.FileLocations.SqlConnectionSettings.GetDatabaseConnectionAsync(dbName, True)
                ' Every imported set is seeded from this default global rules setting, so a blank
                ' value stops the import before any rows are read.
                Dim defaultGlobalRules = ReadSettingFromDatabase(connection, "Schedule.DefaultGlobalRules", "", True)
                If String.IsNullOrWhiteSpace(defaultGlobalRules) Then
                    Dim error1 = New BooleanResult(False, "The Default Global Rules set cannot be found in the AutoTrack Database so the Clock Rules cannot be imported as they need to be merged with the default Global Rules during import")
                    If Not silentMode Then
                        MessageBox.Show(error1.FailMessage, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    End If
                    Return error1
                End If

                'Read in Clock rules reference and description and then read each from the DB and 
                ' compare names with existing Rules in SE, if it doesn't exist then write the Station Rules object to the local DB
                Dim atReferenceDescription = New Dictionary(Of String, StationRules)
                Dim sqlRules = "SELECT reference,description FROM ClockRules"
                Using command = New SqlCommand(sqlRules, connection),
                    reader = Await command.ExecuteReaderAsync
                    Dim reference As String, description As String
                    Do While Await reader.ReadAsync
                        reference = SafeItem(reader, "Reference", "")
                        ' The string comparison is True only for a non-empty reference, so rows
                        ' with a blank or missing reference are skipped.
                        If reference > "" Then
                            ' For example, reference "R1" with description "Morning" gives "R1:
                            ' Morning". This name is checked for duplicates and becomes the rules
                            ' name.
                            description = reference & ": " & SafeItem(reader, "Description", "")
                            'Check if exists
                            Dim existingStationRules = Await database.ScheduleStorage.ReadStationRulesInformationByNameAsync(stationId, description, silentMode)
                            ' In silent mode a name clash is skipped without asking. Otherwise,
                            ' answering No (the default) aborts the whole import; nothing has been
                            ' written yet because all writes happen after this loop.
                            If existingStationRules IsNot Nothing Then
                                If Not silentMode Then
                                    Dim result = MessageBox.Show($"There is already a Station Rules set called '{description}', so it will not be imported, do you want to continue with the process?",
                                                             GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)
                                    If result = MessageBoxResult.No Then
                                        ExitMethod2(DebugMode.Normal, $"Rules '{description}' already exists")
                                        Return New BooleanResult(False, $"Station Rules set '{description}' already exists")
                                    End If
                                End If
                                ' Jumps to the label just before Loop, so the clashing row is
                                ' skipped and reading continues with the next row.
                                GoTo CheckNextRecord
                            End If
                            'Create new rules object for writing to the local DB
                            Dim newRules = database.ScheduleStorage.GetNewStationRules(stationId, schedulePlusEnabled, False)
                            newRules.RulesName = description

                            ' Add throws on a repeated reference, and the outer Catch then fails
                            ' the whole import.
                            atReferenceDescription.Add(reference, newRules)
                        End If
CheckNextRecord:
                    Loop
                End Using
                ' This also covers the case where every row was blank or skipped because its name
                ' already existed.
                If atReferenceDescription.Count = 0 Then
                    ExitMethod2(DebugMode.Normal, "No rules to import")
                    Return New BooleanResult(False, "There were no Clock Rules to import")
                End If

                'Now populate these records from AT data
                For Each kvp In atReferenceDescription
                    ' Fills the new set from the global rules. A False result stops the loop, but
                    ' sets written in earlier iterations remain. A Nothing result makes the
                    ' comparison Nothing, so the loop carries on.
                    Dim reqAt = Await ReadAutoTrackGlobalRulesAsync(database, schedulePlusEnabled, connection, defaultGlobalRules, kvp.Value, silentMode)
                    If reqAt?.Result = False Then Return reqAt
                    ' If no clock rules come back, the set is neither merged nor written and is
                    ' dropped without any message.
                    Dim reqClock = Await ReadClockRulesSetFromATInternalAsync(kvp.Key, connection, silentMode)
                    'Merge in the ATClock rules
                    If reqClock?.Result IsNot Nothing Then
                        MergeClockRulesIntoStationRules(reqClock.Result, kvp.Value, schedulePlusEnabled)
                        ' A failed write stops the remaining imports, while sets already written
                        ' stay in the database.
                        If Not database.ScheduleStorage.WriteStationRules(kvp.Value, silentMode) Then
                            ExitMethod2(DebugMode.Normal, "Failed to write Station Rules")
                            Return New BooleanResult(False, $"Failed to write Station Rules '{kvp.Key}' to the database")
                        End If
                    End If
                Next
                Return New BooleanResult(True)
            End Using
        Catch ex As Exception
            ' The message mentions opening a connection, but it is used for any exception raised
            ' anywhere in the block.
            Dim msg = ReportError($"opening a connection to the Myriad v4/SE database '{dbName}'", ex, silentMode)
            Append("Failed to open AT db", DebugMode.Normal, DebugIndent.None)
            Return New BooleanResult(False, msg)
        Finally
            ' Runs on every path out of the Try, including the early returns inside the Using
            ' block.
            ExitMethod2(DebugMode.Normal, "")
        End Try
    End Function

End Class
End Namespace
