Imports GaldeLio.MyriadDatabaseCore5

Namespace SmartInfo.Traffic
''' <summary>
''' A provider whose feeds are RSS: each item is an incident (title as headline, description as
''' main text, a "georss:point" kept within the radius), typed by the feed it came from.
''' </summary>
Public MustInherit Class RssTrafficProvider
    Inherits TrafficFeedProvider

    Private Shared ReadOnly GeoRss As XNamespace = "http://www.georss.org/georss"

    Protected Sub New(settings As StationSettings, reference As String, longCaption As String, shortCaption As String)
        MyBase.New(settings, reference, longCaption, shortCaption)
    End Sub

    ''' <summary>The feeds to read, with the type their incidents take.</summary>
    Protected MustOverride Function Feeds() As IEnumerable(Of KeyValuePair(Of String, TrafficIncident.TypeEnum))

    ''' <summary>Kilometres around the station that incidents must lie within; 0 keeps them all.</summary>
    Protected Overridable ReadOnly Property IncidentRadiusKm As Integer
        Get
            Return 0
        End Get
    End Property

    Public Overrides Async Function ReadFromSourceAsync(silentMode As Boolean) As Task(Of TrafficReport)
        Dim incidents As New List(Of TrafficIncident)
        Dim anyRead As Boolean = False
        For Each feed In Feeds()
            Dim rss = Await ReadFeedAsync(feed.Key, silentMode)
            If rss Is Nothing Then Continue For
            anyRead = True
            For Each item In XDocument.Parse(rss).Descendants("item")
                Dim point = If(CStr(item.Element(GeoRss + "point")), "").Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                If point.Length = 2 AndAlso Not IsNearStation(ToNumber(point(0)), ToNumber(point(1)), IncidentRadiusKm) Then Continue For
                Dim published = ToUtc(CStr(item.Element("pubDate")))
                incidents.Add(New TrafficIncident With {
                    .ID = If(CStr(item.Element("guid")), CStr(item.Element("link"))),
                    .Type = feed.Value,
                    .Priority = If(feed.Value = TrafficIncident.TypeEnum.Roadworks, TrafficIncident.PriorityEnum.Routine, TrafficIncident.PriorityEnum.Important),
                    .Headline = CStr(item.Element("title")),
                    .MainText = CStr(item.Element("description")),
                    .FirstIssuedDateUtc = published,
                    .LastUpdatedUtc = published})
            Next
        Next
        If Not anyRead Then Return Nothing
        Return New TrafficReport With {.Incidents = incidents}
    End Function

End Class
End Namespace
