' Reads and updates the rule sets stored per station in the StationRules table. The two read
' methods run a parameterised SELECT and turn each row into a StationRulesInformation through
' FillStationRulesFromReader: one returns a single rule set found by name, the other returns every
' rule set of a station sorted by name. SetStationRulesAsDefaultAsync marks one rule set as the
' station's default with a single UPDATE. Each method opens and disposes its own connection and
' needs _MyriadDatabase to be set. Failures go to ReportError, with silentMode passed through, and
' the method then returns Nothing or False instead of throwing.
Imports System.ComponentModel
Imports System.Threading.Tasks
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Data
Imports GaldeLio.MyriadDatabaseCore5.Schedule
Imports GaldeLio.MyriadDatabaseCore5.Schedule.Items
Imports GaldeLio.MyriadDatabaseCore5.Schedule.Presenters
Imports GaldeLio.MyriadDatabaseCore5.Schedule.Rules
Imports GaldeLio.MyriadDatabaseCore5.Storage
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.Configuration
Imports GaldeLio.MyriadMediaEngineCore5.Schedule
Imports Prism.Events
Imports GaldeLio.Common5.Logging
Imports System.Data.SqlClient
Imports System.Data

Namespace Schedule
Partial Public Class Storage
    Implements INotifyPropertyChanged

