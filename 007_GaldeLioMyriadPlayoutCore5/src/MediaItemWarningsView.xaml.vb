Imports System.Threading
Imports GaldeLio.MyriadDatabaseCore5

''' <summary>
''' A media item's scheduling history (plays per hour, a week a block, with its artists' plays) and
''' the station's rules checked at the test date: now, or the log position it is being placed at.
''' </summary>
Public Class MediaItemWarningsView

    ''' <summary>The log position the item is being considered for (used when HistoryDateType is ScheduledLogPosition).</summary>
    Public Property ScheduledHistoryTestDateLocal As Date
    Public Property HistoryDateType As MediaItemInfoHistoryDateTypeEnum = MediaItemInfoHistoryDateTypeEnum.CurrentTime

    Private _Cancellation As CancellationTokenSource

    ''' <summary>
    ''' Reads the history (the station's library history days either side of the test date) and
    ''' checks the rules, into the given information, which the view then shows; a read started
    ''' before is cancelled.
    ''' </summary>
    Public Async Function ReadAsync(database As MyriadDatabase, stationId As Integer, information As MediaItemInfoViewModel) As Task(Of Boolean)
        _Cancellation?.Cancel()
        _Cancellation = New CancellationTokenSource
        DataContext = information
        If database Is Nothing OrElse information Is Nothing Then Return False
        Dim testDate = If(HistoryDateType = MediaItemInfoHistoryDateTypeEnum.ScheduledLogPosition, ScheduledHistoryTestDateLocal, Date.Now)
        Dim historyDays = If(database.GetStationSettings(stationId, True)?.Library?.ItemHistoryDisplayDays, 28)
        Return Await information.ReadScheduledLogHistoryAndWarningsAsync(database, stationId, True, True, testDate, historyDays, _Cancellation.Token, True)
    End Function

End Class
