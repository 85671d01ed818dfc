Imports System.Globalization
Imports GaldeLio.MyriadDatabaseCore5

Namespace SmartInfo.Weather
''' <summary>
''' The OpenWeatherMap.org forecast (JSON, three-hourly) for the station's location, in the units
''' and with the API key of its settings. The address is appSettings "OpenWeatherMapUrl" with {0}
''' latitude, {1} longitude, {2} units and {3} the key.
''' </summary>
Public Class OpenWeatherMapProvider
    Implements IWeatherProvider

    Public ReadOnly Property ProviderReference As String = "OpenWeatherMapOrg" Implements IWeatherProvider.ProviderReference
    Public ReadOnly Property ProviderLongCaption As String = "OpenWeatherMap.org" Implements IWeatherProvider.ProviderLongCaption
    Public ReadOnly Property ProviderShortCaption As String = "OpenWeatherMap" Implements IWeatherProvider.ProviderShortCaption

    ''' <summary>
    ''' Reads the three-hourly forecast list for the configured coordinates and units, and adds one
    ''' forecast per list entry, titled by day and time.
    ''' </summary>
    Public Async Function ReadFromSourceAsync(settings As StationSettings, silentMode As Boolean) As Task(Of WeatherReport) Implements IWeatherProvider.ReadFromSourceAsync
        Dim owm = settings.Weather.OpenWeatherMapSettings
        ' The lower-cased enum name goes into the query and later picks the temperature unit.
        Dim units = owm.Units.ToString.ToLowerInvariant
        ' Invariant culture keeps a decimal point in latitude and longitude whatever the machine's
        ' culture. The key is escaped for the query, and a missing key becomes an empty value.
        Dim address = String.Format(CultureInfo.InvariantCulture, FeedAddress("OpenWeatherMapUrl", "https://api.openweathermap.org/data/2.5/forecast?lat={0}&lon={1}&units={2}&appid={3}"),
                                    settings.InternetServices.LocationLatitude, settings.InternetServices.LocationLongitude, units, Uri.EscapeDataString(If(owm.APIKey, "")))
        Dim json = Await ReadFeedAsync(address, ProviderLongCaption, silentMode)
        If json Is Nothing Then Return Nothing

        Dim root = ParseJson(json)
        ' Location is Nothing when the JSON has no city object. IssuedUtc is the time of reading,
        ' because the response's own time is not used.
        Dim report As New WeatherReport With {
            .ProviderReference = ProviderReference,
            .Location = root("city")?.Value(Of String)("name"),
            .IssuedUtc = Date.UtcNow}
        For Each entry In root("list")
            Dim main = entry("main")
            ' dt is Unix seconds shown in this computer's local time; for example, 1700000000
            ' becomes "Tue 22:13" on a machine at UTC. The unit is °F for imperial, °C for metric
            ' and K for any other units name.
            report.Forecasts.Add(New WeatherReport.WeatherForecast With {
                .Title = DateTimeOffset.FromUnixTimeSeconds(entry.Value(Of Long)("dt")).LocalDateTime.ToString("ddd HH:mm", CultureInfo.CurrentCulture),
                .Summary = entry("weather")?.FirstOrDefault?.Value(Of String)("description"),
                .MinimumTemperature = main.Value(Of Double?)("temp_min"),
                .MaximumTemperature = main.Value(Of Double?)("temp_max"),
                .TemperatureUnit = If(units = "imperial", "°F", If(units = "metric", "°C", "K"))})
        Next
        Return report
    End Function

End Class
End Namespace
