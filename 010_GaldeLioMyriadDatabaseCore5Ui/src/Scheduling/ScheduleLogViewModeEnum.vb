Imports System.ComponentModel

Namespace Scheduling
''' <summary>
''' What a ScheduleLogView run does over its range. The descriptions are the captions the view
''' shows for each mode. Scheduling is the name the playout log view asks for a schedule run by.
''' </summary>
Public Enum ScheduleLogViewModeEnum
    <Description("Schedule")>
    Schedule = 0
    <Description("Unschedule")>
    UnSchedule = 1
    <Description("Schedule Adverts Only")>
    ScheduleAdverts = 2
    <Description("Remove Adverts Only")>
    RemoveAdverts = 3
    <Description("Schedule")>
    Scheduling = Schedule
End Enum
End Namespace
