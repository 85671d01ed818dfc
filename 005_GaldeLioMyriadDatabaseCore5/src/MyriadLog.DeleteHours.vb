' Deletes a range of whole hours from a station's scheduled log inside one database transaction.
' The method checks the requested UTC range and widens it to hour boundaries, then turns both ends
' into sequence-base integers. It deletes in a fixed order: notes joined to log rows, rejected
' items joined to log rows, advert breaks by station and date, and then the log rows themselves.
' It commits only after the last delete. A SqlException in any step rolls back, writes a failure
' to history, reports the error and returns False. On success it writes history entries and may
' trigger a notification.
#Region "Imports"
Imports System.Data.SqlClient
Imports GaldeLio.Common5.CommonFunctions
Imports GaldeLio.Common5.Types
Imports GaldeLio.MyriadMediaEngineCore5
Imports System.ComponentModel


#End Region  ' Imports

Partial Public Class MyriadLog : Implements ILog, INotifyPropertyChanged

#Region "Public Methods"

#Region "Hours"


    ''' <summary>
    ''' Returns True only after the transaction has committed. FirstHourUtc and LastHourUtc on
    ''' params are overwritten with their rounded values, so the caller's object holds the widened
    ''' range after the call.
    ''' </summary>
    Public Async Function DeleteHoursAsync(ByVal params As DeleteHoursParams, reporting As ImportLogReportingEnum, progress As Common5.ProgressClass) As Task(Of Boolean)
        Dim rows As Integer
        Dim breakRows As Integer
        Dim startSeq As Integer
        Dim endSeq As Integer
        Dim reportMessageBoxes As Boolean

        ' The debug mode is set before the enter call so that this early exit still produces a
        ' matching enter and exit pair in the debug trace.
        If params Is Nothing Then
#Region "Debug"
            _DebugMode = DebugMode.Normal
            _DebugEnterMethod("No params supplied")
            _DebugExitMethod("No params supplied")
#End Region  ' Debug
            Return False
        End If


#Region "Debug"
        _DebugMode = DebugMode.Normal
        _DebugEnterMethod($"StartDate: {params.FirstHourUtc.ToString}, EndDate: {params.LastHourUtc.ToString}, reporting: {reporting}")
#End Region  ' Debug

        ' Despite its name, this is passed as silentMode below: True (silent) unless message boxes
        ' were asked for.
        reportMessageBoxes = (reporting <> ImportLogReportingEnum.Messageboxes)

        ' Comparing a DateTime to Nothing tests for the type's default value, 0001-01-01 00:00:00,
        ' which this method treats as an unset time.
        If params.FirstHourUtc = Nothing Then
#Region "Debug"
            _DebugExitMethod("no start time")
#End Region  ' Debug
            Return False
        End If
        If params.LastHourUtc = Nothing Then
#Region "Debug"
            _DebugExitMethod("no end time")
#End Region  ' Debug
            Return False
        End If
        ' Equal start and end pass this check, and the rounding below then turns them into a
        ' single full hour.
        If params.LastHourUtc < params.FirstHourUtc Then
#Region "Debug"
            _DebugExitMethod("end is before start")
#End Region  ' Debug
            Return False
        End If

        ' round the first down to the start of its hour
        params.FirstHourUtc = params.FirstHourUtc.Date.AddHours(params.FirstHourUtc.Hour)

        ' put the end on last hours last second
        params.LastHourUtc = params.LastHourUtc.Date.AddHours(params.LastHourUtc.Hour + 1).AddSeconds(-1)

        ' Worked example: a first hour of 10:25 becomes 10:00:00, and a last hour of 12:05 becomes
        ' 12:59:59, so three full hours are covered. At 23:xx the AddHours(24) moves to the next
        ' date, and the minus one second brings it back to 23:59:59. Both bounds go through the
        ' same conversion, and every sequence-base query compares inclusively at both ends.
        startSeq = LogItemSequence.GetSequenceBaseFromUtcDateTime(params.FirstHourUtc)
        endSeq = LogItemSequence.GetSequenceBaseFromUtcDateTime(params.LastHourUtc)

        Try

            ' The connection and the transaction are in Using blocks. Any exit path, including an
            ' exception caught by the outer handler, therefore disposes them, and disposing an
            ' uncommitted SqlTransaction rolls it back.
            Using db = Await _MyriadDatabase.GetNewDbConnectionAsync(False)
                ' All four deletes share this transaction, so either the whole range disappears or
                ' none of it does.
                Using trans = db.BeginTransaction(IsolationLevel.ReadUncommitted)

#Region "Remove Notes"
                    If progress IsNot Nothing Then
                        progress.CurrentActionCaption = "Removing Log Notes"
                        progress.CurrentActionProgress = 0
                    End If

                    ' Notes are found by joining to Log on Reference, so this step must run before
                    ' the Log rows are deleted. Once those rows are gone, the join matches nothing
                    ' and the notes would be left behind.
                    Dim sqlStatement As String = "DELETE [LogNotes] FROM [Log] INNER JOIN [LogNotes] " &
                                                 $" ON [Log].Reference = [LogNotes].LogReference" &
                                                 " WHERE [Log].SequenceBase>=@StartSequenceBase AND [Log].SequenceBase<=@EndSequenceBase"
                    sqlStatement = ProcessSqlString(sqlStatement)
                    Using sqlCmd = New SqlCommand(sqlStatement, db, trans)
                        sqlCmd.Parameters.Add("@StartSequenceBase", SqlDbType.Int).Value = startSeq
                        sqlCmd.Parameters.Add("@EndSequenceBase", SqlDbType.Int).Value = endSeq
                        Try
                            ' Only SqlException is handled at this level. Any other exception type
                            ' escapes to the outer handler at the end of the method.
                            rows = Await DatabaseFn.ExecuteNonQueryRetryAsync(sqlCmd, 5, 10)
#Region "Debug"
                            _DebugAppend($"Deleted {rows} notes")
#End Region  ' Debug
                        Catch ex As SqlException
                            Try
#Region "Debug"
                                _DebugAppend("Rollback Transaction", DebugMode.Maximum)
#End Region  ' Debug
                                ' A failure during rollback is swallowed, so that the original SQL
                                ' error is the one written to history and reported.
                                trans.Rollback()
                            Catch ex2 As Exception
                                ' just ignore
                            End Try
                            ' The failure history entry uses the rounded range, not the range the
                            ' caller passed in.
                            LogActionWithDatesToHistory(SecurityLogging.ScheduledLogEventIdsEnum.LogRemoved, params.FirstHourUtc, params.LastHourUtc, $"failed while removing the Log Notes - {ex.Message}", Directory5.EventItem.DirectoryEventStatusEnum.Failure)
#Region "Debug"
                            _DebugReportError($"deleting log notes for the date range '{params.FirstHourUtc.ToLocalTime} to {params.LastHourUtc.ToLocalTime}' from the log", ex, reportMessageBoxes)
                            _DebugExitMethod("failed")
#End Region  ' Debug
                            Return False
                        End Try
                    End Using
#End Region  ' RemoveNotes

#Region "Remove test items"
                    If progress IsNot Nothing Then
                        progress.CurrentActionCaption = "Removing tested items"
                        ' Progress moves through 0, 10, 25, 50 and 100 as the steps finish; these
                        ' figures are fixed step markers, not measured row counts.
                        progress.CurrentActionProgress = 10
                    End If

                    ' Like the notes, rejected items can only be reached through the join to Log,
                    ' so they must also be deleted before the main rows.
                    sqlStatement = "DELETE [ScheduledRejectedItems] FROM [Log] INNER JOIN [ScheduledRejectedItems] " &
                                   $" ON [Log].Reference = [ScheduledRejectedItems].LogReference" &
                                   " WHERE [Log].SequenceBase>=@StartSequenceBase AND [Log].SequenceBase<=@EndSequenceBase"
                    sqlStatement = ProcessSqlString(sqlStatement)
                    ' faster without the transation but its pointless without it because we then have to delete the rows individually
                    Using sqlCmd = New SqlCommand(sqlStatement, db, trans)
                        sqlCmd.Parameters.Add("@StartSequenceBase", SqlDbType.Int).Value = startSeq
                        sqlCmd.Parameters.Add("@EndSequenceBase", SqlDbType.Int).Value = endSeq
                        Try
                            rows = Await DatabaseFn.ExecuteNonQueryRetryAsync(sqlCmd, 5, 10)
#Region "Debug"
                            _DebugAppend($"Deleted {rows} RejectedItems")
#End Region  ' Debug
                        Catch ex As SqlException
                            Try
#Region "Debug"
                                _DebugAppend("Rollback Transaction", DebugMode.Maximum)
#End Region  ' Debug
                                trans.Rollback()
                            Catch ex2 As Exception
                                ' just ignore
                            End Try
                            LogActionWithDatesToHistory(SecurityLogging.ScheduledLogEventIdsEnum.LogRemoved, params.FirstHourUtc, params.LastHourUtc, $"failed while removing the Log RejectedItems - {ex.Message}", Directory5.EventItem.DirectoryEventStatusEnum.Failure)
#Region "Debug"
                            _DebugReportError($"deleting log RejectedItems for the date range '{params.FirstHourUtc.ToLocalTime} to {params.LastHourUtc.ToLocalTime}' from the log", ex, reportMessageBoxes)
                            _DebugExitMethod("failed")
#End Region  ' Debug
                            Return False
                        End Try
                    End Using
#End Region  ' RemoveRejectedItem


#Region "Remove breaks"
                    If progress IsNot Nothing Then
                        progress.CurrentActionCaption = "Removing advert breaks"
                        progress.CurrentActionProgress = 25
                    End If

                    ' Advert breaks are chosen by station and by ReferenceDateUtc against DateTime
                    ' bounds, not by sequence base. With the example above, every break from
                    ' 10:00:00 to 12:59:59 inclusive for this station is removed.
                    sqlStatement = "DELETE FROM [AdvertBreaks]
                                                          WHERE [AdvertBreaks].[StationId]=@StationID AND [AdvertBreaks].[ReferenceDateUtc]>=@StartDate AND [AdvertBreaks].[ReferenceDateUtc]<=@EndDate"
                    sqlStatement = ProcessSqlString(sqlStatement)
                    ' faster without the transation but its pointless without it because we then have to delete the rows individually
                    Using sqlCmd = New SqlCommand(sqlStatement, db, trans)
                        ' StationId comes from the class instance, so the method only removes
                        ' breaks belonging to the station this log serves.
                        sqlCmd.Parameters.Add("@StationId", SqlDbType.Int).Value = StationId
                        sqlCmd.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = params.FirstHourUtc
                        sqlCmd.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = params.LastHourUtc
                        Try
                            rows = Await DatabaseFn.ExecuteNonQueryRetryAsync(sqlCmd, 5, 10)
#Region "Debug"
                            _DebugAppend($"Deleted {rows} AdvertBreaksItems")
#End Region  ' Debug
                            ' The break count is kept separately because rows is overwritten by
                            ' the main delete. The history entry for breaks is written only after
                            ' the commit.
                            breakRows = rows
                        Catch ex As SqlException
                            Try
#Region "Debug"
                                _DebugAppend("Rollback Transaction", DebugMode.Maximum)
#End Region  ' Debug
                                trans.Rollback()
                            Catch ex2 As Exception
                                ' just ignore
                            End Try
                            LogActionWithDatesToHistory(SecurityLogging.ScheduledLogEventIdsEnum.LogRemoved, params.FirstHourUtc, params.LastHourUtc, $"failed while removing the AdvertBreaks Items - {ex.Message}", Directory5.EventItem.DirectoryEventStatusEnum.Failure)
#Region "Debug"
                            _DebugReportError($"deleting log AdvertBreaks Items for the date range '{params.FirstHourUtc.ToLocalTime} to {params.LastHourUtc.ToLocalTime}' from the log", ex, reportMessageBoxes)
                            _DebugExitMethod("failed")
#End Region  ' Debug
                            Return False
                        End Try
                    End Using
#End Region  ' RemoveBreaks

#Region "Remove Main Items"
                    If progress IsNot Nothing Then
                        progress.CurrentActionCaption = "Removing Log items"
                        progress.CurrentActionProgress = 50
                    End If

                    ' The target table comes from the _TableName field. Only the two sequence
                    ' bounds are passed as parameters.
                    sqlStatement = "DELETE FROM" &
                               " [" & _TableName & "] " &
                               " WHERE SequenceBase>=@StartSequenceBase AND SequenceBase<=@EndSequenceBase"
                    ' faster without the transation but its pointless without it because we then have to delete the rows individually
                    Using sqlCmd = New SqlCommand(sqlStatement, db, trans)
                        sqlCmd.Parameters.Add("@StartSequenceBase", SqlDbType.Int).Value = startSeq
                        sqlCmd.Parameters.Add("@EndSequenceBase", SqlDbType.Int).Value = endSeq
                        Try
                            rows = Await DatabaseFn.ExecuteNonQueryRetryAsync(sqlCmd, 5, 10)
                            ' Commit happens only here, after the last delete succeeds. Until then
                            ' the notes, rejected items and breaks deletions are still pending in
                            ' the transaction.
                            trans.Commit()
                            ' The isolation level is reset after the commit because this
                            ' connection was switched to ReadUncommitted by BeginTransaction.
                            DatabaseFn.ResetIsolationLevel(db)
                            If progress IsNot Nothing Then progress.CurrentActionProgress = 100
                            ' A history entry for removed breaks is written only when at least one
                            ' break row was deleted. It uses the station's description, or "ID:"
                            ' plus the number when no station info is found.
                            If breakRows > 0 Then
                                ' record this action
                                Dim stationInfo = _MyriadDatabase.GetStationInfo(StationId)
                                Dim details As String = Nothing
                                If stationInfo IsNot Nothing Then
                                    details = stationInfo.ToString
                                Else
                                    details = $"ID:{StationId}"
                                End If
                                _MyriadDatabase.LogActionToHistory(SecurityLogging.AppAreaIdsEnum.ScheduledLog, 36, details, params.FirstHourUtc, params.LastHourUtc, $"{breakRows} break items removed", Directory5.EventItem.DirectoryEventStatusEnum.Success)
                            End If
                            ' The log-removed history entry and the notification both depend on
                            ' log rows having been deleted. If only breaks were removed, neither
                            ' is produced, even though the method still returns True.
                            If rows > 0 Then
                                ' record this action
                                LogActionWithDatesToHistory(SecurityLogging.ScheduledLogEventIdsEnum.LogRemoved, params.FirstHourUtc, params.LastHourUtc, "", Directory5.EventItem.DirectoryEventStatusEnum.Success)
                                ' notify
                                Dim notificationType As Notifications.NotificationTypeEnum
                                ' Overwriting and RemoveOldEntries each have their own
                                ' notification type. Any other reason, including values added
                                ' later, is reported as a removal by a user.
                                Select Case params.Reason
                                    Case DeleteHoursParams.DeleteHoursReasonEnum.Overwriting
                                        notificationType = Notifications.NotificationTypeEnum.ScheduleOverwritingHours
                                    Case DeleteHoursParams.DeleteHoursReasonEnum.RemoveOldEntries
                                        notificationType = Notifications.NotificationTypeEnum.ScheduleAutoRemovedOldEntries
                                    Case Else
                                        notificationType = Notifications.NotificationTypeEnum.ScheduleUserRemovedHours
                                End Select
                                ' The station name is used when station info exists, otherwise the
                                ' numeric id. The user shows as "(Unknown)" when CurrentUser is
                                ' Nothing, and both times are converted to local time for display.
                                Dim notificationParams As Notifications.NotificationParams = Notifications.Manager.GetNotificationParams(notificationType, If(StationInfo IsNot Nothing, StationInfo.StationName, StationId), If(params.CurrentUser Is Nothing, "(Unknown)", params.CurrentUser.Name), params.FirstHourUtc.ToLocalTime.ToString, params.LastHourUtc.ToLocalTime.ToString)
                                If StationInfo IsNot Nothing Then
                                    ' The notification is sent only when station info was found.
                                    ' The returned task is not awaited, so this method returns
                                    ' without waiting for the notification to finish.
                                    DirectCast(MyriadDatabase, MyriadDatabase).NotificationManager.TriggerNotificationAsync(notificationType, StationInfo.FamilySettingsStationId, notificationParams)
                                End If
                            End If
#Region "Debug"
                            _DebugExitMethod($"RecordsUpdated:{rows}")
#End Region  ' Debug
                            Return True
                        Catch ex As SqlException
                            Try
#Region "Debug"
                                _DebugAppend("Rollback Transaction", DebugMode.Maximum)
#End Region  ' Debug
                                trans.Rollback()
                            Catch ex2 As Exception
                                ' just ignore
                            End Try

                            LogActionWithDatesToHistory(SecurityLogging.ScheduledLogEventIdsEnum.LogRemoved, params.FirstHourUtc, params.LastHourUtc, $"failed while removing the Log items - {ex.Message}", Directory5.EventItem.DirectoryEventStatusEnum.Failure)
#Region "Debug"
                            _DebugReportError($"deleting log hours for the date range '{params.FirstHourUtc.ToLocalTime} to {params.LastHourUtc.ToLocalTime}' from the log", ex, reportMessageBoxes)
                            _DebugExitMethod("failed")
#End Region  ' Debug
                            Return False
                        Catch ex As Exception
                            ' Non-SQL exceptions raised in this final step are handled the same
                            ' way as SQL ones: the code attempts a rollback, writes a failure to
                            ' history, reports the error and returns False.
                            Try
#Region "Debug"
                                _DebugAppend("Rollback Transaction", DebugMode.Maximum)
#End Region  ' Debug
                                trans.Rollback()
                            Catch ex2 As Exception
                                ' just ignore
                            End Try

                            LogActionWithDatesToHistory(SecurityLogging.ScheduledLogEventIdsEnum.LogRemoved, params.FirstHourUtc, params.LastHourUtc, $"failed while removing the Log items - {ex.Message}", Directory5.EventItem.DirectoryEventStatusEnum.Failure)
#Region "Debug"
                            _DebugReportError($"deleting log hours for the date range '{params.FirstHourUtc.ToLocalTime} to {params.LastHourUtc.ToLocalTime}' from the log", ex, reportMessageBoxes)
                            _DebugExitMethod("failed")
#End Region  ' Debug
                            Return False
                        Finally
                            ' This Finally runs on every exit from the final step, including the
                            ' successful return. It closes the connection before the Using blocks
                            ' dispose it.
                            db.Close()
                        End Try
                    End Using
#End Region  ' RemoveMainItems

                End Using
            End Using

        Catch ex As Exception
#Region "Debug"
            ' This outer handler catches failures to get a connection, and also non-SQL exceptions
            ' from the first three steps. In both cases the message text refers to opening the
            ' connection, and the disposed transaction undoes any deletes that have not been
            ' committed.
            _DebugReportError($"opening a connection to the database to delete the hours '{params.FirstHourUtc.ToLocalTime} to {params.LastHourUtc.ToLocalTime}' from the log", ex, reportMessageBoxes)
            _DebugExitMethod("Failed")
#End Region  ' Debug
            Return False
        End Try

    End Function

#End Region  ' Hours

#End Region  ' Public Methods

End Class
