Imports System.ComponentModel.Design
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Transactions
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5.PlaylistOperations
Imports GaldeLio.MyriadDatabaseCore5.DBLibraryDataTableAdapters
Imports GaldeLio.MyriadMediaEngineCore5

Partial Public Class MyriadDatabase
    Inherits MyriadDatabaseBase

#Region "Location Info"
    ''' <summary>Reads the Locations from the location info table NOTE: For use by the TCP server ONLY</summary>
    Public Async Function ReadLocationInfosAsync(params As ReadLocationParams) As Task(Of List(Of LocationInfo))
        '############################################################################
        '## FUNCTIONALITY:
        '##    This reads from the locations table in the database.
        '##    
        '##
        '## MAINTENANCE HISTORY:
        '##    2020/01/16 -  First implementation
        '##
        '############################################################################
        EnterMethod2(DebugMode.Normal, "", "ReadLocationInfosAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Database\MyriadDatabase.vb", 4859)
        ' A missing params object gives Nothing without any error report.
        If params Is Nothing Then Return Nothing
        Dim p = params
        Try
            Using conn = Await GetNewDbConnectionAsync(False)
                Dim Locations As New List(Of LocationInfo)
                Try
                    ' LocationId>=0 gives the WHERE a fixed first condition, so every optional
                    ' filter below can simply start with AND. It also leaves out rows with
                    ' negative ids.
                    Dim sqlStatement = "SELECT LocationId,LocationName,NetworkName,ConnectionAddressOverride,SoftwareType,ApplicationVersion,SmartTransferMode,VisibilityFlags,IPAddresses,LegacyComputerId,LastUsedUtc,LiveRoomID,LiveStudioKey FROM Locations WHERE LocationId>=0"
                    'if we have a list of software types to check for, then add them in
                    If p.SoftwareTypes IsNot Nothing AndAlso p.SoftwareTypes.Any Then
                        ' Distinct keeps duplicate requested types from repeating the same OR
                        ' clause.
                        Dim uniqueSwTypes = p.SoftwareTypes.Distinct
                        sqlStatement &= " AND ( "
                        For i As Integer = 0 To uniqueSwTypes.Count - 1
                            If i > 0 Then sqlStatement &= " OR "
                            Dim softwareType = uniqueSwTypes(i)
                            ' Each type becomes a bracketed clause holding its numeric enum value.
                            ' Playout also matches rows where SoftwareType is NULL. For
                            ' example, Playout plus one other type gives "( (SoftwareType=x OR
                            ' SoftwareType is NULL) OR (SoftwareType=y) )".
                            sqlStatement &= "(SoftwareType=" & softwareType & If(softwareType = LocationInfo.SoftwareTypeEnum.Playout, " OR SoftwareType is NULL)", ")")
                        Next
                        sqlStatement &= " ) "
                    End If
                    'if we have a specified smart transfer mode then limit to that we want this
                    If p.SmartTransferMode.HasValue Then
                        sqlStatement &= " AND smartTransferMode=@smartTransferMode"
                    End If
                    'if we are NOT to inlcude the hidden ones, only keep ones with no "Hidden flag"
                    If Not p.IncludeHiddenStations Then
                        ' A NULL VisibilityFlags counts as not hidden. Only rows with the Hidden
                        ' bit set are dropped.
                        sqlStatement &= String.Format(" AND ([VisibilityFlags] IS NULL OR ([VisibilityFlags] & {0}) = 0)", Convert.ToInt32(LocationInfo.LocationVisibilityFlags.Hidden))
                    End If

                    If p.ShowInRemoteOnly Then
                        ' Rows with NULL VisibilityFlags never pass this test, because NULL & n is
                        ' NULL and NULL <> 0 is not true. Only rows with the ShowInRemoteOnly bit
                        ' set are kept.
                        sqlStatement &= $" AND ([VisibilityFlags] & {Convert.ToInt32(LocationInfo.LocationVisibilityFlags.ShowInRemote)}) <> 0"
                    End If

                    'complete the statement
                    Using dbCmd = New SqlCommand(sqlStatement & " ORDER BY locationid ASC", conn)
                        If p.SmartTransferMode.HasValue Then
                            ' The parameter is added only when the matching clause was appended
                            ' above, so the SQL and its parameter list stay in step.
                            dbCmd.Parameters.Add("@smartTransferMode", SqlDbType.Int).Value = p.SmartTransferMode.Value
                        End If
                        Try
                            Using reader As SqlDataReader = Await DatabaseFn.ExecuteReaderRetryAsync(dbCmd, 5, 250)
                                While Await reader.ReadAsync
                                    Locations.Add(FillLocationInfo(reader))
                                End While
                            End Using
                        Catch ex As Exception
                            ' A read failure is reported but not rethrown. The caller still gets
                            ' whatever rows were read before the error, possibly an empty list,
                            ' rather than Nothing.
                            ReportError("reading the location Information from the database", ex, p.SilentMode)
                        End Try
                    End Using
                    Return Locations
                Catch ex As Exception
                    ReportError("creating a SQL Command to read the location Information from the database", ex, p.SilentMode)
                    Return Nothing
                End Try
            End Using
        Catch ex As Exception
            ReportError("opening a connection to the database to read the location Information ", ex, p.SilentMode)
            Return Nothing
        Finally
            ExitMethod2(DebugMode.Normal, "", "ReadLocationInfosAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Database\MyriadDatabase.vb", 4934)
        End Try
    End Function

    ''' <summary>Updates the Locations in the location info table NOTE: For use by the TCP server ONLY</summary>
    Public Async Function UpdateLocationsAsync(locations As List(Of LocationInfo), silentMode As Boolean) As Task(Of Boolean)
        '############################################################################
        '## FUNCTIONALITY:
        '##    This updates the locations table in the database.
        '##    
        '##
        '## MAINTENANCE HISTORY:
        '##    2020/01/16 -  First implementation
        '##
        '############################################################################
        EnterMethod2(DebugMode.Normal, "", "UpdateLocationsAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Database\MyriadDatabase.vb", 4971)
        If locations Is Nothing Then
            ExitMethod2(DebugMode.Normal, "No location specified", "UpdateLocationsAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Database\MyriadDatabase.vb", 4974)
            Return False
        End If
        Try
            Using conn = Await GetNewDbConnectionAsync(False)
                ' The command and its parameters are created once. Only their values are replaced
                ' for each location.
                Using dbCmd = New SqlCommand("UPDATE Locations SET LocationName=@LocationName,ConnectionAddressOverride=@ConnectionAddressOverride,SmartTransferMode=@SmartTransferMode,VisibilityFlags=@VisibilityFlags,LiveRoomID=@LiveRoomId,LiveStudioKey=@LiveStudioKey WHERE LocationId=@LocationId", conn)
                    dbCmd.Parameters.Add("@LocationId", SqlDbType.Int)
                    dbCmd.Parameters.Add("@LocationName", SqlDbType.NVarChar)
                    dbCmd.Parameters.Add("@ConnectionAddressOverride", SqlDbType.NVarChar)
                    dbCmd.Parameters.Add("@SmartTransferMode", SqlDbType.Int)
                    dbCmd.Parameters.Add("@VisibilityFlags", SqlDbType.Int)
                    dbCmd.Parameters.Add("@LiveRoomId", SqlDbType.NVarChar)
                    dbCmd.Parameters.Add("@LiveStudioKey", SqlDbType.NVarChar)
                    ' Each location is a separate UPDATE with no enclosing transaction. If one
                    ' fails, the loop stops, rows already updated stay changed, and False is
                    ' returned. An empty list runs no updates and returns True.
                    For Each loc As LocationInfo In locations
                        Dim l = loc
                        Append($"locationId: {l.LocationId}, name '{l.LocationName}'", DebugMode.Normal, DebugIndent.None)
                        ' An id with no matching row updates nothing. The affected-row count is
                        ' not checked, so this still counts as success.
                        dbCmd.Parameters("@LocationId").Value = l.LocationId
                        dbCmd.Parameters("@LocationName").Value = l.LocationName
                        ' Blank or whitespace-only text is stored as NULL rather than as an empty
                        ' string. The same applies to LiveRoomId and LiveStudioKey.
                        dbCmd.Parameters("@ConnectionAddressOverride").Value = If(String.IsNullOrWhiteSpace(l.ConnectionAddressOverride), DBNull.Value, l.ConnectionAddressOverride)
                        dbCmd.Parameters("@SmartTransferMode").Value = l.SmartTransferMode
                        dbCmd.Parameters("@VisibilityFlags").Value = l.VisibilityFlags
                        dbCmd.Parameters("@LiveRoomId").Value = If(String.IsNullOrWhiteSpace(l.LiveRoomId), DBNull.Value, l.LiveRoomId)
                        dbCmd.Parameters("@LiveStudioKey").Value = If(String.IsNullOrWhiteSpace(l.LiveStudioKey), DBNull.Value, l.LiveStudioKey)
                        Try
                            Await dbCmd.ExecuteNonQueryAsync
                        Catch ex As Exception
                            ReportError("updating the Location information in the database for location ID " & loc.LocationId, ex, silentMode)
                            ExitMethod2(DebugMode.Normal, "", "UpdateLocationsAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Database\MyriadDatabase.vb", 5010)
                            Return False
                        End Try
                    Next
                End Using
                ExitMethod2(DebugMode.Normal, "", "UpdateLocationsAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Database\MyriadDatabase.vb", 5017)
                Return True
            End Using

        Catch ex As Exception
            ReportError("opening a connection to the database to update for the computers Location information", ex, silentMode)
            ExitMethod("Failed to open connection")
            Return False
        End Try
    End Function


#End Region

End Class
