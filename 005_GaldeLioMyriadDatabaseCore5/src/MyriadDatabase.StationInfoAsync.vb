' Reads station rows from the Stations table into StationInfo objects, either a single station by
' id or an ordered list filtered by type and enabled state. Both methods open a new connection
' through GetNewDbConnectionAsync, build a parameterised SqlCommand, and map each row with
' SafeItem and a fallback value per column. Nested Try blocks separate failures opening the
' connection, building the command and reading rows, and each is reported through
' ___BRDebug.ReportError with the caller's silentMode flag. The single read returns Nothing on any
' failure, while the list read still returns whatever rows it gathered if reading fails.
#Region "Imports"

Imports System.Data.SqlClient
Imports System.Transactions

#End Region

Partial Public Class MyriadDatabase
    Inherits MyriadDatabaseBase

#Region "Public Functions"

    ''' <summary>
    ''' Asynchronous function to read a station from the database
    ''' </summary>
    ''' <param name="stationId">The stationId to read</param>
    ''' <returns>The station information</returns>
    Public Async Function ReadStationInfoAsync(ByVal stationId As Integer, silentMode As Boolean) As Task(Of StationInfo)

        ' Traces entry with the requested id; the matching ExitMethod2 sits in the outer Finally
        ' so it runs on every return path, including the early Return of a found station.
        ___BRDebug.EnterMethod2(DebugMode.Normal, $"stationid:{stationId.ToString}")

        Try
            Using dbConnection = Await GetNewDbConnectionAsync(False)
                Try

                    Using dbCommand = New SqlCommand("SELECT TOP 1 StationId,StationName,StationType,StationReference,ParentStationId,UseParentStationSettings,IsEnabled,IsTrainingStation FROM Stations WHERE StationId=@stationId", dbConnection)
                        Try

                            ' The id is bound as a parameter rather than concatenated into the SQL
                            ' text.
                            dbCommand.Parameters.AddWithValue("@stationid", stationId)

                            ' Runs through DatabaseFn.ExecuteReaderRetryAsync with its count and
                            ' delay arguments, unlike the list method, which calls
                            ' ExecuteReaderAsync directly.
                            Using dataReader As SqlDataReader = Await DatabaseFn.ExecuteReaderRetryAsync(dbCommand, 5, 250)

                                ' Only the first row is read, and TOP 1 limits the result to one
                                ' row anyway; when no row matches, control drops past this block
                                ' to the Nothing return.
                                If Await dataReader.ReadAsync() = True Then

                                    ' Each column falls back to the value passed to SafeItem, so
                                    ' for example StationType falls back to Playout, IsEnabled to
                                    ' True and IsTrainingStation to False.
                                    Dim stationInfo = New StationInfo With {
                                        .StationId = SafeItem(Of Integer)(dataReader, "StationId", 0),
                                        .StationName = SafeItem(dataReader, "StationName", ""),
                                                .StationType = SafeItem(Of Global.GaldeLio.MyriadDatabaseCore5.StationInfo.StationTypeEnum)(dataReader, "StationType", Global.GaldeLio.MyriadDatabaseCore5.StationInfo.StationTypeEnum.Playout),
                                                .StationReference = SafeItem(dataReader, "StationReference", ""),
                                                .IsEnabled = SafeItem(Of Boolean)(dataReader, "IsEnabled", True),
                                                .IsTrainingStation = SafeItem(Of Boolean)(dataReader, "IsTrainingStation", False)
                                    }

                                    'This is an added complication with the StationInfo Class implementing the ParentStationId property as a Nullable...

                                    If SafeItem(dataReader, "ParentStationId", CType(Nothing, String)) IsNot Nothing Then
                                        ' Reached only when ParentStationId, read as a string, is
                                        ' not Nothing, so a station with no parent leaves both
                                        ' ParentStationId and UseParentStationSettings as
                                        ' StationInfo sets them.
                                        stationInfo.ParentStationId = SafeItem(Of Integer)(dataReader, "ParentStationId", 0)
                                        stationInfo.UseParentStationSettings = SafeItem(Of Boolean)(dataReader, "UseParentStationSettings", True)
                                    End If

                                    Dim returnMessage = $"Returning: '{stationInfo.ToString}'"
                                    ___BRDebug.Append(returnMessage, DebugMode.Normal, DebugIndent.None)

                                    Return stationInfo


                                End If

                                '...if we get here then no Station has been found.
                                Dim message = $"failed: No Station Info found for stationId {stationId}"
                                ___BRDebug.Append(message, DebugMode.Normal, DebugIndent.None)

                                ' Returning Nothing here means the query succeeded but found no
                                ' station, which callers cannot tell apart from a failure, since
                                ' every Catch also returns Nothing.
                                Return Nothing

                            End Using

                        Catch ex As Exception
                            ' Errors while executing or reading are reported here; the Using
                            ' blocks still dispose the reader, command and connection as the
                            ' exception unwinds.
                            ___BRDebug.ReportError("reading the Station Information from the database", ex, silentMode)
                            Return Nothing
                        End Try
                    End Using

                Catch ex As Exception
                    ___BRDebug.ReportError("creating a SQL Command to read the Station Information from the database", ex, silentMode)
                    Return Nothing
                End Try
            End Using

        Catch ex As Exception
            ___BRDebug.ReportError("opening a connection to the database to read the Station Information ", ex, silentMode)
            Return Nothing
        Finally
            ' Runs after every Return above, whether a station, Nothing or an error result.
            ___BRDebug.ExitMethod2(DebugMode.Normal, "")
        End Try

    End Function

    ''' <summary>
    ''' Returns a List of StationInfos
    ''' </summary>
    ''' <param name="stationType">Optional Station Type to filter on</param>
    ''' <param name="isEnabledState">Optional enabled state to filter on</param>
    Public Overrides Async Function ReadStationInfosAsync(stationType As StationInfo.StationTypeEnum?, isEnabledState As Boolean?, silentMode As Boolean) As Task(Of List(Of StationInfo))

        ___BRDebug.EnterMethod2(DebugMode.Normal, "")

        Try
            Using dbConnection As SqlConnection = Await GetNewDbConnectionAsync(False)
                Try

                    ' Created before the command so that the list can still be returned if the
                    ' read fails partway through.
                    Dim stationInfos = New List(Of StationInfo)

                    'The SQL command string...
                    Dim sqlCommandString = "SELECT StationId,StationName,StationType,StationReference,ParentStationId,UseParentStationSettings,IsEnabled,IsTrainingStation FROM Stations WHERE StationId>=0 "

                    ' The fixed StationId>=0 clause lets each optional filter be appended with AND
                    ' whether or not the other is present, e.g. both filters give "WHERE
                    ' StationId>=0 AND StationType=@StationType AND IsEnabled=@IsEnabled".
                    If stationType IsNot Nothing Then
                        sqlCommandString = $"{sqlCommandString} AND StationType=@StationType"
                    End If

                    If isEnabledState IsNot Nothing Then
                        sqlCommandString = $"{sqlCommandString} AND IsEnabled=@IsEnabled"
                    End If


                    ' Rows come back in ascending StationId order, which is the order they are
                    ' added to the list.
                    Using dbCommand = New SqlCommand($"{sqlCommandString} ORDER BY Stationid ASC", dbConnection)
                        Try

                            If stationType IsNot Nothing Then
                                ' The enum is sent as its integer value, matching how StationType
                                ' is stored and compared in the WHERE clause.
                                dbCommand.Parameters.AddWithValue("@StationType", CInt(stationType.Value))
                            End If

                            If isEnabledState IsNot Nothing Then
                                ' The Boolean filter is sent as 1 or 0, so isEnabledState False
                                ' gives @IsEnabled=0 and returns only disabled stations.
                                dbCommand.Parameters.AddWithValue("@IsEnabled", If(isEnabledState.Value, 1, 0))
                            End If

                            Using dataReader As SqlDataReader = Await dbCommand.ExecuteReaderAsync()

                                While Await dataReader.ReadAsync()

                                    Dim stationInfo = New StationInfo With {
                                        .StationId = SafeItem(Of Integer)(dataReader, "StationId", 0),
                                        .StationName = SafeItem(dataReader, "StationName", ""),
                                                .StationType = SafeItem(Of Global.GaldeLio.MyriadDatabaseCore5.StationInfo.StationTypeEnum)(dataReader, "StationType", Global.GaldeLio.MyriadDatabaseCore5.StationInfo.StationTypeEnum.Playout),
                                                .StationReference = SafeItem(dataReader, "StationReference", ""),
                                                .IsEnabled = SafeItem(Of Boolean)(dataReader, "IsEnabled", True),
                                                .IsTrainingStation = SafeItem(Of Boolean)(dataReader, "IsTrainingStation", False)
                                    }

                                    'This is an added complication with the StationInfo Class implementing the ParentStationId property as a Nullable...

                                    If SafeItem(dataReader, "ParentStationId", CType(Nothing, String)) IsNot Nothing Then
                                        ' Same nullable handling as the single read: the parent id
                                        ' and its settings flag are set only when the parent
                                        ' column holds a value.
                                        stationInfo.ParentStationId = SafeItem(Of Integer)(dataReader, "ParentStationId", 0)
                                        stationInfo.UseParentStationSettings = SafeItem(Of Boolean)(dataReader, "UseParentStationSettings", True)
                                    End If

                                    stationInfos.Add(stationInfo)

                                End While
                            End Using

                        Catch ex As Exception
                            ' The error is swallowed here, so execution continues to the Return
                            ' below with the stations read before the failure, or an empty list.
                            ___BRDebug.ReportError("reading the Station Information from the database", ex, silentMode)
                        End Try
                    End Using

                    Return stationInfos

                Catch ex As Exception
                    ___BRDebug.ReportError("creating a SQL Command to read the Station Information from the database", ex, silentMode)
                    ' Nothing is returned only when the connection or command stage fails, unlike
                    ' a read failure, which yields a list.
                    Return Nothing
                End Try

            End Using

        Catch ex As Exception
            ___BRDebug.ReportError("opening a connection to the database to read the Station Information ", ex, silentMode)
            Return Nothing
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Normal, "")
        End Try

    End Function


#End Region


End Class
