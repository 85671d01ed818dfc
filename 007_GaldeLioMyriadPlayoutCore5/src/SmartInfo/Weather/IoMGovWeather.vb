Imports GaldeLio.MyriadDatabaseCore5

Namespace SmartInfo.Weather
''' <summary>
''' The Isle of Man Government's forecasts, each an RSS feed: the current forecast, the current
''' shipping forecast, the 5-day forecast and the 5-day shipping forecast, as the station's
''' settings choose. Their addresses are appSettings "IoMGovCurrentForecastUrl",
''' "IoMGovCurrentShippingForecastUrl", "IoMGov5DayForecastUrl" and "IoMGov5DayShippingForecastUrl".
''' </summary>
Public Class IoMGovWeather
    Implements IWeatherProvider

    Public ReadOnly Property ProviderReference As String = "IomGov" Implements IWeatherProvider.ProviderReference
    Public ReadOnly Property ProviderLongCaption As String = "Isle of Man Government" Implements IWeatherProvider.ProviderLongCaption
    Public ReadOnly Property ProviderShortCaption As String = "IoM Gov" Implements IWeatherProvider.ProviderShortCaption

    Public Async Function ReadFromSourceAsync(settings As StationSettings, silentMode As Boolean) As Task(Of WeatherReport) Implements IWeatherProvider.ReadFromSourceAsync
        Dim iom = settings.Weather.IoMGovWeatherSettings
        Dim feeds As New List(Of String)
        If iom.UseCurrentForecast Then feeds.Add("IoMGovCurrentForecastUrl")
        If iom.UseCurrentShippingForecast Then feeds.Add("IoMGovCurrentShippingForecastUrl")
        If iom.Use5DayForecast Then feeds.Add("IoMGov5DayForecastUrl")
        If iom.Use5DayShippingForecast Then feeds.Add("IoMGov5DayShippingForecastUrl")

        Dim report As New WeatherReport With {.ProviderReference = ProviderReference, .Location = "Isle of Man", .IssuedUtc = Date.UtcNow}
        For Each key In feeds
            Dim rss = Await ReadFeedAsync(FeedAddress(key, ""), ProviderLongCaption, silentMode)
            ' A feed that cannot be read leaves the report without it; none read gives no report.
            If rss IsNot Nothing Then report.Forecasts.AddRange(ReadRssForecasts(rss))
        Next
        Return If(report.Forecasts.Count > 0, report, Nothing)
    End Function

End Class
End Namespace
