Imports System.ComponentModel
Imports GaldeLio.Common5
Imports Newtonsoft.Json

Namespace Scheduling

    ''' <summary>
    ''' Stores the parameters from the call to schedule the log.
    ''' </summary>
    Public Class UnScheduleParams

#Region "Other Properties"

        ''' <summary>
        ''' Runtime references are marked JsonIgnore so Json.NET writes only the hour range, mode,
        ''' reason and removal choices.
        ''' </summary>
        <JsonIgnore>
        Public Sender As Object

        ''' <summary>
        ''' The first hour to schedule.
        ''' </summary>
        Public Property FirstHourUtc() As DateTime

        ''' <summary>
        ''' The last hour to schedule.
        ''' </summary>
        Public Property LastHourUtc() As DateTime

        <JsonIgnore>
        Public AppCallback As IAppCallback

        ''' <summary>
        ''' When this is turned on it will process the scheduling task immediately without intermediate windows popping
        ''' up. When turned off it behaves normally.
        ''' </summary>
        ''' <returns></returns>
        Public Property SilentMode As Boolean

        <JsonIgnore>
        Public Progress As ProgressClass

        <JsonIgnore>
        Public WaitCursor As WaitCursor

#End Region

#Region "Unschedule Properties"

        ''' <summary>
        ''' The reason why unschedule is called.
        ''' </summary>
        ''' <returns></returns>
        Public Property Reason As ReasonEnum

        ''' <summary>
        ''' Removes all items regardless of what LinkCategoriesToUnSchedule or SongCategoriesToUnSchedule lists 
        ''' contain.
        ''' </summary>
        ''' <returns></returns>
        Public Property RemoveAllItems As Boolean

        ''' <summary>
        ''' The list of Song categories to unschedule.
        ''' </summary>
        ''' <returns></returns>
        Public Property SongCategoriesToUnSchedule As List(Of Integer)

        ''' <summary>
        ''' The list of Link categories to unschedule.
        ''' </summary>
        ''' <returns></returns>
        Public Property LinkCategoriesToUnSchedule As List(Of Integer)

        ''' <summary>
        ''' Indicates whether adverts should be removed during the unscheduling
        ''' </summary>
        ''' <returns></returns>
        Public Property RemoveAdverts As Boolean

#End Region

#Region "Scheduling constructor"

        ''' <summary>
        ''' Sets the minimum parameters required to unschdule an Hour in the Event Log. By default 
        ''' all Song and Link items will be unscheduled.
        ''' For more control manually set the SongCategoriesToUnSchedule and LinkCategoriesToUnSchedule
        ''' items. =True to remove all items regardless of category.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Sets the minimum parameters required to unschdule an Hour in the Event Log. By default 
        ''' all Song and Link items will be unscheduled.
        ''' For more control manually set the SongCategoriesToUnSchedule and LinkCategoriesToUnSchedule
        ''' items. =True to remove all items regardless of category.
        ''' </summary>
        ''' <param name="sender">A reference to the object that is calling this method.</param>
        ''' <param name="firstHourUtc"></param>
        ''' <param name="lastHourUtc"></param>
        Public Sub New(ByVal sender As Object, ByVal firstHourUtc As DateTime, ByVal lastHourUtc As DateTime,
                       ByVal reason As ReasonEnum, ByVal waitCursor As WaitCursor)

            ' Only these five values are set. The category lists stay Nothing, and RemoveAllItems,
            ' RemoveAdverts and SilentMode stay False until assigned afterwards.
            Me.Sender = sender
            Me.FirstHourUtc = firstHourUtc
            Me.LastHourUtc = lastHourUtc
            Me.Reason = reason
            Me.WaitCursor = waitCursor

        End Sub

#End Region

        ''' <summary>
        ''' The reason why they are unscheduling the log.
        ''' </summary>
        Public Enum ReasonEnum As Integer
            ''' <summary>
            ''' Members number from 0 in declaration order. Json.NET writes enums as integers by
            ''' default, so inserting or reordering members changes what saved values mean.
            ''' </summary>
            StartingEmptyLog
            EmergencyEndOfLog
            UserAskedToFill
            RemoteUserAskedToFill
            CommandLineUtility
            Command
            ScheduleAhead
            ''' <summary>The user removed the hours from the schedule log window.</summary>
            UnSchedule
        End Enum

    End Class

    ''' <summary>
    ''' Determines the result of scheduling.
    ''' </summary>
    Public Structure UnScheduleResult

        ''' <summary>
        ''' A default structure holds False and Nothing, so an unset result reads as a failure with
        ''' no reason.
        ''' </summary>
        Public Property UnSchedulingResult() As Boolean

        Public Property FailureReason() As String

        Public Sub New(ByVal newResult As Boolean)
            Me.UnSchedulingResult = newResult
        End Sub

        Public Sub New(ByVal newResult As Boolean, failureReason As String)
            Me.UnSchedulingResult = newResult
            Me.FailureReason = failureReason
        End Sub

        Public Overrides Function ToString() As String
            ' In VB a Nothing string compares as empty, so neither adds a reason. (False, "disk
            ' full") gives "Result: Failed, Reason: disk full"; (False) gives "Result: Failed".
            Return If(Me.UnSchedulingResult, "OK",
             "Result: Failed" & If(FailureReason > "", ", Reason: " & FailureReason, ""))
        End Function


    End Structure

End Namespace
