Imports System.Globalization
Imports System.Text.RegularExpressions
Imports GaldeLio.MyriadDatabaseCore5

Namespace SmartInfo.Weather
''' <summary>
''' The Australian Bureau of Meteorology's state précis forecast (XML) for the station's location:
''' the area whose description is the location's name ("GoldCoast" reads "Gold Coast"). The
''' address is appSettings "AusBomWeatherUrl", {0} standing for the state's product (Victoria's
''' for Melbourne, New South Wales' otherwise unless listed below).
''' </summary>
Public Class AusBOMProvider
    Implements IWeatherProvider

    ''' <summary>The précis product of each capital's state.</summary>
    Private Shared ReadOnly StateProducts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"Sydney", "IDN11060"}, {"Canberra", "IDN11060"}, {"Melbourne", "IDV10753"}, {"Brisbane", "IDQ11295"},
        {"Adelaide", "IDS10044"}, {"Perth", "IDW12300"}, {"Hobart", "IDT16710"}, {"Darwin", "IDD10207"}}

    ''' <summary>
    ''' Fixed identity strings; the long caption is also passed to ReadFeedAsync below.
    ''' </summary>
    Public ReadOnly Property ProviderReference As String = "AustralianBom" Implements IWeatherProvider.ProviderReference
    Public ReadOnly Property ProviderLongCaption As String = "Australian Bureau of Meteorology" Implements IWeatherProvider.ProviderLongCaption
    Public ReadOnly Property ProviderShortCaption As String = "BOM" Implements IWeatherProvider.ProviderShortCaption

    ''' <summary>
    ''' Builds the request from the configured location and reads the précis XML. It then finds the
    ''' area whose description matches the location's spaced name and turns each of its forecast
    ''' periods into a forecast. Returns Nothing when the feed cannot be read, and a report with no
    ''' forecasts when no area matches.
    ''' </summary>
    Public Async Function ReadFromSourceAsync(settings As StationSettings, silentMode As Boolean) As Task(Of WeatherReport) Implements IWeatherProvider.ReadFromSourceAsync
        Dim locationKey = settings.Weather.AusBOMSettings.Location.ToString
        ' Inserts a space wherever a lower-case letter is followed by an upper-case one:
        ' "GoldCoast" becomes "Gold Coast", while "Sydney" stays as it is.
        Dim areaName = Regex.Replace(locationKey, "(?<=[a-z])(?=[A-Z])", " ")
        Dim product As String = Nothing
        ' A location missing from StateProducts falls back to the same product as Sydney and
        ' Canberra.
        If Not StateProducts.TryGetValue(locationKey, product) Then product = "IDN11060"
        ' The product code replaces {0}; a configured address without {0} is used unchanged.
        Dim address = String.Format(FeedAddress("AusBomWeatherUrl", "ftp://ftp.bom.gov.au/anon/gen/fwo/{0}.xml"), product)
        Dim xml = Await ReadFeedAsync(address, ProviderLongCaption, silentMode)
        If xml Is Nothing Then Return Nothing

        ' Malformed XML makes XDocument.Parse throw out of this method.
        Dim doc = XDocument.Parse(xml)
        ' The match ignores case, and the first matching area wins.
        Dim area = doc.Descendants("area").FirstOrDefault(Function(a) String.Equals(CStr(a.Attribute("description")), areaName, StringComparison.OrdinalIgnoreCase))
        ' IssuedUtc comes from the first issue-time-utc element. With none, the current time in
        ' round-trip format is parsed instead, so the value is UTC either way.
        Dim report As New WeatherReport With {
            .ProviderReference = ProviderReference,
            .Location = areaName,
            .IssuedUtc = Date.Parse(If(CStr(doc.Descendants("issue-time-utc").FirstOrDefault), Date.UtcNow.ToString("o")), CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal)}
        ' No matching area still gives a report, only with no forecasts, unlike an unreadable
        ' feed.
        If area Is Nothing Then Return report
        For Each period In area.Elements("forecast-period")
            ' start-time-local is parsed with its offset, and only its day name is used, in the
            ' current culture; a start on a Monday titles the forecast "Monday" under English.
            Dim start = DateTimeOffset.Parse(CStr(period.Attribute("start-time-local")), CultureInfo.InvariantCulture)
            ' A missing précis text gives a Nothing summary, and a missing temperature element
            ' hands Nothing to ToNumber. TemperatureUnit keeps its default of °C.
            report.Forecasts.Add(New WeatherReport.WeatherForecast With {
                .Title = start.ToString("dddd", CultureInfo.CurrentCulture),
                .Summary = CStr(period.Elements("text").FirstOrDefault(Function(t) CStr(t.Attribute("type")) = "precis")),
                .MinimumTemperature = ToNumber(CStr(period.Elements("element").FirstOrDefault(Function(t) CStr(t.Attribute("type")) = "air_temperature_minimum"))),
                .MaximumTemperature = ToNumber(CStr(period.Elements("element").FirstOrDefault(Function(t) CStr(t.Attribute("type")) = "air_temperature_maximum")))})
        Next
        Return report
    End Function

End Class
End Namespace
