Imports System.ComponentModel
Imports GaldeLio.Common5
Imports Newtonsoft.Json

Namespace Adverts
''' <summary>
''' One booking of an advert on a station (row of [AdvertLines]): the dates it runs between, the
''' plays wanted per hour (Settings, stored as JSON), an optional tail item played at the end of
''' the same break, and whether it may share a break with itself or with the same advertiser.
''' Reference 0 marks a line not yet written.
''' </summary>
<DebuggerDisplay("{Reference} Media:{MediaId} Station:{StationId} {StartDateUtc} - {EndDateUtc}")>
Public Class AdvertLine
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Property Reference As Integer
    Public Property MediaId As Integer

    Private _StationId As Integer
    Public Property StationId As Integer
        Get
            Return _StationId
        End Get
        Set(value As Integer)
            If Not _StationId.Equals(value) Then
                _StationId = value
                NotifyPropertyChanged("StationId")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A new line runs for a year from the start of today (UTC).
    ''' </summary>
    Private _StartDateUtc As Date = Date.UtcNow.Date
    Public Property StartDateUtc As Date
        Get
            Return _StartDateUtc
        End Get
        Set(value As Date)
            If Not _StartDateUtc.Equals(value) Then
                _StartDateUtc = value
                NotifyPropertyChanged("StartDateUtc")
            End If
        End Set
    End Property

    Private _EndDateUtc As Date = Date.UtcNow.Date.AddYears(1).AddSeconds(-1)
    Public Property EndDateUtc As Date
        Get
            Return _EndDateUtc
        End Get
        Set(value As Date)
            If Not _EndDateUtc.Equals(value) Then
                _EndDateUtc = value
                NotifyPropertyChanged("EndDateUtc")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Never Nothing: a missing or empty JSON column reads as Nothing and is replaced by empty
    ''' settings (a week with no plays).
    ''' </summary>
    Private _Settings As New AdvertLineSettings
    Public Property Settings As AdvertLineSettings
        Get
            If _Settings Is Nothing Then _Settings = New AdvertLineSettings
            Return _Settings
        End Get
        Set(value As AdvertLineSettings)
            If _Settings Is Nothing OrElse Not _Settings.Equals(value) Then
                _Settings = value
                NotifyPropertyChanged("Settings")
            End If
        End Set
    End Property

    Private _TailMediaId As Integer
    Public Property TailMediaId As Integer
        Get
            Return _TailMediaId
        End Get
        Set(value As Integer)
            If Not _TailMediaId.Equals(value) Then
                _TailMediaId = value
                NotifyPropertyChanged("TailMediaId")
            End If
        End Set
    End Property

    Private _UseTailMediaItem As Boolean
    Public Property UseTailMediaItem As Boolean
        Get
            Return _UseTailMediaItem
        End Get
        Set(value As Boolean)
            If Not _UseTailMediaItem.Equals(value) Then
                _UseTailMediaItem = value
                NotifyPropertyChanged("UseTailMediaItem")
            End If
        End Set
    End Property

    ''' <summary>
    ''' When False the advert is never placed twice in one break.
    ''' </summary>
    Private _AllowAdvertCollisions As Boolean
    Public Property AllowAdvertCollisions As Boolean
        Get
            Return _AllowAdvertCollisions
        End Get
        Set(value As Boolean)
            If Not _AllowAdvertCollisions.Equals(value) Then
                _AllowAdvertCollisions = value
                NotifyPropertyChanged("AllowAdvertCollisions")
            End If
        End Set
    End Property

    ''' <summary>
    ''' When False the advert never shares a break with another advert of the same advertiser.
    ''' </summary>
    Private _AllowContactCollisions As Boolean
    Public Property AllowContactCollisions As Boolean
        Get
            Return _AllowContactCollisions
        End Get
        Set(value As Boolean)
            If Not _AllowContactCollisions.Equals(value) Then
                _AllowContactCollisions = value
                NotifyPropertyChanged("AllowContactCollisions")
            End If
        End Set
    End Property

    ''' <summary>
    ''' True when the line runs at some time between the two dates (both inclusive).
    ''' </summary>
    Public Function IsActiveBetween(firstDateUtc As Date, lastDateUtc As Date) As Boolean
        Return StartDateUtc <= lastDateUtc AndAlso EndDateUtc >= firstDateUtc
    End Function

    ''' <summary>
    ''' The line as carried in a transport file; the reference and media id are left out because
    ''' an imported line is written as a new line of the importing item.
    ''' </summary>
    Public Function GetXml() As XElement
        Return <advertLine>
                   <stationId><%= StationId %></stationId>
                   <startDateUtc><%= StartDateUtc %></startDateUtc>
                   <endDateUtc><%= EndDateUtc %></endDateUtc>
                   <tailMediaId><%= TailMediaId %></tailMediaId>
                   <useTailMediaItem><%= UseTailMediaItem %></useTailMediaItem>
                   <allowAdvertCollisions><%= AllowAdvertCollisions %></allowAdvertCollisions>
                   <allowContactCollisions><%= AllowContactCollisions %></allowContactCollisions>
                   <settings><%= JsonConvert.SerializeObject(Settings) %></settings>
               </advertLine>
    End Function

    ''' <summary>
    ''' Reads what GetXml writes; a missing element keeps the current value.
    ''' </summary>
    Public Function SetXml(ByVal lineX As XElement) As Boolean
        If lineX Is Nothing Then Return False

        StationId = XmlFn.ReadSettingFromXml(lineX, "./stationId", StationId)
        StartDateUtc = XmlFn.ReadSettingFromXml(lineX, "./startDateUtc", StartDateUtc)
        EndDateUtc = XmlFn.ReadSettingFromXml(lineX, "./endDateUtc", EndDateUtc)
        TailMediaId = XmlFn.ReadSettingFromXml(lineX, "./tailMediaId", TailMediaId)
        UseTailMediaItem = XmlFn.ReadSettingFromXml(lineX, "./useTailMediaItem", UseTailMediaItem)
        AllowAdvertCollisions = XmlFn.ReadSettingFromXml(lineX, "./allowAdvertCollisions", AllowAdvertCollisions)
        AllowContactCollisions = XmlFn.ReadSettingFromXml(lineX, "./allowContactCollisions", AllowContactCollisions)
        Dim settingsText = XmlFn.ReadSettingFromXml(lineX, "./settings", "")
        If settingsText > "" Then
            Settings = JsonConvert.DeserializeObject(Of AdvertLineSettings)(settingsText, New JsonSerializerSettings() With {.DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate})
            Settings.WeekAssignment.CheckDaysAllExist()
        End If
        Return True
    End Function

End Class
End Namespace
