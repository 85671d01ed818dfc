Imports GaldeLio.MyriadDatabaseCore5
Imports Newtonsoft.Json.Linq

Namespace SmartInfo.Traffic
''' <summary>
''' Highways England's unplanned and planned events (RSS) for the station's region, within its
''' radius, and with the London Underground lines' status (TfL, JSON) when the settings include it.
''' The addresses are appSettings "HighwaysEnglandUnplannedUrl" and "HighwaysEnglandPlannedUrl"
''' ({0} standing for the region) and "TflLineStatusUrl".
''' </summary>
Public Class HighwaysEnglandTrafficProvider
    Inherits RssTrafficProvider

    Public Sub New(settings As StationSettings)
        MyBase.New(settings, "HighwaysEngland", "Highways England", "Highways England")
    End Sub

    ''' <summary>
    ''' This overrides the base radius, where 0 keeps every item. RSS items whose georss point lies
    ''' farther from the station than the configured kilometres are dropped. Items with no point are
    ''' still kept.
    ''' </summary>
    Protected Overrides ReadOnly Property IncidentRadiusKm As Integer
        Get
            Return Settings.Traffic.HighwaysEnglandSettings.IncidentRadiusKm
        End Get
    End Property

    ''' <summary>
    ''' The region enum's name fills {0} in both addresses. Unplanned events are typed Road and
    ''' planned events Roadworks. The RSS base class turns these into priorities Important and
    ''' Routine respectively.
    ''' </summary>
    Protected Overrides Function Feeds() As IEnumerable(Of KeyValuePair(Of String, TrafficIncident.TypeEnum))
        Dim region = Settings.Traffic.HighwaysEnglandSettings.Region.ToString
        Return {
            New KeyValuePair(Of String, TrafficIncident.TypeEnum)(String.Format(FeedAddress("HighwaysEnglandUnplannedUrl", "https://m.highwaysengland.co.uk/feeds/rss/UnplannedEvents/{0}.xml"), region), TrafficIncident.TypeEnum.Road),
            New KeyValuePair(Of String, TrafficIncident.TypeEnum)(String.Format(FeedAddress("HighwaysEnglandPlannedUrl", "https://m.highwaysengland.co.uk/feeds/rss/PlannedEvents/{0}.xml"), region), TrafficIncident.TypeEnum.Roadworks)}
    End Function

    Public Overrides Async Function ReadFromSourceAsync(silentMode As Boolean) As Task(Of TrafficReport)
        ' The TfL status is added only when the road feeds produced a report and the setting is
        ' on. A failed TfL download returns the road report unchanged.
        Dim report = Await MyBase.ReadFromSourceAsync(silentMode)
        If report Is Nothing OrElse Not Settings.Traffic.HighwaysEnglandSettings.IncludeTFLStatus Then Return report

        Dim json = Await ReadFeedAsync(FeedAddress("TflLineStatusUrl", "https://api.tfl.gov.uk/Line/Mode/tube/Status"), silentMode)
        If json Is Nothing Then Return report
        ' The incidents are copied into a new list so tube statuses can be appended. The list then
        ' replaces the report's incidents.
        Dim incidents = report.Incidents.ToList
        ' Severity 10 is "Good Service": only lines with a disruption are listed.
        For Each line In JArray.Parse(json)
            ' A line can carry several statuses, and each disrupted one becomes its own incident,
            ' with an ID of line id, "-", status id. Severity below 6 is Urgent, so 3 gives Urgent
            ' and 9 gives Important. LastUpdatedUtc is the time of reading.
            For Each status In line("lineStatuses").Where(Function(s) s.Value(Of Integer)("statusSeverity") <> 10)
                incidents.Add(New TrafficIncident With {
                    .ID = line.Value(Of String)("id") & "-" & status.Value(Of String)("id"),
                    .Type = TrafficIncident.TypeEnum.PublicTransport,
                    .Priority = If(status.Value(Of Integer)("statusSeverity") < 6, TrafficIncident.PriorityEnum.Urgent, TrafficIncident.PriorityEnum.Important),
                    .Headline = line.Value(Of String)("name") & ": " & status.Value(Of String)("statusSeverityDescription"),
                    .MainText = status.Value(Of String)("reason"),
                    .LastUpdatedUtc = Date.UtcNow})
            Next
        Next
        report.Incidents = incidents
        Return report
    End Function

End Class
End Namespace
