' Reads location records from the Locations table as LocationInfo objects, either one row by id or
' a filtered list ordered by id. Both methods open a fresh connection, run their query through a
' retrying reader helper and build each row with FillLocationInfo, so both SELECT lists must keep
' the same columns in the same order. Failures are reported through the debug helper, quietly when
' silentMode is set, and the methods return Nothing instead of throwing.
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.Common5
Imports System.Data.SqlClient
Imports System.Data
Imports System.Runtime.CompilerServices

Partial Public Class MyriadDatabase

    Inherits MyriadDatabaseBase

#Region "Locations"

    ''' <summary>
    ''' Groups filter options for reading locations; hidden stations and remote-only locations are
    ''' off unless a caller sets them.
    ''' </summary>
    Public Class ReadLocationParams
        Public Property SoftwareTypes As List(Of LocationInfo.SoftwareTypeEnum)
        Public Property SmartTransferMode As LocationInfo.SmartTransferModeFlags?
        Public Property SilentMode As Boolean
        Public Property IncludeHiddenStations As Boolean = False
        Public Property ShowInRemoteOnly As Boolean = False

    End Class

    Public Async Function ReadLocationInfoAsync(locationId As Integer, silentMode As Boolean) As Task(Of LocationInfo)
        ' Paired with ExitMethod2 in the Finally block, so the exit is traced on every return
        ' path, including the error returns.
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")
        Try
            Using conn As SqlConnection = Await GetNewDbConnectionAsync(False)
                Try
                    Dim sql As String = "SELECT LocationId,LocationName,NetworkName,ConnectionAddressOverride,SoftwareType,ApplicationVersion,SmartTransferMode,VisibilityFlags,IPAddresses,LegacyComputerId,LastUsedUtc,LiveRoomID,LiveStudioKey FROM Locations WHERE LocationId=@LocationId"
                    Using cmd As New SqlCommand(sql, conn)
                        cmd.Parameters.AddWithValue("@LocationId", locationId)
                        Try
                            Using reader As SqlDataReader = Await DatabaseFn.ExecuteReaderRetryAsync(cmd, 5, 250)
                                While Await reader.ReadAsync()
                                    ' Returns on the first row. If no row matches, the loop ends
                                    ' and control reaches the Return Nothing below.
                                    Return FillLocationInfo(reader)
                                End While
                            End Using
                        Catch ex As Exception
                            ' A read failure is reported and swallowed, so control then falls
                            ' through to Return Nothing.
                            ___BRDebug.ReportError("reading the location Information from the database", ex, silentMode)
                        End Try
                    End Using
                    Return Nothing
                Catch ex As Exception
                    ___BRDebug.ReportError("creating a SQL Command to read the location Information from the database", ex, silentMode)
                    Return Nothing
                End Try
            End Using
        Catch ex As Exception
            ___BRDebug.ReportError("opening a connection to the database to read the location Information ", ex, silentMode)
            Return Nothing
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Normal, "")
        End Try
    End Function

    Public Async Function ReadLocationInfosAsync(softwareType As LocationInfo.SoftwareTypeEnum?, smartTransferMode As LocationInfo.SmartTransferModeFlags?, silentMode As Boolean) As Task(Of List(Of LocationInfo))
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")
        Try
            Using conn As SqlConnection = Await GetNewDbConnectionAsync(False)
                Try
                    Dim locations As New List(Of LocationInfo)
                    ' The always-true LocationId>=0 clause lets each optional filter be appended
                    ' with a leading AND.
                    Dim sql As String = "SELECT LocationId,LocationName,NetworkName,ConnectionAddressOverride,SoftwareType,ApplicationVersion,SmartTransferMode,VisibilityFlags,IPAddresses,LegacyComputerId,LastUsedUtc,LiveRoomID,LiveStudioKey FROM Locations WHERE LocationId>=0"
                    If softwareType.HasValue Then
                        ' A software type of 0 also matches rows whose SoftwareType is NULL. For
                        ' example, 0 adds " OR SoftwareType is NULL)", while 2 only closes the
                        ' bracket.
                        sql = sql & " AND (SoftwareType=@SoftwareType " & If(softwareType.Value = 0, " OR SoftwareType is NULL)", ")")
                    End If
                    If smartTransferMode.HasValue Then
                        sql &= " AND smartTransferMode=@smartTransferMode"
                        ' Rows with bit 1 of VisibilityFlags set are also dropped when filtering
                        ' by transfer mode. For example, flags 3 give 3 & 1 = 1 and the row is
                        ' excluded, flags 2 give 0 and the row is kept, and NULL flags are kept.
                        sql &= String.Format(" AND ([VisibilityFlags] IS NULL OR ([VisibilityFlags] & {0}) = 0)", Convert.ToInt32(1))
                    End If
                    Using cmd As New SqlCommand(sql & " ORDER BY locationid ASC", conn)
                        If softwareType.HasValue Then
                            ' Each parameter is added only under the same condition as its SQL
                            ' clause, so the command never carries a parameter its text lacks.
                            cmd.Parameters.Add("@SoftwareType", SqlDbType.Int).Value = softwareType.Value
                        End If
                        If smartTransferMode.HasValue Then
                            cmd.Parameters.Add("@smartTransferMode", SqlDbType.Int).Value = smartTransferMode.Value
                        End If
                        Try
                            Using reader As SqlDataReader = Await DatabaseFn.ExecuteReaderRetryAsync(cmd, 5, 250)
                                While Await reader.ReadAsync()
                                    Dim location As LocationInfo = FillLocationInfo(reader)
                                    locations.Add(location)
                                End While
                            End Using
                        Catch ex As Exception
                            ' After a read failure the method still returns the list, holding any
                            ' rows read before the error.
                            ___BRDebug.ReportError("reading the location Information from the database", ex, silentMode)
                        End Try
                    End Using
                    Return locations
                Catch ex As Exception
                    ___BRDebug.ReportError("creating a SQL Command to read the location Information from the database", ex, silentMode)
                    ' Returns Nothing rather than an empty list, so callers can tell a failed
                    ' command from a query with no rows.
                    Return Nothing
                End Try
            End Using
        Catch ex As Exception
            ___BRDebug.ReportError("opening a connection to the database to read the location Information ", ex, silentMode)
            Return Nothing
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Normal, "")
        End Try
    End Function

#End Region

End Class
