Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' A media item's information for a station: its details, when it (and its artists) were scheduled
''' around the test date, and how it fares against the station's scheduling rules there.
''' </summary>
Public Class MediaItemInformationWindow

    Private ReadOnly _Database As MyriadDatabase
    Private ReadOnly _StationId As Integer

    ''' <summary>
    ''' The engine, QAE, recent information and application callback of the opening tile are taken
    ''' as it has them; the information shown needs only the database and the station.
    ''' </summary>
    Public Sub New(database As MyriadDatabase, stationId As Integer, mediaEngine As MediaEngine, qae As QaeBase,
                   stationRecentInfo As Stations.StationRecentInformation, appCallback As IAppCallback)
        InitializeComponent()
        _Database = database
        _StationId = stationId
    End Sub

    ''' <summary>Shows the item and reads its history and warnings (the log item ignoreLogReference is not counted against it).</summary>
    Public Async Function DisplayItemAsync(item As MediaItemViewModel, ignoreLogReference As Integer) As Task
        If item Is Nothing Then Return
        Title = $"Media Item {item.MediaId}: {item.ItemTitle}"
        Await InfoViewControl.DisplayItemAsync(_Database, _StationId, item, ignoreLogReference)
    End Function

End Class
