Imports GaldeLio.MyriadDatabaseCore5

Namespace SmartInfo.Traffic
''' <summary>
''' Traffic Wales' incidents (RSS), in Welsh when the station's settings ask for it. The addresses
''' are appSettings "TrafficWalesUrl" and "TrafficWalesWelshUrl".
''' </summary>
Public Class TrafficWalesProvider
    Inherits RssTrafficProvider

    Public Sub New(settings As StationSettings)
        MyBase.New(settings, "TrafficWales", "Traffic Wales", "Traffic Wales")
    End Sub

    Protected Overrides Function Feeds() As IEnumerable(Of KeyValuePair(Of String, TrafficIncident.TypeEnum))
        Dim key = If(Settings.Traffic.TrafficWalesSettings.UseWelshVersion, "TrafficWalesWelshUrl", "TrafficWalesUrl")
        Return {New KeyValuePair(Of String, TrafficIncident.TypeEnum)(FeedAddress(key, ""), TrafficIncident.TypeEnum.Road)}
    End Function

End Class
End Namespace
