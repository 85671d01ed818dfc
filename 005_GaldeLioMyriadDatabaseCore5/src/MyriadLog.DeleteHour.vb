' Removes one hour of scheduled log items for a station, along with the notes and rejected items
' linked to those log rows, inside one transaction scope. The hour is truncated and turned into a
' sequence base. That integer keys three deletes run in order on one connection: notes, then
' rejected items, then the log rows. The scope is completed only after the last delete succeeds,
' while each failure path disposes it uncompleted, reports the error and returns False. When rows
' were removed, it raises HoursChangedEvent, writes history and fires a notification chosen by the
' delete reason.
Option Explicit On
Option Strict On

Imports GaldeLio.Common5.Logging
Imports GaldeLio.MyriadDatabaseCore5.Database
Imports GaldeLio.MyriadDatabaseCore5.Schedule
Imports GaldeLio.MyriadDatabaseCore5.TrafficType
Imports GaldeLio.Smoothstream5
Imports System.Data.SqlClient

Partial Public Class MyriadLog
    Implements ILog, System.ComponentModel.INotifyPropertyChanged

#Region "DeleteHourAsync"

    ''' <summary>
    ''' Returns True when the log delete ran, even if it matched no rows, and False for an empty
    ''' date or any failure. silentmode is passed to every error report, and currentUser only
    ''' supplies the name shown in the notification, with "(Unknown)" when it is Nothing.
    ''' </summary>
    Public Async Function DeleteHourAsync(hourBaseUtc As Date, currentUser As MyriadUser, reason As DeleteHoursParams.DeleteHoursReasonEnum, silentmode As Boolean) As Task(Of Boolean)

        Const methodName As String = NameOf(DeleteHourAsync)
        Const sourceFile As String = "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Database\MyriadLog.vb"
        ' Entry is logged at Normal level, while every exit below is logged at Maximum.
        ___BRDebug.EnterMethod2(DebugMode.Normal, $"stationid: {StationId}, hourBase:{hourBaseUtc.ToString}", methodName, sourceFile, 8953)

        '
        ' calculate the sequence
        '
        If hourBaseUtc = Nothing Then
            ' A Date left as Nothing equals Date.MinValue, so an unset hour is rejected before any
            ' transaction or connection is created.
            ___BRDebug.ExitMethod2(DebugMode.Maximum, "Not a valid date", methodName, sourceFile, 8956)
            Return False
        Else
            '
            ' truncate the time
            '
            hourBaseUtc = hourBaseUtc.Date.AddHours(hourBaseUtc.Hour)
        End If

        ' By now hourBaseUtc has been cut to the start of its hour, so 14:37:25 becomes 14:00:00
        ' on the same day. Any time within one hour therefore maps to the same sequence base, and
        ' all three deletes target the same rows.
        Dim sequenceBase As Integer = LogItemSequence.GetSequenceBaseFromUtcDateTime(hourBaseUtc)

        ' This outer handler catches only failures from creating the transaction scope; errors
        ' inside the scope are handled by the inner handlers, which return from there.
        Try
            '
            ' start a transaction
            '
            Using trans As Transactions.TransactionScope = DatabaseFn.CreateTransactionScope(Transactions.IsolationLevel.ReadUncommitted)
                ' Catches failures in getting the connection, plus anything the per-command
                ' handlers do not catch.
                Try
                    '
                    ' connect to the database
                    '
                    Using cn As SqlConnection = Await Me._MyriadDatabase.GetNewDbConnectionAsync(False)
                        '
                        ' first delete notes
                        '
                        Dim sqlstring_deletenotes As String = "DELETE [LogNotes] FROM [Log] INNER JOIN [LogNotes]  ON [Log].Reference = [LogNotes].LogReference WHERE [Log].SequenceBase=@sequenceBase"
                        ' The notes query names the Log table directly and is passed through
                        ' ProcessSqlString, whose result replaces the text. Notes must be deleted
                        ' before the log rows because they are found only through the join on
                        ' Log.Reference; once the log rows are gone, nothing would select them.
                        sqlstring_deletenotes = Me.ProcessSqlString(sqlstring_deletenotes)

                        Using cmd_deleteNotes As New SqlCommand(sqlstring_deletenotes, cn)

                            ' The same sequence base is bound to each of the three commands, each
                            ' carrying its own parameter.
                            cmd_deleteNotes.Parameters.Add("@SequenceBase", SqlDbType.Int).Value = sequenceBase
                            ' Each delete goes through the retry helper with the same arguments 5
                            ' and 10, and the count it returns is only logged.
                            Try
                                '
                                ' delete all Notes
                                '
                                Dim intDeletedCount As Integer = Await DatabaseFn.ExecuteNonQueryRetryAsync(cmd_deleteNotes, 5, 10)   'return the number of records updated
                                ___BRDebug.Append($"Deleted {intDeletedCount} notes", DebugMode.Normal, DebugIndent.None)

                            Catch ex As Exception
                                ' Disposing the scope without calling Complete leaves the
                                ' transaction uncommitted, so work already enlisted in it is
                                ' rolled back rather than kept half done.
                                trans.Dispose()

                                ''add to the history file
                                Me.LogActionWithDatesToHistory(SecurityLogging.ScheduledLogEventIdsEnum.LogRemoved, hourBaseUtc, Nothing, "failed while removing the Log notes - " & ex.Message, GaldeLio.Directory5.EventItem.DirectoryEventStatusEnum.Failed)
                                ' The history entry records the hour with status Failed and the
                                ' exception message, while the error report shows the hour in
                                ' local time.
                                ___BRDebug.ReportError($"deleting log notes for the hour '{hourBaseUtc.ToLocalTime}' from the log", ex, silentmode)
                                ___BRDebug.ExitMethod2(DebugMode.Maximum, "failed", methodName, sourceFile, 9001)
                                Return False
                            End Try
                        End Using 'deleteNotes
                        '
                        ' remove the rejected items
                        '
                        Dim sqlstring_deleterejectedItems As String = "DELETE [ScheduledRejectedItems] FROM [Log] INNER JOIN [ScheduledRejectedItems]  ON [Log].Reference = [ScheduledRejectedItems].LogReference WHERE [Log].SequenceBase=@sequenceBase"
                        ' Rejected items are also reached through Log.Reference, so they too must
                        ' be removed before the log rows.
                        sqlstring_deleterejectedItems = Me.ProcessSqlString(sqlstring_deleterejectedItems)

                        Using cmd_DeleteRejectedItems As New SqlCommand(sqlstring_deleterejectedItems, cn)

                            cmd_DeleteRejectedItems.Parameters.Add("@SequenceBase", SqlDbType.Int).Value = sequenceBase
                            Try
                                '
                                ' delete all rejected items
                                '
                                Dim intDeletedCount As Integer = Await DatabaseFn.ExecuteNonQueryRetryAsync(cmd_DeleteRejectedItems, 5, 10)   'return the number of records updated
                                ___BRDebug.Append($"Deleted {intDeletedCount} RejectedItems", DebugMode.Normal, DebugIndent.None)

                            Catch ex As Exception
                                ' Same failure handling as for notes: the scope is left
                                ' uncompleted, a failed history entry is written, the error is
                                ' reported and the method returns False.
                                trans.Dispose()

                                ''add to the history file
                                Me.LogActionWithDatesToHistory(SecurityLogging.ScheduledLogEventIdsEnum.LogRemoved, hourBaseUtc, Nothing, "failed while removing the Log RejectedItems - " & ex.Message, GaldeLio.Directory5.EventItem.DirectoryEventStatusEnum.Failed)
                                ___BRDebug.ReportError($"deleting log RejectedItems for the hour '{hourBaseUtc.ToLocalTime}' from the log", ex, silentmode)
                                ___BRDebug.ExitMethod2(DebugMode.Maximum, "failed", methodName, sourceFile, 9030)
                                Return False
                            End Try
                        End Using 'deleteRejectedItems
                        '
                        ' Now the main event: delete the log items
                        '
                        Dim sqlstring As String = "DELETE FROM [" & Me._TableName & "] WHERE SequenceBase=@sequenceBase"

                        ' The main delete uses the table name held in _TableName rather than the
                        ' fixed [Log] name, and its text is not passed through ProcessSqlString.
                        Using cmd As New SqlCommand(sqlstring, cn)

                            cmd.Parameters.Add("@SequenceBase", SqlDbType.Int).Value = sequenceBase
                            Try
                                ' Complete is reached only after all three deletes have succeeded,
                                ' marking the scope to commit. Disposing it straight away ends the
                                ' transaction before any event or notification is raised.
                                Dim intUpdatedRecordCount As Integer = Await DatabaseFn.ExecuteNonQueryRetryAsync(cmd, 5, 10)   'return the number of records updated
                                '
                                ' if successful then commit to the transaction
                                '
                                trans.Complete()
                                trans.Dispose()

                                ' A count of zero means the hour held no log rows, so no event,
                                ' history entry or notification is produced, yet the method still
                                ' returns True.
                                If intUpdatedRecordCount <> 0 Then
                                    '
                                    ' raise an event to say that the hour has been deleted
                                    '
                                    RaiseEvent HoursChangedEvent(Me, hourBaseUtc, hourBaseUtc, ILog.HoursChangeTypeEnum.HourDeleted)

                                    '
                                    ' write to the history log
                                    '
                                    Me.LogActionWithDatesToHistory(SecurityLogging.ScheduledLogEventIdsEnum.LogRemoved, hourBaseUtc, Nothing, "", GaldeLio.Directory5.EventItem.DirectoryEventStatusEnum.Success)

                                    Dim notificationtype As Notifications.NotificationTypeEnum
                                    ' The reason selects the notification type. Overwriting and
                                    ' RemoveOldEntries each have their own type, and any other
                                    ' value falls to ScheduleUserRemovedHours.
                                    Select Case reason
                                        Case DeleteHoursParams.DeleteHoursReasonEnum.Overwriting
                                            notificationtype = Notifications.NotificationTypeEnum.ScheduleOverwritingHours
                                        Case DeleteHoursParams.DeleteHoursReasonEnum.RemoveOldEntries
                                            notificationtype = Notifications.NotificationTypeEnum.ScheduleAutoRemovedOldEntries
                                        Case Else
                                            notificationtype = Notifications.NotificationTypeEnum.ScheduleUserRemovedHours
                                    End Select

                                    ' The four placeholder values are the station name (or the
                                    ' station id when StationInfo is Nothing), the user name, and
                                    ' the hour in local time twice, because the deleted range
                                    ' starts and ends on the same hour.
                                    Dim ntfnParams As Notifications.NotificationParams = Notifications.Manager.GetNotificationParams(notificationtype,
                                                                New String() {CStr(If(Me.StationInfo IsNot Nothing, Me.StationInfo.StationName, CObj(Me.StationId))), If(currentUser Is Nothing, "(Unknown)", currentUser.Name), hourBaseUtc.ToLocalTime.ToString, hourBaseUtc.ToLocalTime.ToString})
#Disable Warning BC42358 ' Because this call is not awaited, execution of the current method continues before the call is completed. Consider applying the 'Await' operator to the result of the call.
                                    ' The notification is sent only when StationInfo is set, and
                                    ' is keyed by its FamilySettingsStationId. The call is not
                                    ' awaited, so the method returns without waiting for delivery,
                                    ' and any failure there is not seen here.
                                    If Me.StationInfo IsNot Nothing Then
                                        CType(Me.MyriadDatabase, MyriadDatabase).NotificationManager.TriggerNotificationAsync(notificationtype, CStr(Me.StationInfo.FamilySettingsStationId), ntfnParams)
                                    End If
#Enable Warning BC42358 ' Because this call is not awaited, execution of the current method continues before the call is completed. Consider applying the 'Await' operator to the result of the call.

                                End If
                                ___BRDebug.ExitMethod2(DebugMode.Maximum, $"RecordsUpdated:{intUpdatedRecordCount}", methodName, sourceFile, 9081)
                                Return True 'success

                            Catch ex As SqlException
                                ' SqlException is caught separately only to word the error report
                                ' as an SQL database failure; otherwise the handling matches the
                                ' general handler below.
                                trans.Dispose()

                                ''add to the history file
                                Me.LogActionWithDatesToHistory(SecurityLogging.ScheduledLogEventIdsEnum.LogRemoved, hourBaseUtc, Nothing, "failed while removing the Log items - " & ex.Message, GaldeLio.Directory5.EventItem.DirectoryEventStatusEnum.Failed)
                                ___BRDebug.ReportError($"deleting the hour '{hourBaseUtc.ToLocalTime}' from the log in the SQL database", ex, silentmode)
                                ___BRDebug.ExitMethod2(DebugMode.Maximum, "failed", methodName, sourceFile, 9104)
                                Return False
                            Catch ex As Exception
                                trans.Dispose()

                                ''add to the history file
                                Me.LogActionWithDatesToHistory(SecurityLogging.ScheduledLogEventIdsEnum.LogRemoved, hourBaseUtc, Nothing, "failed while removing the Log items - " & ex.Message, GaldeLio.Directory5.EventItem.DirectoryEventStatusEnum.Failed)
                                ___BRDebug.ReportError($"deleting the hour '{hourBaseUtc.ToLocalTime}' from the log in the database", ex, silentmode)
                                ___BRDebug.ExitMethod2(DebugMode.Maximum, "failed", methodName, sourceFile, 9124)
                                Return False
                            Finally
                                ' Runs after success and after both failure handlers, closing the
                                ' connection before the Using block disposes it.
                                cn.Close()

                            End Try
                        End Using 'cmd

                    End Using 'cn

                Catch ex As Exception
                    ' A failure here happens outside the per-command handlers, so no history entry
                    ' is written and only the error is reported.
                    ___BRDebug.ReportError($"opening a connection to the database to delete the hour '{hourBaseUtc.ToLocalTime}' from the log", ex, silentmode)
                    ___BRDebug.ExitMethod2(DebugMode.Maximum, "Failed", methodName, sourceFile, 9138)
                    Return False

                End Try
            End Using 'trans

        Catch ex As Exception
            ___BRDebug.ReportError($"creating a transaction to delete the hour '{hourBaseUtc.ToLocalTime}' from the log", ex, silentmode)
            ___BRDebug.ExitMethod2(DebugMode.Maximum, "Failed", methodName, sourceFile, 9145)
            Return False
        End Try

    End Function

#End Region

End Class
