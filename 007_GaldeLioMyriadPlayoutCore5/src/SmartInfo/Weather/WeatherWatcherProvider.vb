Imports System.Globalization
Imports GaldeLio.MyriadDatabaseCore5

Namespace SmartInfo.Weather
''' <summary>
''' A Weather Watcher forecast, an RSS feed for the station's location. The address is appSettings
''' "WeatherWatcherUrl", {0} latitude and {1} longitude.
''' </summary>
Public Class WeatherWatcherProvider
    Implements IWeatherProvider

    Public ReadOnly Property ProviderReference As String = "WeatherWatcher" Implements IWeatherProvider.ProviderReference
    Public ReadOnly Property ProviderLongCaption As String = "Weather Watcher" Implements IWeatherProvider.ProviderLongCaption
    Public ReadOnly Property ProviderShortCaption As String = "Weather Watcher" Implements IWeatherProvider.ProviderShortCaption

    ''' <summary>
    ''' Reads the RSS feed for the station's coordinates and builds a report from it; an unreadable
    ''' feed gives Nothing.
    ''' </summary>
    Public Async Function ReadFromSourceAsync(settings As StationSettings, silentMode As Boolean) As Task(Of WeatherReport) Implements IWeatherProvider.ReadFromSourceAsync
        ' Invariant culture keeps a decimal point in the coordinates that replace {0} and {1}.
        Dim address = String.Format(CultureInfo.InvariantCulture, FeedAddress("WeatherWatcherUrl", ""), settings.InternetServices.LocationLatitude, settings.InternetServices.LocationLongitude)
        Dim rss = Await ReadFeedAsync(address, ProviderLongCaption, silentMode)
        If rss Is Nothing Then Return Nothing
        ' The feed text is parsed twice: here for the channel title, which becomes the location
        ' and is Nothing when absent, and again by ReadRssForecasts for the forecasts. IssuedUtc
        ' is the time of reading.
        Return New WeatherReport With {
            .ProviderReference = ProviderReference,
            .Location = CStr(XDocument.Parse(rss).Descendants("channel").Elements("title").FirstOrDefault),
            .IssuedUtc = Date.UtcNow,
            .Forecasts = ReadRssForecasts(rss)}
    End Function

End Class
End Namespace
