Imports System.Runtime.Serialization

Namespace SmartInfo.Weather
''' <summary>
''' A weather report read from a provider: where it is for, when it was issued, and its forecasts
''' in the order the provider gives them. Sent as is to remote playout clients.
''' </summary>
<DataContract()>
Public Class WeatherReport

    <DataMember()>
    Public Property ProviderReference As String

    <DataMember()>
    Public Property Location As String

    <DataMember()>
    Public Property IssuedUtc As Date

    <DataMember()>
    Public Property Forecasts As New List(Of WeatherForecast)

    ''' <summary>
    ''' One forecast period ("Monday", "Tonight", "Shipping forecast" …) with its summary and, where
    ''' the provider gives them, temperatures in TemperatureUnit.
    ''' </summary>
    <DataContract()>
    Public Class WeatherForecast
        <DataMember()>
        Public Property Title As String
        <DataMember()>
        Public Property Summary As String
        <DataMember()>
        Public Property MinimumTemperature As Double?
        <DataMember()>
        Public Property MaximumTemperature As Double?
        <DataMember()>
        Public Property TemperatureUnit As String = "°C"
    End Class

End Class
End Namespace
