' Walks every hour from FirstHourUtc to LastHourUtc and finds the clock for each one, so gaps can
' be reported before scheduling starts. The station's clock assignment set is read once. Each
' hour's local time selects an assignment, and its clock is read through a cache keyed by clock
' reference. Hours with no readable clock, even after checking answers the caller already gave, go
' into AskForClockForHours. Hours whose clock has an ask-year go into AskForClockYear.
Option Explicit On
Option Strict On
Imports System.Threading.Tasks
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5.Schedule

Partial Public Class AutoSchedule
    Public Async Function PreScheduleCheckAsync(ByVal params As AutoScheduleParams) As Task(Of PreScheduleCheckResult)
        ___BRDebug.EnterMethod()
        Dim result As New PreScheduleCheckResult
        Dim progress As ProgressClass = params.Progress

        Dim stationInfo As StationInfo = MyriadDatabase.GetStationInfo(StationId)
        Dim ourStationAttributesId As Integer = MyriadDatabase.GetStationAttributesId(stationInfo.FamilyStationId)
        Dim clockAssignmentSet As ClockAssignmentSet = Await MyriadDatabase.ScheduleStorage.ReadClockAssignmentSetAsync(0, stationInfo.FamilyStationId, params.SilentMode)
        If clockAssignmentSet Is Nothing Then
            If params.SilentMode = False Then
                ' Cursor override is switched off only while the message box is open, then
                ' restored.
                If params.WaitCursor IsNot Nothing Then params.WaitCursor.DisableCursorOverride = True
                MessageBox.Show("The Clock Assignment set could not be found, so scheduling could not continue", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                If params.WaitCursor IsNot Nothing Then params.WaitCursor.DisableCursorOverride = False
            End If
            ___BRDebug.ExitMethod("Clock Assignment Set missing")
            ' A fresh result holding only the fail message is returned, and no hours are examined.
            Return New PreScheduleCheckResult() With {.FailMessage = "Clock Assignment Set could not be found"}
        End If

        ' Only successful reads are cached, so a reference that fails to read is retried for every
        ' hour that uses it.
        Dim clocksByReference As New Dictionary(Of Integer, Clock)

        ' Loop through the hours
        Dim dateAndTime As Date = params.FirstHourUtc
        Do While dateAndTime <= params.LastHourUtc

            ' Example: first 00:00 and last 04:00 gives 0.25 at 01:00, shown as 25. A single-hour
            ' range reports 0 instead of dividing by zero.
            Dim currentProgress As Double = If(params.LastHourUtc = params.FirstHourUtc, 0.0, CDbl(dateAndTime.Ticks - params.FirstHourUtc.Ticks) / CDbl(params.LastHourUtc.Ticks - params.FirstHourUtc.Ticks))
            If progress IsNot Nothing Then progress.CurrentActionProgress = 100 * currentProgress

            Dim clockAssignmentItem As ClockAssignmentItem = Nothing
            ' Assignments are looked up by local time, while the loop and result lists use UTC.
            clockAssignmentItem = clockAssignmentSet.GetHourAssignment(dateAndTime.ToLocalTime)

            ' Get the clock for that hour
            Dim clock As Clock = Nothing
            If clockAssignmentItem IsNot Nothing Then

                If clocksByReference.TryGetValue(clockAssignmentItem.ClockInfo.ClockReference, clock) = False Then
                    clock = Await MyriadDatabase.ScheduleStorage.ReadClockAsync(clockAssignmentItem.ClockInfo.ClockReference, ourStationAttributesId, True, params.SilentMode)

                    If clock IsNot Nothing Then
                        clocksByReference.Add(clockAssignmentItem.ClockInfo.ClockReference, clock)
                    End If
                End If

                If clock IsNot Nothing Then
                    ' A cached clock is dropped when its reference differs from the item's own
                    ' ClockReference. The clock read below by the item's reference is not cached.
                    If clock.ClockReference <> clockAssignmentItem.ClockReference Then
                        ' Get the correct clock as it must be from an old version
                        clock = Nothing
                    End If
                End If

                If clock Is Nothing Then
                    clock = Await MyriadDatabase.ScheduleStorage.ReadClockAsync(clockAssignmentItem.ClockReference, ourStationAttributesId, True, params.SilentMode)
                End If
            Else
                clock = Nothing
            End If

            If clock Is Nothing Then
                If params.AskForClockForHoursAnswers IsNot Nothing Then
                    Dim clockReference As Integer = 0
                    ' Answers are keyed by the same UTC hour as the loop.
                    If params.AskForClockForHoursAnswers.TryGetValue(dateAndTime, clockReference) Then
                        clock = Await MyriadDatabase.ScheduleStorage.ReadClockAsync(clockReference, ourStationAttributesId, True, params.SilentMode)
                    End If
                End If
            End If
            If clock Is Nothing Then
                ' An answered hour is listed again if its answered clock cannot be read.
                result.AskForClockForHours.Add(dateAndTime)
            Else
                ' If the clock is missing a year but we are dealing with a year location
                If clock.HasAskYear() Then result.AskForClockYear.Add(dateAndTime)
            End If

            ' The loop includes LastHourUtc itself.
            dateAndTime += TimeSpan.FromHours(1)

        Loop

        ___BRDebug.ExitMethod()
        Return result
    End Function

End Class
