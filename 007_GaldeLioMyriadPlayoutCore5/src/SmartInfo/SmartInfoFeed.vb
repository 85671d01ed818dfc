Imports System.Configuration
Imports System.Globalization
Imports System.Threading

Namespace SmartInfo
''' <summary>
''' What the weather and traffic providers share: the feed addresses, read from the host's
''' appSettings (each provider names its key and the public address it uses without one), the
''' weather download, and reading JSON, numbers and RSS forecasts.
''' </summary>
Friend Module SmartInfoFeed

    ''' <summary>The appSettings value of key, else defaultAddress.</summary>
    Friend Function FeedAddress(key As String, defaultAddress As String) As String
        Return If(ConfigurationManager.AppSettings(key), defaultAddress)
    End Function

    ''' <summary>
    ''' Downloads the feed; an empty answer becomes an error reported unless silentMode, and
    ''' Nothing is returned.
    ''' </summary>
    Friend Async Function ReadFeedAsync(address As String, providerName As String, silentMode As Boolean) As Task(Of String)
        Dim text As String = Await WebUtilitiesShared.GetURLContentsAsStringAsync(address, CancellationToken.None)
        If text = "" Then
            ___BRDebug.ReportError(String.Format("reading the {0} weather from '{1}'", providerName, address), Nothing, silentMode)
            Return Nothing
        End If
        Return text
    End Function

    ''' <summary>Parses JSON keeping dates as the feed's text.</summary>
    Friend Function ParseJson(json As String) As Newtonsoft.Json.Linq.JObject
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of Newtonsoft.Json.Linq.JObject)(json, New Newtonsoft.Json.JsonSerializerSettings With {.DateParseHandling = Newtonsoft.Json.DateParseHandling.None})
    End Function

    ''' <summary>A number in invariant culture, or Nothing.</summary>
    Friend Function ToNumber(text As String) As Double?
        Dim value As Double
        If Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, value) Then Return value
        Return Nothing
    End Function

    ''' <summary>The items of an RSS 2.0 feed as forecasts (title, and the description as summary).</summary>
    Friend Function ReadRssForecasts(rss As String) As List(Of Weather.WeatherReport.WeatherForecast)
        Return (From item In XDocument.Parse(rss).Descendants("item")
                Select New Weather.WeatherReport.WeatherForecast With {
                    .Title = CStr(item.Element("title")),
                    .Summary = CStr(item.Element("description"))}).ToList
    End Function

End Module
End Namespace
