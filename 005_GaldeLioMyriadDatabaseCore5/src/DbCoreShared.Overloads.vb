Imports System.Windows
Imports GaldeLio.MyriadDatabaseCore5.Schedule

Partial Public Class DbCoreShared

    ''' <summary>
    ''' Fills the view of a media item with the station's attributes (from the station's own
    ''' attributes station).
    ''' </summary>
    Public Shared Function SetMediaItemViewModelFromDatabase(item As MediaItemViewModel, databaseBase As MyriadDatabaseBase, stationId As Integer) As Boolean
        Return SetMediaItemViewModelFromDatabase(item, databaseBase, stationId, -1)
    End Function

    ''' <summary>
    ''' Asks for a clock and its settings as the flags allow, for no particular hour and with the
    ''' station's default clock recommended (the pad's fill from a schedule).
    ''' </summary>
    Public Shared Function PromptForClockSettingsAsync(parentElement As FrameworkElement, database As MyriadDatabase, station As StationInfo, Optional destinationHourUtc As Date? = Nothing, Optional flags As EditClockWindow.EnableClockSettingsFlags = 0) As Task(Of Clock)
        Return PromptForClockSettingsAsync(parentElement, database, station, destinationHourUtc, 0, flags)
    End Function

End Class
