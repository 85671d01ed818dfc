Imports GaldeLio.MyriadDatabaseCore5

Namespace SmartInfo.Weather
''' <summary>
''' Represents the template for a weather provider
''' </summary>
Public Interface IWeatherProvider
    ''' <summary>
    ''' Provides a unique reference by which the provider is identified
    ''' </summary>
    ReadOnly Property ProviderReference As String

    ''' <summary>
    ''' Provides a unique long caption by which the provider is identified
    ''' </summary>
    ReadOnly Property ProviderLongCaption As String

    ''' <summary>
    ''' Provides a short caption by which the provider is identified
    ''' </summary>
    ReadOnly Property ProviderShortCaption As String

    ''' <summary>
    ''' Reads the information available from the source and populates the weather report
    ''' </summary>
    Function ReadFromSourceAsync(settings As StationSettings, silentMode As Boolean) As Task(Of WeatherReport)
End Interface
End Namespace
