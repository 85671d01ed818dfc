' Reads the clock assignment schedule of one set from the SQL database, either a single hour's
' item or a whole set with its items. Both functions open their own connection through
' _MyriadDatabase, run parameterised SELECTs through DatabaseFn.ExecuteReaderRetryAsync, and turn
' each item row into an object with FillClockAssignmentItemFromReader. Errors go to ReportError
' along with the silentMode flag, so the same failure handling serves both callers. Missing rows
' and failures both come back as Nothing or as a set that is only partly filled, rather than as an
' exception.
Imports System.Data.SqlClient
Imports GaldeLio.Common5.DirectoryEntries
Imports GaldeLio.Common5.Events
Imports GaldeLio.Common5.Log
Imports GaldeLio.MyriadCore5
Imports System.Data.Common
Imports System.Threading.Tasks
Imports GaldeLio.MyriadDatabaseCore5.Data


Namespace Schedule

    Partial Public Class Storage
        Implements System.ComponentModel.INotifyPropertyChanged


#Region "Clock Assignment Hour"

        'Clock Assignments
        ' Read the Clock Assignment item of one set for one hour
        Public Async Function ReadClockAssignmentAsync(setReference As Integer, hourDateTimeUtc As DateTime, silentMode As Boolean) As Task(Of ClockAssignmentItem)

            ' Without a database object no connection can be opened, so the lookup ends here with
            ' Nothing.
            If _MyriadDatabase Is Nothing Then Return Nothing
            ' A DateTime compared with Nothing is checked against its default value,
            ' DateTime.MinValue, so an uninitialised hour is rejected before any query runs.
            If hourDateTimeUtc = Nothing Then Return Nothing

            '     HourDateTimeUtc to the hour set to 0 minutes and 0 seconds
            Dim hourDateTimeLocal As DateTime = hourDateTimeUtc
            ' The hour is normalised as a local time, and the query parameter below turns it back
            ' into UTC, so the stored key is matched against the local-time base hour.
            hourDateTimeLocal = ConvertHourDateTimeToDefaultBaseHourDateTime(hourDateTimeLocal.ToLocalTime)

            Try
                Using _SQLiteConnection = Await _MyriadDatabase.GetNewDbConnectionAsync(False)

                    Using comm As New SqlClient.SqlCommand("SELECT * FROM ClockAssignmentSetItems WHERE SetReference=@setReference AND HourDateTimeUtc=@hourDateTimeUtc ", _SQLiteConnection)
                        comm.Parameters.AddWithValue("@setReference", setReference)
                        comm.Parameters.AddWithValue("@hourDateTimeUtc", hourDateTimeLocal.ToUniversalTime)

                        Try

                            ' The reader comes from the same retry helper with the same arguments
                            ' that the set reader uses.
                            Using _SQLiteDataReader As SqlDataReader = Await DatabaseFn.ExecuteReaderRetryAsync(comm, 5, 250)

                                While Await _SQLiteDataReader.ReadAsync

                                    ' Only the first matching row is used; returning from inside
                                    ' the Using blocks still disposes the reader, the command and
                                    ' the connection.
                                    Return FillClockAssignmentItemFromReader(_SQLiteDataReader)

                                End While

                            End Using

                        Catch ex As Exception
                            ' A read failure is reported and then falls through to the final
                            ' Return Nothing, so the caller cannot tell a failure from a missing
                            ' row; the message shows the caller's hour in local time.
                            ReportError($"reading the Clock Assignment for {hourDateTimeUtc.ToLocalTime}", ex, silentMode)

                        End Try

                    End Using

                End Using
            Catch ex As Exception
                ReportError($"getting an Async connection to the database to read the Clock Assignment for {hourDateTimeUtc.ToLocalTime}", ex, silentMode)
                Return Nothing
            End Try


            ' Reached when no row matched the set and hour, or when the read failed.
            Return Nothing

        End Function

