' Writes directory events to the Events table and reads a single one back by its reference.
' AddEventAsync fills in a missing event date, bumps the shared total and per-area counters, then
' inserts the row and stores the new identity in the item's Reference. ReadEventAsync uses that
' Reference to load the row again. Both methods pair debug enter and exit tracing and swallow
' exceptions, so a failure shows only as an unchanged Reference or a Nothing result.
Imports System.ComponentModel
Imports System.IO
Imports System.Net.Mail
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Threading.Tasks
Imports GaldeLio.Common5.Constants
Imports GaldeLio.Common5.Extensions
Imports GaldeLio.Common5.Common
Imports GaldeLio.Common5.Services
Imports GaldeLio.Common5.Managers
Imports Newtonsoft.Json
Imports System.Web
Imports System.Collections.Concurrent
Imports GaldeLio.Common5.Interfaces
Imports GaldeLio.Common5.Models
Imports GaldeLio.Common5.Status
Imports System.Web.UI.WebControls.WebParts
Imports System.Data.SqlClient

Partial Public Class DirectoryDatabase
    Implements INotifyPropertyChanged
    

    Public Async Function AddEventAsync(eventItem As EventItem) As Task

        ___BRDebug.EnterMethod2(DebugMode.Normal, "")

        ' The Nothing path returns before the Try block, so it makes its own ExitMethod2 call to
        ' keep the enter and exit trace balanced.
        If eventItem Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "eventItem is null")
            Exit Function
        End If

        ' Interlocked keeps the total count correct when several inserts run at once; the count
        ' rises before the insert is attempted, so it includes inserts that later fail.
        Interlocked.Increment(_EventItemsAddedCount)

        With eventItem

            If .EventDateUtc = Nothing Then .EventDateUtc = Date.UtcNow

            ' Keeps a per-area tally keyed by ApplicationAreaId; the first event for an area adds
            ' an entry of 1, and later events increment it.
            If _EventItemsAddedByTypeCount.ContainsKey(.ApplicationAreaId) Then
                _EventItemsAddedByTypeCount(.ApplicationAreaId) += 1
            Else
                _EventItemsAddedByTypeCount.TryAdd(.ApplicationAreaId, 1)
            End If


            ___BRDebug.Append(String.Format("Writing Directory event : {0}", .ToString), DebugMode.Normal, DebugIndent.None)

        End With


        Try

            ' The True argument here differs from ReadEventAsync, which passes its caller's
            ' silentMode instead.
            Using Connection As SqlConnection = Await SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, True)

                Dim sql As String = "INSERT INTO [Events] 
                                        (applicationareaId, eventId, notes, status, contactReference, locationName, stationName, DateTime1Utc, DateTime2Utc, windowsLogin, systemEvent, eventDateTimeUtc) 
                                    VALUES 
                                        (@ApplicationAreaId,@EventId,@Notes,@Status,@ContactReference,@LocationName,@StationName,@DateTime1Utc,@DateTime2Utc,@WindowsLogin,@SystemEvent,@EventDateTimeUtc)"
                ' Get back the ID for the newly inserted row.  We will have only one row
                sql = sql + "SELECT CAST(SCOPE_IDENTITY() AS int)"

                ' The INSERT and SELECT run as one batch, so the scalar result is the identity
                ' generated by this insert's own scope.
                Using command As New SqlClient.SqlCommand(sql, Connection)

                    With command.Parameters
                        .AddWithValue("@ApplicationAreaId", eventItem.ApplicationAreaId)
                        .AddWithValue("@EventId", eventItem.EventId)
                        ' A parameter whose value is Nothing counts as not supplied and fails the
                        ' insert, so a Nothing text is stored as NULL.
                        .Add("@Notes", SqlDbType.NVarChar).Value = If(eventItem.Notes Is Nothing, DBNull.Value, eventItem.Notes)
                        .AddWithValue("@ContactReference", eventItem.ContactReference)
                        ' The enum is stored as its integer value; ReadEventAsync assigns that
                        ' integer straight back to Status.
                        .AddWithValue("@Status", CInt(eventItem.Status))
                        .Add("@LocationName", SqlDbType.NVarChar).Value = If(eventItem.LocationName Is Nothing, DBNull.Value, eventItem.LocationName)
                        ' A string compares as less than or equal to "" only when it is Nothing or
                        ' empty, so both are stored as NULL.
                        .Add("@StationName", SqlDbType.NVarChar).Value = If(eventItem.StationName <= "", DBNull.Value, eventItem.StationName)
                        .Add("@WindowsLogin", SqlDbType.NVarChar).Value = If(eventItem.WindowsLogin Is Nothing, DBNull.Value, eventItem.WindowsLogin)
                        .AddWithValue("@SystemEvent", eventItem.IsSystemEvent)
                        ' Only a value greater than the type's default is sent; an unset date
                        ' becomes NULL, and ReadEventAsync turns NULL back into Nothing.
                        .Add("@DateTime1Utc", SqlDbType.DateTime2).Value = If(eventItem.DateTime1Utc > Nothing, eventItem.DateTime1Utc, DBNull.Value)
                        .Add("@DateTime2Utc", SqlDbType.DateTime2).Value = If(eventItem.DateTime2Utc > Nothing, eventItem.DateTime2Utc, DBNull.Value)
                        ' EventDateUtc was already defaulted to the current UTC time at the start
                        ' of the method, so this Else branch only covers a value that is not
                        ' greater than the default.
                        If eventItem.EventDateUtc > Nothing Then
                            .AddWithValue("@EventDateTimeUtc", eventItem.EventDateUtc)
                        Else
                            .AddWithValue("@EventDateTimeUtc", Date.UtcNow)
                        End If
                    End With

                    Dim result = Await DatabaseFn.ExecuteScalarRetryAsync(command, 5, 250)
                    ' Reference is assigned only when the returned identity converts to True, so a
                    ' Nothing or zero result leaves it unchanged.
                    If result Then
                        ' Return the Log Reference number (identity) that is used by application areas to refer to their Log items
                        eventItem.Reference = result
                    End If


                End Using

            End Using

        Catch ex As Exception

            ' The exception is only logged and not rethrown, so the caller cannot tell a failed
            ' insert apart from one that succeeded without a reference.
            ___BRDebug.AppendException(___BRDebug.DebugMode, ex)

        Finally

            ___BRDebug.ExitMethod2(DebugMode.Normal, "")

        End Try


    End Function

    Public Async Function ReadEventAsync(reference As Integer, silentMode As Boolean) As Task(Of EventItem)

        ___BRDebug.EnterMethod2(DebugMode.Normal, "")

        Dim retval As EventItem = Nothing

        Try

            ' The caller's silentMode is passed to the connection helper.
            Using Connection As SqlConnection = Await SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, silentMode)

                Using command As New SqlClient.SqlCommand("SELECT * FROM [Events] WHERE [Reference] = @Reference", Connection)

                    command.Parameters.AddWithValue("@Reference", reference)

                    Using myReader As SqlClient.SqlDataReader = Await command.ExecuteReaderAsync

                        ' Reference is the lookup key, so at most the first matching row is read;
                        ' if there is none, retval stays Nothing.
                        If Await myReader.ReadAsync() Then

                            retval = New EventItem

                            With retval
                                .Reference = myReader("Reference")
                                ' Appending "" turns a DBNull column into an empty string, so
                                ' these text fields come back as "" rather than Nothing when
                                ' stored as NULL.
                                .WindowsLogin = myReader("WindowsLogin") & ""
                                .EventId = myReader("EventId")
                                .ApplicationAreaId = myReader("ApplicationAreaId")
                                .EventDateUtc = myReader("EventDateTimeUtc")
                                .IsSystemEvent = myReader("SystemEvent")
                                .LocationName = myReader("LocationName") & ""
                                .StationName = myReader("StationName") & ""
                                .DateTime1Utc = If(IsDBNull(myReader("DateTime1Utc")), Nothing, myReader("DateTime1Utc"))
                                .DateTime2Utc = If(IsDBNull(myReader("DateTime2Utc")), Nothing, myReader("DateTime2Utc"))
                                .Notes = myReader("Notes") & ""
                                .Status = myReader("Status")
                                .ContactReference = myReader("ContactReference")
                            End With

                        End If

                    End Using


                End Using

            End Using

        Catch ex As Exception

            ' Only the message is logged, and Nothing is returned, which is the same result the
            ' caller gets when no row matches.
            ___BRDebug.Append(String.Format("Failed to read Directory log item : {0}", ex.Message), DebugMode.Normal, DebugIndent.None)
            retval = Nothing

        Finally

            ___BRDebug.ExitMethod2(DebugMode.Normal, "")

        End Try


        Return retval

    End Function


End Class
