Imports System.Globalization
Imports GaldeLio.MyriadDatabaseCore5

Namespace SmartInfo.Weather
''' <summary>
''' The UK Met Office daily site forecast (DataPoint JSON) for the station's weather site id. The
''' address is appSettings "UkMetOfficeWeatherUrl", {0} standing for the site id (the host adds
''' its DataPoint key to it).
''' </summary>
Public Class UkMetOfficeProvider
    Implements IWeatherProvider

    ''' <summary>The Met Office's significant weather codes, by number.</summary>
    Private Shared ReadOnly WeatherTypes As String() = {
        "Clear night", "Sunny day", "Partly cloudy", "Partly cloudy", "Not used", "Mist", "Fog", "Cloudy",
        "Overcast", "Light rain shower", "Light rain shower", "Drizzle", "Light rain", "Heavy rain shower",
        "Heavy rain shower", "Heavy rain", "Sleet shower", "Sleet shower", "Sleet", "Hail shower", "Hail shower",
        "Hail", "Light snow shower", "Light snow shower", "Light snow", "Heavy snow shower", "Heavy snow shower",
        "Heavy snow", "Thunder shower", "Thunder shower", "Thunder"}

    Public ReadOnly Property ProviderReference As String = "UkMetOffice" Implements IWeatherProvider.ProviderReference
    Public ReadOnly Property ProviderLongCaption As String = "UK Met Office" Implements IWeatherProvider.ProviderLongCaption
    Public ReadOnly Property ProviderShortCaption As String = "Met Office" Implements IWeatherProvider.ProviderShortCaption

    ''' <summary>
    ''' Reads the daily site report for the configured site id and adds a forecast for each day and
    ''' night rep of each period, in feed order.
    ''' </summary>
    Public Async Function ReadFromSourceAsync(settings As StationSettings, silentMode As Boolean) As Task(Of WeatherReport) Implements IWeatherProvider.ReadFromSourceAsync
        Dim siteId = settings.Weather.UkMetOfficeSettings.MetOfficeWeatherSiteId
        ' The site id replaces {0} in the address.
        Dim address = String.Format(FeedAddress("UkMetOfficeWeatherUrl", "http://datapoint.metoffice.gov.uk/public/data/val/wxfcs/all/json/{0}?res=daily&key="), siteId)
        Dim json = Await ReadFeedAsync(address, ProviderLongCaption, silentMode)
        If json Is Nothing Then Return Nothing

        ' Expects SiteRep.DV in the JSON. dataDate gives IssuedUtc; it is read as UTC when it
        ' carries no zone and converted to UTC when it does.
        Dim dv = ParseJson(json)("SiteRep")("DV")
        Dim location = dv("Location")
        Dim report As New WeatherReport With {
            .ProviderReference = ProviderReference,
            .Location = location.Value(Of String)("name"),
            .IssuedUtc = Date.Parse(dv.Value(Of String)("dataDate"), CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal)}
        ' One period a day ("2024-01-01Z"), each with a day and a night rep.
        For Each period In location("Period")
            ' The trailing Z is removed before parsing, so the value is read as a plain date.
            Dim day = Date.Parse(period.Value(Of String)("value").TrimEnd("Z"c), CultureInfo.InvariantCulture)
            For Each rep In period("Rep")
                ' The rep's "$" value tells day from night, and anything other than "Day" is
                ' treated as night.
                Dim isDay = rep.Value(Of String)("$") = "Day"
                ' When ToNumber gives Nothing, code 4 is used. The code indexes WeatherTypes, so 7
                ' gives "Cloudy", and a code outside 0 to 30 gives an empty summary.
                Dim code = CInt(If(ToNumber(rep.Value(Of String)("W")), 4))
                ' Day reps carry only the day maximum (Dm) and night reps only the night minimum
                ' (Nm). Night titles get " night" appended, as in "Monday night".
                report.Forecasts.Add(New WeatherReport.WeatherForecast With {
                    .Title = day.ToString("dddd", CultureInfo.CurrentCulture) & If(isDay, "", " night"),
                    .Summary = If(code >= 0 AndAlso code < WeatherTypes.Length, WeatherTypes(code), ""),
                    .MaximumTemperature = If(isDay, ToNumber(rep.Value(Of String)("Dm")), Nothing),
                    .MinimumTemperature = If(isDay, Nothing, ToNumber(rep.Value(Of String)("Nm")))})
            Next
        Next
        Return report
    End Function

End Class
End Namespace
