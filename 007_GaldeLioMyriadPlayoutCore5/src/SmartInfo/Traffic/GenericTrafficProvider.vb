Imports GaldeLio.MyriadDatabaseCore5

Namespace SmartInfo.Traffic
''' <summary>
''' Any RSS traffic feeds: the addresses in the station's generic traffic settings, one a line
''' (or separated by ";").
''' </summary>
Public Class GenericTrafficProvider
    Inherits RssTrafficProvider

    Public Sub New(settings As StationSettings)
        MyBase.New(settings, "Generic", "Traffic feeds", "Traffic")
    End Sub

    Protected Overrides Function Feeds() As IEnumerable(Of KeyValuePair(Of String, TrafficIncident.TypeEnum))
        Return From address In If(Settings.Traffic.TrafficGenericSettings.Urls, "").Split({vbCr, vbLf, ";"}, StringSplitOptions.RemoveEmptyEntries)
               Where address.Trim > ""
               Select New KeyValuePair(Of String, TrafficIncident.TypeEnum)(address.Trim, TrafficIncident.TypeEnum.Road)
    End Function

End Class
End Namespace
