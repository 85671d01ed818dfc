Imports System.Globalization
Imports GaldeLio.MyriadDatabaseCore5
Imports Newtonsoft.Json.Linq

Namespace SmartInfo.Traffic
''' <summary>
''' HERE traffic incidents (JSON) within the station's radius, in its language, with its API key.
''' The address is appSettings "HereTrafficUrl" with {0} latitude, {1} longitude, {2} the radius in
''' metres, {3} the language and {4} the key.
''' </summary>
Public Class HereTrafficProvider
    Inherits TrafficFeedProvider

    Public Sub New(settings As StationSettings)
        MyBase.New(settings, "HERE", "HERE Traffic", "HERE")
    End Sub

    ''' <summary>
    ''' Coordinates are formatted in invariant culture so they always use a "." decimal point, and
    ''' the radius is converted from kilometres to metres (5 km becomes 5000). A missing API key is
    ''' escaped as an empty string. An empty download returns Nothing rather than an empty report.
    ''' </summary>
    Public Overrides Async Function ReadFromSourceAsync(silentMode As Boolean) As Task(Of TrafficReport)
        Dim here = Settings.Traffic.HereTrafficSettings
        Dim address = String.Format(CultureInfo.InvariantCulture, FeedAddress("HereTrafficUrl", "https://data.traffic.hereapi.com/v7/incidents?in=circle:{0},{1};r={2}&locationReferencing=none&lang={3}&apiKey={4}"),
                                    Settings.InternetServices.LocationLatitude, Settings.InternetServices.LocationLongitude, here.IncidentRadiusKm * 1000,
                                    here.Language.ToString, Uri.EscapeDataString(If(here.ApiKey, "")))
        Dim json = Await ReadFeedAsync(address, silentMode)
        If json Is Nothing Then Return Nothing

        Dim root = ParseJson(json)
        Dim incidents As New List(Of TrafficIncident)
        ' Each element of "results" becomes one incident. "construction" and "plannedEvent" types
        ' become Roadworks, and every other type becomes Road.
        For Each result In root("results")
            Dim details = result("incidentDetails")
            Dim type = details.Value(Of String)("type")
            ' Summary and description are objects whose "value" holds the text. The ?. operator
            ' leaves Headline or MainText as Nothing when the object is absent. ToUtc turns a
            ' missing or unreadable time into Date.MinValue.
            incidents.Add(New TrafficIncident With {
                .ID = details.Value(Of String)("id"),
                .Type = If(type = "construction" OrElse type = "plannedEvent", TrafficIncident.TypeEnum.Roadworks, TrafficIncident.TypeEnum.Road),
                .Priority = Priority(details.Value(Of String)("criticality")),
                .Headline = details("summary")?.Value(Of String)("value"),
                .MainText = details("description")?.Value(Of String)("value"),
                .FirstIssuedDateUtc = ToUtc(details.Value(Of String)("startTime")),
                .LastUpdatedUtc = ToUtc(details.Value(Of String)("entryTime"))})
        Next
        Return New TrafficReport With {.Incidents = incidents}
    End Function

    ''' <summary>
    ''' Unknown or missing criticality falls back to Information. For example, "minor" gives
    ''' Important.
    ''' </summary>
    Private Shared Function Priority(criticality As String) As TrafficIncident.PriorityEnum
        Select Case criticality
            Case "critical" : Return TrafficIncident.PriorityEnum.Essential
            Case "major" : Return TrafficIncident.PriorityEnum.Urgent
            Case "minor" : Return TrafficIncident.PriorityEnum.Important
            Case "lowImpact" : Return TrafficIncident.PriorityEnum.Routine
            Case Else : Return TrafficIncident.PriorityEnum.Information
        End Select
    End Function

End Class
End Namespace
