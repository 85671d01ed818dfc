' Schedules one or more hours into a station's shared playout log. It checks the database,
' parameters and station, and returns a failed result if any is missing. It then works out the
' hour window and hands the work to the enhanced or basic scheduler, as the database scheduling
' settings choose.
Imports GaldeLio.Common5

Partial Public Class AutoSchedule

   ''' <summary>
   ''' Will schedule all hours between Station's First Playable Hour and Last Playable Hour
   ''' No dayparts will be factored
   ''' </summary>
   ''' <param name="params">Includes Dates inclusive to schedule and Already Scheduled +Backsell Behavior</param>
   ''' <returns>Result Object with Success bool and Message string paired with log details</returns>
   Public Async Function ScheduleHoursIntoLogAsync(params As AutoScheduleParams) As Task(Of AutoScheduleResult)
      Dim result As AutoScheduleResult

      ___BRDebug.EnterMethod2(DebugMode.Normal, $"stationId:{StationId}")
      ' Each guard logs its exit before returning, so the debug enter and exit calls stay paired.
      If MyriadDatabase Is Nothing Then
         ___BRDebug.ExitMethod2(DebugMode.Normal, "No database specified")
         Return New AutoScheduleResult(False, "No open database")
      End If

      If params Is Nothing Then
         ___BRDebug.ExitMethod2(DebugMode.Normal, "No params specified")
         Return New AutoScheduleResult(False, "No scheduling parameters")
      End If

      Dim station = MyriadDatabase.Stations.Item(StationId)
      If station Is Nothing Then
         ___BRDebug.ExitMethod2(DebugMode.Normal, "not a valid station")
         Return New AutoScheduleResult(False, "Not a valid Station")
      End If

      Dim preferredLog As ILog = MyriadDatabase.GetSharedPlayoutLog(StationId, params.SilentMode)
      Dim firstHourToScheduleUtc As DateTime = params.FirstHourUtc
      ' The last hour is cut to its start plus 59 minutes, so 14:37 becomes 14:59 and the whole
      ' final hour is included.
      Dim lastHourToScheduleUtc As DateTime = params.LastHourUtc.Date.AddHours(params.LastHourUtc.Hour).AddMinutes(59)

      ' A first hour in year 1 or earlier, such as an unset DateTime, means scheduling continues
      ' from the existing log.
      If firstHourToScheduleUtc.Year <= 1 Then
         'use existing log
         Dim logAnchor As LogItemSequence = MyriadDatabase.GetSharedPlayoutLog(StationId, params.SilentMode).ReadLastSequence()

         ' A positive SequenceBase means the log already holds a sequence, so scheduling starts
         ' one hour after that sequence's base time.
         If logAnchor.SequenceBase > 0 Then
            firstHourToScheduleUtc = logAnchor.SequenceBaseDateTimeUtc().AddHours(1)
         Else
            ' With an empty log, the current local hour is rounded down and moved forward one
            ' hour, so 10:25 gives 11:00.
            firstHourToScheduleUtc = New DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, DateTime.Now.Hour, 0, 0, DateTimeKind.Local).AddHours(1)
         End If

         ' Here the window is exactly one hour, for example 11:00 to 11:59.
         lastHourToScheduleUtc = firstHourToScheduleUtc.AddMinutes(59)
      End If

      ' Both schedulers receive the same arguments, so only the setting decides which one builds
      ' the result.
      If (MyriadDatabase.DatabaseSettings.Scheduling.EnhancedMode) Then
         result = Await ScheduleHoursIntoLogEnhancedAsync(params, station, firstHourToScheduleUtc, lastHourToScheduleUtc, preferredLog)
      Else
         result = Await ScheduleHoursIntoLogBasicAsync(params, station, firstHourToScheduleUtc, lastHourToScheduleUtc, preferredLog)
      End If

      ___BRDebug.ExitMethod2(DebugMode.Normal, "Success " & result.ToString())
      Return result
   End Function

End Class
