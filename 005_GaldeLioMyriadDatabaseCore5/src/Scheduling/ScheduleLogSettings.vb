Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace Scheduling

    ''' <summary>
    ''' All the individual settings that come under the Schedule Log Settings tab
    ''' <value>Text looking class.</value>
    ''' </summary>
    Public Class ScheduleLogSettings

#Region "Scheduling Steps Settings"

        ''' <summary>
        ''' Flag to determine whether or not to Create schedule. 
        ''' </summary>
        ''' <returns></returns>
        <DataMember(EmitDefaultValue:=False)>
        <DefaultValue(True)>
        Public Property CreateSchedule() As Boolean = True

        ''' <summary>
        ''' Flag to determine whether or not to schedule the Songs on each hour.
        ''' </summary>
        ''' <returns></returns>
        <DataMember(EmitDefaultValue:=False)>
        <DefaultValue(True)>
        Public Property ScheduleSongs() As Boolean = True

        ''' <summary>
        ''' User defined list of the Songs Category which needs to be scheduled.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        Public Property SongCategoryOrder As New List(Of ScheduleCategorySettings)

        ''' <summary>
        ''' Flag to determine whether or not to schedule the Links on each hour.
        ''' </summary>
        ''' <returns></returns>
        <DataMember(EmitDefaultValue:=False)>
        <DefaultValue(True)>
        Public Property ScheduleLinks() As Boolean = True

        ''' <summary>
        ''' User defined list of the Links Category which needs to be scheduled.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        Public Property LinkCategoryOrder As New List(Of ScheduleCategorySettings)

        ''' <summary>
        ''' Flag to determine whether or not to schedule the Advert breaks on each hour.
        ''' </summary>
        ''' <returns></returns>
        <DataMember(EmitDefaultValue:=False)>
        <DefaultValue(True)>
        Public Property ScheduleAdverts() As Boolean = True

        ''' <summary>
        ''' Plain DataMember, so unlike the other step flags this is written whether True or False.
        ''' </summary>
        <DataMember>
        Public Property ShowScheduledLog As Boolean = True

        ''' <summary>
        ''' Flag to determine whether or not to run the Scheduled Log Warnings report.
        ''' </summary>
        ''' <returns></returns>
        <DataMember>
        Public Property ShowWarnings() As Boolean = True

#End Region

#Region "ScheduleCategorySettings"
        ''' <summary>
        ''' Entries carry no position field, so the scheduling order is held only by their place in
        ''' SongCategoryOrder or LinkCategoryOrder.
        ''' </summary>
        Public Class ScheduleCategorySettings

            ''' <summary>
            ''' Always written, including 0, because EmitDefaultValue is left at True.
            ''' </summary>
            <DataMember>
            Public Property CategoryNumber As Integer

            ''' <summary>
            ''' EmitDefaultValue compares against the CLR default, which is False, not against
            ''' DefaultValue(True). An inactive category is therefore the value left out when
            ''' written, and an active one is always written.
            ''' </summary>
            <DataMember(EmitDefaultValue:=False)>
            <DefaultValue(True)>
            Public Property IsActive As Boolean = True
        End Class

#End Region

    End Class

End Namespace