#Region "Station Rules - General information"


    ''' <summary>
    ''' Loads the specified rule information from the database and returns the rule object
    ''' </summary>
    ''' <param name="stationId"></param>
    ''' <param name="rulesName"></param>
    ''' <param name="silentMode"></param>
    ''' <returns></returns>
    Friend Async Function ReadStationRulesInformationByNameAsync(stationId As Integer, rulesName As String, silentMode As Boolean) As Task(Of StationRulesInformation)
        ' With no database object the caller gets Nothing, which is the same result as a missing
        ' row or a failed read.
        If _MyriadDatabase Is Nothing Then Return Nothing

        ' Get a connection and read the rules with the given name for the station
        Try

            ' Both the connection and the command sit in one Using block, so both are disposed on
            ' every return path, including the early returns inside.
            Using writingConnection As SqlConnection = Await _MyriadDatabase.GetNewDbConnectionAsync(False), _
                readingCommand As SqlCommand = New SqlCommand("SELECT TOP 1 RulesReference,StationId,RulesName,IsDefault FROM StationRules WHERE StationId=@stationId and RulesName=@RulesName", writingConnection)

                readingCommand.Parameters.AddWithValue("@stationid", stationId)
                readingCommand.Parameters.AddWithValue("@rulesName", rulesName)

                ' This inner Try is separate from the outer one so that a failed query is reported
                ' with a different message from a failed connection.
                Try
                    ' Get the items data reader
                    Using sdr As SqlDataReader = Await DatabaseFn.ExecuteReaderRetryAsync(readingCommand, 5, 250)

                        ' Fill the station rules information from the current record in the reader
                        If Await sdr.ReadAsync Then

                            ' Because the query uses TOP 1, at most one row is read, even if the
                            ' station has several rule sets with the same name.
                            Dim itemInformation As New StationRulesInformation
                            ' If the fill reports failure, execution falls through to the Nothing
                            ' below, just as when no row matched.
                            If FillStationRulesFromReader(itemInformation, sdr) = True Then
                                Return itemInformation
                            End If
                        End If

                        Return Nothing

                    End Using
                Catch ex As Exception
                    ' The exception does not reach the caller; ReportError decides from silentMode
                    ' how it is surfaced.
                    ReportError($"reading Station Rule information with the name '{rulesName}' for station {stationId}", ex, silentMode)
                    Return Nothing
                End Try

            End Using

        Catch ex As Exception
            ReportError($"getting an asynchronous connection to the database to read Station Rule information for {rulesName} for Station {stationId}", ex, silentMode)
            Return Nothing
        End Try


    End Function


    ''' <summary>
    ''' Loads all the rule information for the station from the database and returns the list of rule objects
    ''' </summary>
    ''' <param name="stationId"></param>
    ''' <param name="silentMode"></param>
    ''' <returns></returns>
    Public Async Function ReadStationRulesInformationAsync(stationId As Integer, silentMode As Boolean) As Task(Of List(Of StationRulesInformation))
        ' Returning Nothing here and on errors lets the caller tell a failure apart from a station
        ' with no rules, which gives an empty list.
        If _MyriadDatabase Is Nothing Then Return Nothing

        ' Get a connection and read all the rules for the station
        Try

            Using writingConnection As SqlConnection = Await _MyriadDatabase.GetNewDbConnectionAsync(False), _
                readingCommand As SqlCommand = New SqlCommand("SELECT RulesReference,StationId,RulesName,IsDefault FROM StationRules WHERE StationId=@stationId Order by RulesName", writingConnection)

                readingCommand.Parameters.AddWithValue("@stationid", stationId)

                ' The list is created before the read, so a station with no matching rows still
                ' gets a non-null empty list.
                Dim informationList As New List(Of StationRulesInformation)

                Try
                    ' Get the items data reader
                    Using sdr As SqlDataReader = Await DatabaseFn.ExecuteReaderRetryAsync(readingCommand, 5, 250)

                        ' Fill the station rules information from the current record in the reader
                        While Await sdr.ReadAsync

                            ' Rows whose fill fails are skipped without a report, so the list can
                            ' hold fewer items than the query returned. Rows that are kept stay in
                            ' RulesName order.
                            Dim itemInformation As New StationRulesInformation
                            If FillStationRulesFromReader(itemInformation, sdr) = True Then
                                informationList.Add(itemInformation)
                            End If
                        End While

                        Return informationList

                    End Using
                Catch ex As Exception
                    ReportError($"reading all Station Rule information for station {stationId}", ex, silentMode)
                    Return Nothing
                End Try

            End Using

        Catch ex As Exception
            ReportError($"getting an asynchronous connection to the database to read all Station Rule information for Station {stationId}", ex, silentMode)
            Return Nothing
        End Try

    End Function

#End Region

#Region "Station Rules set default"

    ''' <summary>
    ''' Returns True when at least one StationRules row of the station was updated, and False when
    ''' no rows were affected, there is no database object, or an exception occurs.
    ''' </summary>
    Public Async Function SetStationRulesAsDefaultAsync(stationId As Integer, rulesReference As Integer, silentMode As Boolean) As Task(Of Boolean)
        Const methodName As String = NameOf(SetStationRulesAsDefaultAsync)

        EnterMethod2(DebugMode.Normal, $"StationId: {stationId}, rulesReference: {rulesReference}", methodName)

        If _MyriadDatabase Is Nothing Then
            ExitMethod2(DebugMode.Normal, "No database object", methodName)
            Return False
        End If

        ' Get a connection and write the new default rules into the database
        Try
            ' Unlike the read methods, this one opens its connection synchronously.
            Using writingConnection As SqlConnection = _MyriadDatabase.GetNewDbConnection(False)
                ' A single statement clears the old default and sets the new one, so there is no
                ' step between the two. For example, if station 3 has references 10, 11 and 12 and
                ' rulesReference is 11, rows 10 and 12 get 0 and row 11 gets 1. That affects 3
                ' rows, so the method returns True.
                Const sqlText As String = "UPDATE [StationRules]" & vbCrLf &
                      "SET [IsDefault] = IIF([StationRules].[RulesReference]=@RulesReference,1,0) " & vbCrLf &
                      "WHERE StationId=@StationId"
                Append($"Trying to Set default StationRules for station {stationId} to {rulesReference}", DebugMode.Normal, DebugIndent.None)

                Using writingCommand As New SqlCommand(sqlText, writingConnection)

                    ' The parameters are typed explicitly as Int rather than being inferred from
                    ' the value.
                    writingCommand.Parameters.Add("@RulesReference", SqlDbType.Int).Value = rulesReference
                    writingCommand.Parameters.Add("@StationId", SqlDbType.Int).Value = stationId

                    Try
                        Dim rowsAffected As Integer = Await writingCommand.ExecuteNonQueryAsync
                        ' Any row of the station counts as affected, so a rulesReference that
                        ' belongs to none of its rules still returns True after setting every
                        ' IsDefault to 0. Zero rows means the station has no rules at all.
                        If rowsAffected = 0 Then
                            ' nothing to write
                        ElseIf rowsAffected > 0 Then
                            Return True
                        End If
                        Return False

                    Catch ex As Exception
                        ReportError($"setting the new default StationRules for Station {stationId}", ex, silentMode)
                        ExitMethod2(DebugMode.Normal, "Failed to write (with exception)", methodName)
                        Return False
                    End Try

                End Using

            End Using

        Catch ex As Exception
            ReportError($"getting a connection to the database to set the new default StationRules for Station {stationId}", ex, silentMode)
            ExitMethod2(DebugMode.Normal, "Failed to connect (with exception)", methodName)
            Return False
        End Try

    End Function

#End Region


End Class

End Namespace