#End Region

        Public Async Function ReadClockAssignmentSetAsync(setReference As Integer, stationId As Integer, silentMode As Boolean) As Task(Of ClockAssignmentSet)

            ' The scheduler MUST edit the SetName so needs an editable version of the ClockSet
            Dim clockAssignmentSet As ClockAssignmentSet

            Try
                Using _SQLiteConnection = Await _MyriadDatabase.GetNewDbConnectionAsync(False)
                    If _SQLiteConnection Is Nothing Then Return Nothing

                    Try
                        Dim newClockAssignmentSet As New ClockAssignmentSet
                        clockAssignmentSet = newClockAssignmentSet

                        Dim sql As String = "SELECT * FROM ClockAssignmentSets"
                        ' The Integer is tested as a Boolean, so any non-zero reference, even a
                        ' negative one, filters by SetReference (for example 12 gives WHERE
                        ' SetReference=12), while 0 looks up the station's default set instead.
                        If setReference Then
                            sql += " WHERE SetReference=@SetReference"
                        Else
                            sql += " WHERE StationId=@StationId AND IsDefault=@IsDefault"
                        End If

                        Using comm As New SqlClient.SqlCommand(sql, _SQLiteConnection)
                            Try
                                If setReference Then
                                    comm.Parameters.AddWithValue("@SetReference", setReference)
                                Else
                                    comm.Parameters.AddWithValue("@StationId", stationId)
                                    comm.Parameters.AddWithValue("@IsDefault", True)
                                End If

                                Using _SQLiteDataReader = Await DatabaseFn.ExecuteReaderRetryAsync(comm, 5, 250)

                                    ' Each row overwrites the same four fields, so if several rows
                                    ' match, such as two defaults for one station, the last row
                                    ' read wins.
                                    While Await _SQLiteDataReader.ReadAsync

                                        clockAssignmentSet.SetReference = DatabaseFn.SafeItem(Of Integer)(_SQLiteDataReader, "SetReference", 0)
                                        clockAssignmentSet.StationId = DatabaseFn.SafeItem(Of Integer)(_SQLiteDataReader, "StationId", 0)
                                        clockAssignmentSet.SetName = DatabaseFn.SafeItem(_SQLiteDataReader, "SetName", "")
                                        clockAssignmentSet.IsDefault = DatabaseFn.SafeItem(Of Boolean)(_SQLiteDataReader, "IsDefault", False)

                                    End While

                                End Using
                            Catch ex As Exception
                                ' After this error the code goes on, and a set with empty or
                                ' default fields can still be returned.
                                ReportError($"reading the Clock Assignment set {setReference} from the database", ex, silentMode)
                            End Try

                        End Using

                        'Now we have the SetName and set , fill in the Clock Assignment  Items
                        If clockAssignmentSet.SetReference > 0 Then

                            ' Items are sorted by hour, so ClockAssignmentItems is filled in time
                            ' order. This step only runs when a positive SetReference was read,
                            ' which means that when no set row is found the returned set has no
                            ' items.
                            Dim itemsSql As String = "SELECT * FROM ClockAssignmentSetItems WHERE SetReference=@SetReference ORDER BY HourDateTimeUtc"

                            Using comm As New SqlClient.SqlCommand(itemsSql, _SQLiteConnection)
                                Try
                                    comm.Parameters.AddWithValue("@SetReference", clockAssignmentSet.SetReference)

                                    Dim clockAssignmentItem As ClockAssignmentItem

                                    Using _SQLiteDataReader = Await DatabaseFn.ExecuteReaderRetryAsync(comm, 5, 250)

                                        While Await _SQLiteDataReader.ReadAsync
                                            clockAssignmentItem = FillClockAssignmentItemFromReader(_SQLiteDataReader)
                                            clockAssignmentSet.ClockAssignmentItems.Add(clockAssignmentItem)

                                        End While

                                    End Using
                                Catch ex As Exception
                                    ' A failure here leaves the items read so far in the set, and
                                    ' the set is still returned.
                                    ReportError($"reading the Clock Assignmentitems for '{clockAssignmentSet.SetName}' from the database", ex, silentMode)
                                End Try

                            End Using

                        End If

                        ' Only this local variable is cleared; newClockAssignmentSet refers to the
                        ' same filled object, and that is what is returned.
                        clockAssignmentSet = Nothing

                        ' IsEdited is cleared after all fields and items have been loaded, so the
                        ' set handed to the caller starts out as unedited.
                        newClockAssignmentSet.IsEdited = False

                        Return newClockAssignmentSet

                    Catch ex As Exception
                        ReportError($"creating a SQL Command to read Clock Assignment set {setReference} from the database", ex, silentMode)
                        Return Nothing
                    End Try

                End Using

            Catch ex As Exception
                ReportError($"opening a connection to the database to read Clock Assignment set {setReference}", ex, silentMode)
                Return Nothing
            End Try

        End Function

    End Class

End Namespace
