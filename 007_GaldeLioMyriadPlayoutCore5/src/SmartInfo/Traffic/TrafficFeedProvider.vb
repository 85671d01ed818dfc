Imports System.Globalization
Imports System.Threading
Imports GaldeLio.MyriadDatabaseCore5

Namespace SmartInfo.Traffic
''' <summary>
''' What the traffic providers share: the station's settings and location, the download and the
''' distance test (the feed addresses and numbers are SmartInfoFeed's).
''' </summary>
Public MustInherit Class TrafficFeedProvider
    Implements ISmartInfoTrafficProvider

    Protected ReadOnly Settings As StationSettings

    Protected Sub New(settings As StationSettings, reference As String, longCaption As String, shortCaption As String)
        Me.Settings = settings
        ProviderReference = reference
        ProviderLongCaption = longCaption
        ProviderShortCaption = shortCaption
    End Sub

    Public ReadOnly Property ProviderReference As String Implements ISmartInfoTrafficProvider.ProviderReference
    Public ReadOnly Property ProviderLongCaption As String Implements ISmartInfoTrafficProvider.ProviderLongCaption
    Public ReadOnly Property ProviderShortCaption As String Implements ISmartInfoTrafficProvider.ProviderShortCaption
    Public MustOverride Function ReadFromSourceAsync(silentMode As Boolean) As Task(Of TrafficReport) Implements ISmartInfoTrafficProvider.ReadFromSourceAsync

    ''' <summary>Downloads a feed; a failure is reported unless silentMode, and Nothing returned.</summary>
    Protected Async Function ReadFeedAsync(address As String, silentMode As Boolean) As Task(Of String)
        Dim text As String = Await WebUtilitiesShared.GetURLContentsAsStringAsync(address, CancellationToken.None)
        If text = "" Then
            ___BRDebug.ReportError(String.Format("reading the {0} traffic from '{1}'", ProviderLongCaption, address), Nothing, silentMode)
            Return Nothing
        End If
        Return text
    End Function

    ''' <summary>
    ''' True when the point is within radiusKm of the station (great-circle distance), or when the
    ''' point or the radius is unknown.
    ''' </summary>
    Protected Function IsNearStation(latitude As Double?, longitude As Double?, radiusKm As Integer) As Boolean
        If Not latitude.HasValue OrElse Not longitude.HasValue OrElse radiusKm <= 0 Then Return True
        Dim toRadians = Function(d As Double) d * Math.PI / 180
        Dim lat1 = toRadians(Settings.InternetServices.LocationLatitude), lat2 = toRadians(latitude.Value)
        Dim dLat = lat2 - lat1, dLon = toRadians(longitude.Value - Settings.InternetServices.LocationLongitude)
        Dim a = Math.Sin(dLat / 2) ^ 2 + Math.Cos(lat1) * Math.Cos(lat2) * Math.Sin(dLon / 2) ^ 2
        Return 6371 * 2 * Math.Asin(Math.Min(1, Math.Sqrt(a))) <= radiusKm
    End Function

    ''' <summary>A date as the feed writes it (ISO 8601 or RFC 822) in UTC, or Date.MinValue.</summary>
    Protected Shared Function ToUtc(text As String) As Date
        Dim value As DateTimeOffset
        If DateTimeOffset.TryParse(If(text, "").Replace(" GMT", " +0000").Replace(" UT", " +0000"), CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal, value) Then Return value.UtcDateTime
        Return Date.MinValue
    End Function

End Class
End Namespace
