' Reads the note-type and attribute-type lookup lists and counts stations from the SQL database,
' and can seed an empty Stations table with a first row. Each public reader opens its own
' connection from the base class, runs one query and maps each row through SafeItem with a
' fallback value per column. Failures are caught at each nesting level. A reading error still
' returns the list collected so far, while a connection or command failure returns Nothing, or 0
' for the station count. CheckStationsTableAsync works on a connection the caller has already
' opened, and may read the database description to name the station it creates.
Option Explicit On
Option Strict On

#Region "Imports"

Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5

#End Region

Partial Public Class MyriadDatabase
    Inherits MyriadDatabaseBase

#Region "NoteTypes"

    ''' <summary>
    ''' Returns the note types ordered by NoteType, or Nothing if the connection cannot be made. An
    ''' error while reading is logged (silently), and the caller then gets the rows read so far,
    ''' which may be none.
    ''' </summary>
    Public Async Function ReadNoteTypesAsync() As Task(Of ObservableCollection(Of NoteType))
        Try
            Using connection As SqlConnection = Me.GetNewDbConnection(False)
                Try
                    Dim NoteTypes As New ObservableCollection(Of NoteType)
                    ' NameOf ties the ORDER BY column to the NoteType property name, so renaming
                    ' the property also changes the SQL.
                    Dim strSQL = String.Format("Select * FROM NoteTypes ORDER BY {0} ASC", NameOf(NoteType.NoteType))
                    Using Command As New SqlCommand(strSQL.ToString, connection)
                        Try
                            Dim sqlReader = Await Command.ExecuteReaderAsync
                            Using sqlReader
                                While sqlReader.Read
                                    ' SafeItem is given Alert and an empty string as the values to
                                    ' use for these columns, so each row read produces an entry.
                                    Dim NoteType As New NoteType(SafeItem(sqlReader, NameOf(NoteType.NoteType), MyriadMediaEngineCore5.NoteType.NotesTypeEnum.Alert), SafeItem(sqlReader, NameOf(NoteType.Description), ""))
                                    NoteTypes.Add(NoteType)
                                End While
                            End Using
                        Catch ex As Exception
                            ' This error is caught here rather than by the outer handlers, so
                            ' NoteTypes is returned instead of Nothing after a partial read.
                            ___BRDebug.ReportError("reading the Note Types from the database", ex, True)
                        End Try
                    End Using
                    Return NoteTypes
                Catch ex As Exception
                    ' This is reached only when building the list or the command throws, not when
                    ' reading rows does.
                    Return Nothing
                End Try
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region

#Region "AttributeTypes"

    ''' <summary>
    ''' This follows the same pattern as ReadNoteTypesAsync but is asynchronous throughout:
    ''' GetNewDbConnectionAsync opens the connection and ReadAsync reads the rows. It returns the
    ''' types ordered by AttributeType, the partial list if reading fails, or Nothing if the
    ''' connection or command cannot be created.
    ''' </summary>
    Public Overrides Async Function ReadAttributeTypesAsync() As Task(Of List(Of AttributeTypeInfo))
        Dim rdrSQL As SqlDataReader = Nothing
        Try
            Using cnDB As SqlConnection = Await Me.GetNewDbConnectionAsync(False)
                Try
                    Dim AttributeTypes As New List(Of AttributeTypeInfo)
                    Dim strSQL = "SELECT * FROM AttributeTypes ORDER BY AttributeType ASC"
                    Using cmdSQL As New SqlCommand(strSQL.ToString, cnDB)
                        Try
                            ' ExecuteReaderRetryAsync is asked for up to 5 attempts, and the Using
                            ' block below disposes the reader it returns.
                            rdrSQL = Await ExecuteReaderRetryAsync(cmdSQL, 5, 250) 'should handle deadlocks - 5 attempts
                            Using rdrSQL
                                Do While Await rdrSQL.ReadAsync()
                                    ' Passing Nothing as the enum fallback gives the enum's zero
                                    ' value when the AttributeType column yields no value.
                                    Dim AttributeType As New AttributeTypeInfo(SafeItem(Of AttributeTypeInfo.AttributesTypeEnum)(rdrSQL, NameOf(AttributeTypeInfo.AttributeType), Nothing), SafeItem(rdrSQL, NameOf(AttributeTypeInfo.Description), ""))
                                    AttributeTypes.Add(AttributeType)
                                Loop
                            End Using
                        Catch ex As Exception
                            ___BRDebug.ReportError("reading the Attribute Types from the database", ex, True)
                        End Try
                    End Using
                    Return AttributeTypes
                Catch ex As Exception
                    Return Nothing
                End Try
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region

#Region "Stations"

    ''' <summary>
    ''' Checks the table ="Stations". If none exist it will create a first station.
    ''' </summary>
    ''' <param name="connection">The open Connection to perform the task.</param>
    ''' <returns>True if the table could be checked.</returns>
    ''' <remarks>This will never happen - unless someone inadvertently deletes all of the records.</remarks>
    Private Async Function CheckStationsTableAsync(connection As SqlConnection, silentMode As Boolean) As Task(Of Boolean)
        ' The count and the insert run synchronously on the supplied connection, and only the
        ' description lookup is awaited. The connection must already be open, because it is
        ' neither opened nor closed here.
        ___BRDebug.EnterMethod()
        If connection Is Nothing Then
            ___BRDebug.ExitMethod("No Connection supplied")
            Return False
        End If

        Try
            Dim intNumberOfStations = 0
            Dim strSQL = "SELECT Count(StationId) FROM Stations"
            Using SqlCommand As New SqlCommand(strSQL, connection)
                Try
                    ' Count(StationId) counts rows whose StationId is not null, and any count
                    ' other than 0 leaves the table untouched.
                    intNumberOfStations = CInt(SqlCommand.ExecuteScalar())
                Catch ex As Exception
                    ___BRDebug.ReportError("reading the Station Information from the database", ex, silentMode)
                    ___BRDebug.ExitMethod("Failed to read")
                    Return False
                End Try
            End Using

            If intNumberOfStations = 0 Then
                ' The instance's own description is preferred; otherwise the first description
                ' read through this connection is used.
                Dim DBD As DatabaseDescription = Me.DatabaseDescription
                If DBD Is Nothing Then
                    Try
                        Dim DBDS As List(Of DatabaseDescription) = Await Databases.ReadDatabaseDescriptionsAsync(connection, Nothing, silentMode)
                        ' Any error in the lookup is swallowed, which leaves DBD as Nothing so the
                        ' default name below applies.
                        DBD = DBDS?.FirstOrDefault()
                    Catch
                    End Try
                End If

                Using cmdSQL As New SqlCommand("INSERT INTO [Stations] ([StationId],[StationName]) VALUES(@StationId,@StationName)", connection)
                    ' The seeded station always gets StationId 0.
                    cmdSQL.Parameters.AddWithValue("@StationId", 0)
                    Dim StationName = ""
                    If DBD IsNot Nothing Then
                        StationName = DBD.Description
                        ' Text comparison makes both removals case-insensitive, so "Coast FM's
                        ' Database" becomes "Coast FM", and "Main Database" becomes "Main " before
                        ' the trim.
                        StationName = Replace(StationName, "'s database", "", , , CompareMethod.Text)
                        StationName = Replace(StationName, "database", "", , , CompareMethod.Text)
                    End If
                    StationName = StationName.Trim()
                    ' This covers a missing description and one that held nothing but the removed
                    ' words, for example "Database".
                    If String.IsNullOrWhiteSpace(StationName) Then StationName = "My Radio Station"
                    cmdSQL.Parameters.AddWithValue("@StationName", StationName)
                    Try
                        cmdSQL.ExecuteNonQuery()
                    Catch ex As Exception
                        ' An insert failure is only reported, and the method still returns True
                        ' because the count itself succeeded.
                        ___BRDebug.ReportError("adding the first Station to the database", ex, silentMode)
                    End Try
                End Using
            End If
            ___BRDebug.ExitMethod("Success")
            Return True
        Catch ex As Exception
            ___BRDebug.ReportError("creating a query To read the Station Information from the database", ex, silentMode)
            ___BRDebug.ExitMethod("Failed To read")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns how many stations have the given StationType, which is passed as its integer value.
    ''' Every failure is reported and then falls through to Return 0, so callers cannot tell an
    ''' error from an empty result.
    ''' </summary>
    Public Async Function ReadNumberStationsAsync(stationType As StationInfo.StationTypeEnum, Optional silentMode As Boolean = False) As Task(Of Integer)
        ___BRDebug.EnterMethod2(DebugMode.Normal, $"stationType:{stationType.ToString}")
        Try
            Using cnDB As SqlConnection = Await Me.GetNewDbConnectionAsync(False)
                Try
                    Dim strSQL = "SELECT Count(StationId) FROM Stations WHERE StationType=@StationType"
                    Using sqlCommand As New SqlCommand(strSQL, cnDB)
                        sqlCommand.Parameters.AddWithValue("@StationType", CInt(stationType))
                        Try
                            Dim o = Await sqlCommand.ExecuteScalarAsync()
                            ___BRDebug.Append($"Result: {o}", DebugMode.Normal, DebugIndent.None)
                            ' The Finally block still logs the exit when the method returns from
                            ' here.
                            Return CInt(o)
                        Catch ex As Exception
                            ___BRDebug.ReportError("reading the number of stations in  the database", ex, silentMode)
                        End Try
                    End Using
                Catch ex As Exception
                    ___BRDebug.ReportError("creating a SQL Command to read the number of stations in the database", ex, silentMode)
                End Try
            End Using
        Catch ex As Exception
            ___BRDebug.ReportError("opening a connection to the database to read the number of stations", ex, silentMode)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Normal, "")
        End Try
        Return 0
    End Function

#End Region

End Class
