' Adds the ScheduleHours event and its argument class to the partial IViewTileScheduledLog
' interface. The arguments carry the database, station id, view mode and an optional UTC hour
' range, and either bound may be Nothing. The constructor takes mode first, unlike the field
' order, and copies each argument into a public field.
Imports GaldeLio.MyriadDatabaseCore5

Partial Public Interface IViewTileScheduledLog
    Inherits IViewTile

    Class ScheduleHoursEventArgs : Inherits EventArgs
        Public Database As MyriadDatabaseBase
        Public StationId As Integer
        Public StartHourUtc As Nullable(Of Date)
        Public EndHourUtc As Nullable(Of Date)
        Public Mode As MyriadDatabaseCore5.Ui.Scheduling.ScheduleLogViewModeEnum

        Public Sub New(ByVal mode As MyriadDatabaseCore5.Ui.Scheduling.ScheduleLogViewModeEnum, ByVal database As MyriadDatabaseBase, ByVal stationId As Integer, ByVal startHourUtc As Nullable(Of Date), ByVal endHourUtc As Nullable(Of Date))
            Me.Mode = mode
            Me.Database = database
            Me.StationId = stationId
            Me.StartHourUtc = startHourUtc
            Me.EndHourUtc = endHourUtc
        End Sub

    End Class

    Event ScheduleHours(ByVal sender As IViewTileScheduledLog, ByVal e As ScheduleHoursEventArgs)
End Interface
