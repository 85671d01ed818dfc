Imports System.Windows
Imports GaldeLio.MyriadDatabaseCore5.Schedule

Partial Public Class DbCoreShared

    ''' <summary>
    ''' Asks which of the station's clocks to use for the hour (the default clock recommended), then
    ''' shows its settings as the flags allow. Returns the clock as edited, or Nothing when the user
    ''' cancels or the clock cannot be read. Runs on the UI thread.
    ''' </summary>
    Private Shared Async Function GetClockCoreAsync(parentElement As FrameworkElement, database As MyriadDatabase, station As StationInfo, destinationHourUtc As Date?, defaultClockReference As Integer, flags As EditClockWindow.EnableClockSettingsFlags) As Task(Of Clock)
        Dim owner = TryCast(parentElement, Window)
        If owner Is Nothing AndAlso parentElement IsNot Nothing Then owner = Window.GetWindow(parentElement)

        Dim selectWindow As New SelectClockWindow(database, station.StationId) With {.DestinationHourDateTimeUtc = destinationHourUtc}
        If owner IsNot Nothing Then selectWindow.Owner = owner
        selectWindow.LoadClocks(defaultClockReference)
        If selectWindow.ShowDialog() <> True OrElse selectWindow.SelectedClock Is Nothing Then Return Nothing

        Dim clock = Await database.ScheduleStorage.ReadClockAsync(selectWindow.SelectedClock.ClockReference, database.GetStationAttributesId(station.StationId), True, False)
        If clock Is Nothing Then Return Nothing

        Dim editWindow As New EditClockWindow(database, clock, flags)
        If owner IsNot Nothing Then editWindow.Owner = owner
        If editWindow.ShowDialog() <> True Then Return Nothing
        Return clock
    End Function

End Class
