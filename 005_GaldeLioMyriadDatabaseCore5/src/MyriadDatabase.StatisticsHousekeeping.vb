#Region "Option Statements"

Option Explicit On
Option Strict On
Option Infer On

#End Region

#Region "Imports"

Imports System.IO.Compression
Imports System.Transactions
Imports GaldeLio.Multimedia5
Imports GaldeLio.Common5
Imports Newtonsoft.Json.Linq
Imports System.Net.Http
Imports GaldeLio.Directory5
Imports System.Threading

#End Region

Partial Public Class MyriadDatabase
    Inherits MyriadDatabaseBase

#Region "Constructors"

#End Region

#Region "Properties"

#End Region

    ''' <summary>
    ''' Async Sub returns nothing a caller can await, so every failure is reported inside. The copy
    ''' of sharedProps gives both events the properties as they were at entry.
    ''' </summary>
    Public Async Sub SendStationStatisticsAsync(stationId As Integer, sharedProps As Dictionary(Of String, String), silentMode As Boolean)
        If Metrics.IsInitialized Then
            Dim dbStartDateTime = DateTime.Now
            If sharedProps Is Nothing Then sharedProps = New Dictionary(Of String, String)
            Dim backupProps = New Dictionary(Of String, String)(sharedProps)

            Try
                Using conn = GetNewDbConnection(False)
                    ' Metric values must be Double, so the station id is stored as one.
                    Dim metrics1 As New Dictionary(Of String, Double) From {{"stationId", stationId}}

                    ' Myriad Schedule Clock Count
                    Try
                        Using sqlCommand = New SqlClient.SqlCommand("SELECT COUNT([ClockReference]) FROM [Clocks] Where StationId=@StationId", conn)
                            Dim clockCount As Double
                            Dim scalarValue As Object

                            sqlCommand.Parameters.AddWithValue("@StationId", stationId)
                            scalarValue = Await sqlCommand.ExecuteScalarAsync()
                            ' COUNT always returns one row, so the scalar is never DBNull. If a
                            ' query fails, its metric is left out and the event is still sent.
                            clockCount = CDbl(scalarValue)
                            metrics1.Add("clockCount", clockCount)
                        End Using
                    Catch ex As Exception
                        BRDebug.ReportError("reading basic database Myriad Schedule Clock statistics", ex, silentMode)
                    End Try

                    ' Myriad Schedule Clock Assignment Count
                    Try
                        ' COUNT(DISTINCT) skips the NULL references from the outer join, so sets
                        ' with no items add nothing to the count.
                        Using sqlCommand = New SqlClient.SqlCommand("SELECT COUNT(DISTINCT ClockAssignmentSetItems.ClockReference) 
                                                                        FROM ClockAssignmentSets LEFT OUTER JOIN
                                                                             ClockAssignmentSetItems ON ClockAssignmentSets.SetReference = ClockAssignmentSetItems.SetReference 
                                                                 WHERE StationId=@StationId", conn)
                            Dim assignmentsCount As Double
                            Dim scalarValue As Object

                            sqlCommand.Parameters.AddWithValue("@StationId", stationId)
                            scalarValue = Await sqlCommand.ExecuteScalarAsync()
                            assignmentsCount = CDbl(scalarValue)
                            metrics1.Add("assignmentsCount", assignmentsCount)
                        End Using
                    Catch ex As Exception
                        BRDebug.ReportError("reading basic database Myriad Schedule Clock Assignment statistics", ex, silentMode)
                    End Try

                    MetricsWatcher.TrackEvent("Schedule.Statistics", backupProps, metrics1)

                    ' Log Item Count
                    Dim metrics2 As New Dictionary(Of String, Double)
                    Dim logTable = MyriadLog.GetLogTableName(stationId)
                    Try
                        ' A table name cannot be a SQL parameter, so the name from GetLogTableName
                        ' is put into the text.
                        Using sqlCommand = New SqlClient.SqlCommand($"SELECT count([Reference]) FROM [{logTable}]", conn)
                            Dim counter As Double
                            Dim scalarValue As Object
                            scalarValue = Await sqlCommand.ExecuteScalarAsync()
                            counter = CDbl(scalarValue)

                            ' The station id is added only after the count succeeds, so on failure
                            ' the event is sent with no metrics.
                            metrics2.Add("stationId", stationId)
                            metrics2.Add("logItemsCount", counter)
                        End Using
                    Catch ex As Exception
                        BRDebug.ReportError("reading basic database log Item statistics", ex, silentMode)
                    End Try

                    MetricsWatcher.TrackEvent("LogItem.Statistics", backupProps, metrics2)
                End Using

                ' The duration covers both events; it is skipped only when opening the connection
                ' or sending an event throws.
                MetricsWatcher.TrackMetric("StatisticsLoadDuration", (DateTime.Now - dbStartDateTime).TotalMilliseconds, Nothing)
            Catch ex As Exception
                BRDebug.ReportError("opening the database to gather station statistics", ex, silentMode)
            End Try
        End If
    End Sub

    Private Async Sub HouseKeepingTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles HouseKeepingTimer.Elapsed
        ' check if we acctually have a settings object
        If String.IsNullOrWhiteSpace(_DatabaseConnectionString) = False Then
            ' check how long since we last updated the database last access date/time - do at least every two minutes (default if no value set)
            If (Now() - _LastDatabaseAccessedTimer).TotalSeconds > 120 Then UpdateDatabaseLastAccessedAsync(True)
            ' if it has been LESS than 5 minutes SINCE LAST RUN TIME,
            '   and the LAST RUN TIME is NOT zero/blank/unitialised, then
            '   DON'T DO ANYTHING....
            If Not (_LastHousekeepingCheckedDateTimeUtc <> Nothing AndAlso
                    DateTime.UtcNow <= _LastHousekeepingCheckedDateTimeUtc.AddMinutes(5)) Then
                Try
                    Await CheckAndRunHousekeepingAsync(False)
                Catch ex As Exception
                    ' dont need to do anything if we fail - it will try again at the next timer elapse
                End Try
            End If
        End If
        ' The timer is started again even when no connection string is set, so the checks keep
        ' repeating.
        HouseKeepingTimer?.Start()
    End Sub

    Private Async Sub UpdateDatabaseLastAccessedAsync(silentMode As Boolean)
        ' For example, product name "Player" and version "5.0" give "Player v5.0".
        Dim applicationInfo = String.Format("{0} v{1}", ___BRGeneral.GetApplicationProductName, ___BRGeneral.GetApplicationVersionString)
        If Await DatabaseFn.SetDatabaseLastAccessedAsync(_DatabaseConnectionString, 0, DateTime.UtcNow, applicationInfo, silentMode) = True Then _LastDatabaseAccessedTimer = Now()
    End Sub

    ''' <summary>
    ''' called from a timer, checks to see if any housekeeping needs to be done on the database
    ''' </summary>
    ''' <param name="forceHousekeeping"></param>
    ''' <remarks></remarks>
    Private Async Function CheckAndRunHousekeepingAsync(forceHousekeeping As Boolean) As Task
        BRDebug.EnterMethod2(DebugMode.Normal, "")
        ' The check time is stamped before the settings test, so a missing settings object still
        ' holds off the next attempt for five minutes.
        _LastHousekeepingCheckedDateTimeUtc = DateTime.UtcNow
        If DatabaseSettings Is Nothing Then
            BRDebug.ExitMethod2(DebugMode.Normal, "No database settings object")
            Exit Function
        End If
        With DatabaseSettings
            Dim houseKeepingTasks As New List(Of Task)

            ' DATABASE SETTINGS CONTROL CLEANUP OF THE MEDIA RECYCLE FOLDER - THEREFORE IF IT IS OLDER THAN A COUPLE OF DAYS WE SHOULD RUN IT...
            Dim cleanMediaLastDateScanned = .LastMediaRecycleCleanupStartedUtc
            If forceHousekeeping _
            OrElse cleanMediaLastDateScanned = Nothing _
            OrElse DateTime.UtcNow >= cleanMediaLastDateScanned.AddDays(1) Then
                ' Any earlier cleanup still running is cancelled before a new one starts, so two
                ' recycle-folder cleanups never share the field.
                If _CleanupMediaRecycleCTS IsNot Nothing Then
                    Try
                        Try
                            _CleanupMediaRecycleCTS.Cancel()
                        Catch
                        End Try
                    Finally
                        _CleanupMediaRecycleCTS = Nothing
                    End Try
                End If
                ' The start date is saved before the cleanup task begins, so a cleanup that fails
                ' or is cancelled is not retried until a day later unless housekeeping is forced.
                .SetLastMediaRecycleCleanupStartedDate()
                _CleanupMediaRecycleCTS = New CancellationTokenSource
                ' YOU DON'T NEED TO AWAIT THIS CLEAN-UP (NOW) - as the delete operation 
                ' itself will pick up old files to delete and work its way backwards and 
                ' then eventually get to all the items
                houseKeepingTasks.Add(Media?.CleanupMediaRecycleFolderAsync(_CleanupMediaRecycleCTS.Token))
            End If

            ' OK - THIS IS A SLOWER PROCESS THAT NEEDS TO BE DONE AT LEAST ONCE PER DAY
            If .Media.AutomaticallyDeleteExpiredMedia AndAlso .Media.RecycleDeletedMedia Then
                ' in theory, this should run when needed.....
                Dim expiredLastDateScanned = .LastDeleteExpiredMediaStartedUtc
                ' Expired media is rechecked an hour after the last start, and only when both
                ' automatic deletion and recycling of deleted media are enabled.
                If forceHousekeeping _
                OrElse expiredLastDateScanned = Nothing _
                OrElse DateTime.UtcNow >= expiredLastDateScanned.AddHours(1) Then
                    .SetLastDeleteExpiredMediaStartedDate()
                    ' BETTER TO RUN IN PARALLEL OTHER TASKS ALSO.....
                    ' don't really want to check for config recordings and reports expiration - as I need to check these individually and make sure that they are safe to delete (you may want to keep it rather than delete it)...
                    If _DeleteExpiredMediaCTS IsNot Nothing Then
                        Try
                            Try
                                _DeleteExpiredMediaCTS.Cancel()
                            Catch
                            End Try
                        Finally
                            _DeleteExpiredMediaCTS = Nothing
                        End Try
                    End If
                    _DeleteExpiredMediaCTS = New CancellationTokenSource
                    Dim deleteExpiredMediaTask = Media?.DeleteExpiredMediaAsync(0, 0, Nothing, _DeleteExpiredMediaCTS.Token, True)
                    If deleteExpiredMediaTask IsNot Nothing Then houseKeepingTasks.Add(deleteExpiredMediaTask)
                End If
            End If
            ' Task failures are ignored here because the start dates are already saved; the next
            ' run waits for the normal interval.
            Try : Await Task.WhenAll(houseKeepingTasks) : Catch : End Try

        End With

        BRDebug.ExitMethod2(DebugMode.Normal, "")
    End Function

End Class
