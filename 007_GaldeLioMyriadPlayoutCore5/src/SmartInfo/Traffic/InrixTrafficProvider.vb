Imports GaldeLio.MyriadDatabaseCore5

Namespace SmartInfo.Traffic
''' <summary>
''' INRIX UK incidents (XML) for the station's account, within 50 km of the station. The address is
''' appSettings "InrixTrafficUrl", {0} standing for the account name (the host adds its token).
''' </summary>
Public Class InrixTrafficProvider
    Inherits TrafficFeedProvider

    ''' <summary>
    ''' The radius is fixed here rather than read from the station's traffic settings.
    ''' </summary>
    Private Const RADIUS_KM As Integer = 50

    Public Sub New(settings As StationSettings)
        MyBase.New(settings, "InrixUk", "INRIX UK", "INRIX")
    End Sub

    Public Overrides Async Function ReadFromSourceAsync(silentMode As Boolean) As Task(Of TrafficReport)
        ' With no "InrixTrafficUrl" setting the format string is empty, so the address is empty
        ' too. The account name is URL-escaped, and a missing name becomes an empty string.
        Dim address = String.Format(FeedAddress("InrixTrafficUrl", ""), Uri.EscapeDataString(If(Settings.Traffic.InrixUkSettings.AccountName, "")))
        Dim xml = Await ReadFeedAsync(address, silentMode)
        If xml Is Nothing Then Return Nothing

        Dim incidents As New List(Of TrafficIncident)
        ' Elements are matched by LocalName, so any XML namespace on them is ignored. An incident
        ' without a GeoLocation is kept. So is one whose coordinates don't parse, because
        ' IsNearStation treats an unknown point as near.
        For Each incident In XDocument.Parse(xml).Descendants().Where(Function(e) e.Name.LocalName = "Incident")
            Dim point = incident.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "GeoLocation")
            If point IsNot Nothing AndAlso Not IsNearStation(ToNumber(CStr(point.Attribute("latitude"))), ToNumber(CStr(point.Attribute("longitude"))), RADIUS_KM) Then Continue For
            ' INRIX types: 1 construction, 2 event, 3 congestion, 4 incident; severity 0 to 4.
            Dim severity = CInt(If(ToNumber(CStr(incident.Attribute("severity"))), 0))
            ' Priority is severity plus one, capped at Essential. For example, severity 2 gives
            ' priority value 3, and a missing or unparseable severity gives 1. Type "1" is
            ' Roadworks, "2" is Event, and anything else is Road. Both dates come from startTime.
            incidents.Add(New TrafficIncident With {
                .ID = CStr(incident.Attribute("id")),
                .Type = If(CStr(incident.Attribute("type")) = "1", TrafficIncident.TypeEnum.Roadworks, If(CStr(incident.Attribute("type")) = "2", TrafficIncident.TypeEnum.[Event], TrafficIncident.TypeEnum.Road)),
                .Priority = CType(Math.Min(severity + 1, TrafficIncident.PriorityEnum.Essential), TrafficIncident.PriorityEnum),
                .Headline = CStr(incident.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "ShortDesc")),
                .MainText = CStr(incident.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "FullDesc")),
                .FirstIssuedDateUtc = ToUtc(CStr(incident.Attribute("startTime"))),
                .LastUpdatedUtc = ToUtc(CStr(incident.Attribute("startTime")))})
        Next
        ' A report is returned even when no incidents matched. Only a failed download gives
        ' Nothing.
        Return New TrafficReport With {.Incidents = incidents}
    End Function

End Class
End Namespace
