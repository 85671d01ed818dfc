Imports GaldeLio.MyriadDatabaseCore5

Namespace SmartInfo.Traffic
''' <summary>
''' Traffic Scotland's current incidents and roadworks (RSS) within the station's radius. The
''' addresses are appSettings "TrafficScotlandIncidentsUrl" and "TrafficScotlandRoadworksUrl".
''' </summary>
Public Class TrafficScotlandProvider
    Inherits RssTrafficProvider

    ''' <summary>
    ''' Hands the station's settings and three fixed name strings to RssTrafficProvider; the last
    ''' two strings are identical.
    ''' </summary>
    Public Sub New(settings As StationSettings)
        MyBase.New(settings, "TrafficScotland", "Traffic Scotland", "Traffic Scotland")
    End Sub

    Protected Overrides ReadOnly Property IncidentRadiusKm As Integer
        Get
            ' The radius is read from Settings each time it is asked for, not stored in this
            ' class.
            Return Settings.Traffic.TrafficScotlandSettings.IncidentRadiusKm
        End Get
    End Property

    ''' <summary>
    ''' Two feeds, each paired with the incident type its entries get: the incidents feed gives Road
    ''' and the roadworks feed gives Roadworks. FeedAddress is given each key with a built-in
    ''' address beside it.
    ''' </summary>
    Protected Overrides Function Feeds() As IEnumerable(Of KeyValuePair(Of String, TrafficIncident.TypeEnum))
        Return {
            New KeyValuePair(Of String, TrafficIncident.TypeEnum)(FeedAddress("TrafficScotlandIncidentsUrl", "https://trafficscotland.org/rss/feeds/currentincidents.aspx"), TrafficIncident.TypeEnum.Road),
            New KeyValuePair(Of String, TrafficIncident.TypeEnum)(FeedAddress("TrafficScotlandRoadworksUrl", "https://trafficscotland.org/rss/feeds/roadworks.aspx"), TrafficIncident.TypeEnum.Roadworks)}
    End Function

End Class
End Namespace
