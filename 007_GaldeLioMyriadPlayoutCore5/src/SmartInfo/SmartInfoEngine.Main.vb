Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5.SmartInfo.Traffic
Imports GaldeLio.MyriadPlayoutCore5.SmartInfo.Weather

Namespace SmartInfo
''' <summary>
''' Gathers what is known of a media item (database details, OneMusicAPI, Wikipedia, Twitter) for
''' the SmartInfo display of one station, and keeps that station's weather and traffic reports
''' fresh. The host sets SmartInfo to what ReadMediaItemInfoAsync returns for the item its tiles
''' ask to display.
''' </summary>
Partial Public Class SmartInfoEngine
    Implements IDisposable

    ''' <summary>Minutes between weather reads, and between traffic reads.</summary>
    Private Const WEATHER_READ_MINUTES As Integer = 30
    Private Const TRAFFIC_READ_MINUTES As Integer = 5

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private ReadOnly _MyriadDatabaseBasic As MyriadDatabaseBase
    ''' <summary>The same database when it is a full one (needed for lookups and writes), else Nothing.</summary>
    Private ReadOnly _MyriadDatabaseFull As MyriadDatabase
    Private ReadOnly _Settings As DatabaseSettings.SmartInfoSettings
    Private ReadOnly _DownloadItemInformation As Boolean
    Private ReadOnly _AttributesStationId As Integer
    Private _StationId As Integer
    Private _TwitterHandler As TwitterHandler
    Private _SmartInfo As SmartInfoItem
    Private _DisplayCancellationSource As CancellationTokenSource
    Private _WeatherTimer As New Timers.Timer(TimeSpan.FromMinutes(WEATHER_READ_MINUTES).TotalMilliseconds) With {.AutoReset = False}
    Private _TrafficTimer As New Timers.Timer(TimeSpan.FromMinutes(TRAFFIC_READ_MINUTES).TotalMilliseconds) With {.AutoReset = False}
    Private _ReadingWeatherInProgress As Boolean
    Private _ReadingTrafficInProgress As Boolean
    Private _TrafficProvider As ISmartInfoTrafficProvider
    Private _LatestTrafficReport As TrafficReport
    Private _SmartInfoWeatherReport As WeatherReport
    Private _WeatherProviderHeading As String = ""
    Private _TrafficInfoLevel As SmartInfoItem.InformationLevelEnum = SmartInfoItem.InformationLevelEnum.Disabled

    ''' <summary>
    ''' Starts the engine for stationId: Twitter is connected (when item information is downloaded)
    ''' and the weather and traffic are read now and then every 30 and 5 minutes.
    ''' </summary>
    Public Sub New(database As MyriadDatabaseBase, stationId As Integer, attributesStationId As Integer, downloadItemInformation As Boolean)
        _MyriadDatabaseBasic = database
        _MyriadDatabaseFull = TryCast(database, MyriadDatabase)
        _Settings = database?.DatabaseSettings?.SmartInfo
        _DownloadItemInformation = downloadItemInformation
        _AttributesStationId = attributesStationId
        _StationId = stationId
        MetricsWatcher = New Metrics.ObjectWatcher(Me)
        AddHandler _WeatherTimer.Elapsed, AddressOf _WeatherTimer_Elapsed
        AddHandler _TrafficTimer.Elapsed, AddressOf _TrafficTimer_Elapsed
        If downloadItemInformation Then InitialiseTwitterHandlerAsync(True)
        RefreshStationReports()
    End Sub

    Public ReadOnly Property MetricsWatcher As Metrics.ObjectWatcher

    Public ReadOnly Property MyriadDatabaseBasic As MyriadDatabaseBase
        Get
            Return _MyriadDatabaseBasic
        End Get
    End Property

    ''' <summary>The station whose weather and traffic are shown; a new one is read at once.</summary>
    Public Property StationId As Integer
        Get
            Return _StationId
        End Get
        Set(value As Integer)
            If _StationId <> value Then
                _StationId = value
                NotifyPropertyChanged("StationId")
                RefreshStationReports()
            End If
        End Set
    End Property

    ''' <summary>The item shown (what ReadMediaItemInfoAsync returned, set by the host).</summary>
    Public Property SmartInfo As SmartInfoItem
        Get
            Return _SmartInfo
        End Get
        Set(value As SmartInfoItem)
            If _SmartInfo IsNot value Then
                _SmartInfo = value
                NotifyPropertyChanged("SmartInfo")
            End If
        End Set
    End Property

    Friend Property TwitterHandler As TwitterHandler
        Get
            Return _TwitterHandler
        End Get
        Set(value As TwitterHandler)
            If _TwitterHandler IsNot value Then
                _TwitterHandler = value
                NotifyPropertyChanged("TwitterHandler")
            End If
        End Set
    End Property

    Public Property SmartInfoWeatherReport As WeatherReport
        Get
            Return _SmartInfoWeatherReport
        End Get
        Set(value As WeatherReport)
            If _SmartInfoWeatherReport IsNot value Then
                _SmartInfoWeatherReport = value
                NotifyPropertyChanged("SmartInfoWeatherReport")
            End If
        End Set
    End Property

    Public Property WeatherProviderHeading As String
        Get
            Return _WeatherProviderHeading
        End Get
        Set(value As String)
            If _WeatherProviderHeading <> value Then
                _WeatherProviderHeading = value
                NotifyPropertyChanged("WeatherProviderHeading")
            End If
        End Set
    End Property

    ''' <summary>The traffic report shown; a report makes the traffic level Results.</summary>
    Public Property LatestTrafficReport As TrafficReport
        Get
            Return _LatestTrafficReport
        End Get
        Set(value As TrafficReport)
            If _LatestTrafficReport IsNot value Then
                _LatestTrafficReport = value
                NotifyPropertyChanged("LatestTrafficReport")
                If value IsNot Nothing Then TrafficInfoLevel = SmartInfoItem.InformationLevelEnum.Results
            End If
        End Set
    End Property

    Public Property TrafficInfoLevel As SmartInfoItem.InformationLevelEnum
        Get
            Return _TrafficInfoLevel
        End Get
        Set(value As SmartInfoItem.InformationLevelEnum)
            If _TrafficInfoLevel <> value Then
                _TrafficInfoLevel = value
                NotifyPropertyChanged("TrafficInfoLevel")
            End If
        End Set
    End Property

#Region "Commands"

    ''' <summary>Shows another of the item's artists and reads what is known of them.</summary>
    Public ReadOnly Property SelectArtistCommand As New Prism.Commands.DelegateCommand(Of ArtistInfo)(AddressOf SelectArtistAsync)

    ''' <summary>Saves the Wikipedia page shown as the selected artist's.</summary>
    Public ReadOnly Property SaveWikipediaPageCommand As New Prism.Commands.DelegateCommand(AddressOf SetWikipediaPageForArtistAsync)

    ''' <summary>Saves the Twitter screen name shown as the selected artist's.</summary>
    Public ReadOnly Property SaveTwitterScreenNameCommand As New Prism.Commands.DelegateCommand(AddressOf SetTwitterScreennameForArtistAsync)

#End Region

#Region "Display"

    ''' <summary>Clears the item shown (on the UI thread), cancelling its lookups.</summary>
    Private Sub ClearDisplay()
        _DisplayCancellationSource?.Cancel()
        _DisplayCancellationSource = New CancellationTokenSource
        SmartInfo = Nothing
    End Sub

    ''' <summary>A source has finished reading into the item shown: its bindings read it again.</summary>
    Private Sub TriggerSmartInfoUpdated()
        NotifyPropertyChanged("SmartInfo")
    End Sub

    Private Sub ShowTrafficLoading()
        TrafficInfoLevel = SmartInfoItem.InformationLevelEnum.Loading
    End Sub

    ''' <summary>A failed read leaves a report already shown in place.</summary>
    Private Sub ShowTrafficUnavailable()
        If LatestTrafficReport Is Nothing Then TrafficInfoLevel = SmartInfoItem.InformationLevelEnum.NoResults
    End Sub

#End Region

#Region "Internet lookups"

    ''' <summary>Finds the selected artist's Wikipedia page and Twitter screen name through OneMusicAPI.</summary>
    Private Async Function ReadOneMusicByIsrcAsync(info As SmartInfoItem, wikiPageNeeded As Boolean, twitterScreenNameNeeded As Boolean) As Task(Of Boolean)
        Return Await LookupArtistWikipediaPage(Me, If(_DisplayCancellationSource, New CancellationTokenSource), info, wikiPageNeeded, twitterScreenNameNeeded)
    End Function

    ''' <summary>Finds the item's release through OneMusicAPI for its image, first release year and ISRC.</summary>
    Private Async Function ReadAllmusicByIsrcAsync(info As SmartInfoItem, imagesNeeded As Boolean, yearNeeded As Boolean, isrcNeeded As Boolean) As Task(Of Boolean)
        Dim lookup As New ReleaseLookup(Me, info, If(_DisplayCancellationSource, New CancellationTokenSource).Token) With {
            .UpdateImage = imagesNeeded, .UpdateYear = yearNeeded, .UpdateIsrc = isrcNeeded}
        Return Await lookup.LookupReleaseInfoAsync()
    End Function

    Partial Friend NotInheritable Class ReleaseLookup

        ''' <summary>Who asked for the lookup, and the token that cancels it.</summary>
        Friend Class LookupRequest
            Friend Engine As SmartInfoEngine
            Friend Token As CancellationToken
        End Class

        ''' <summary>The item looked up and the request it belongs to.</summary>
        Friend Class LookupContext
            Friend Item As SmartInfoItem
            Friend Request As LookupRequest
        End Class

        Friend ReadOnly Context As LookupContext
        Friend Property UpdateImage As Boolean
        Friend Property UpdateYear As Boolean
        Friend Property UpdateIsrc As Boolean

        Friend Sub New(engine As SmartInfoEngine, item As SmartInfoItem, token As CancellationToken)
            Context = New LookupContext With {.Item = item, .Request = New LookupRequest With {.Engine = engine, .Token = token}}
        End Sub

    End Class

#End Region

#Region "Weather and traffic"

    ''' <summary>
    ''' Reads the station's weather and traffic now (each read restarts its timer), with the
    ''' traffic provider its settings name.
    ''' </summary>
    Private Sub RefreshStationReports()
        If MyriadDatabaseBasic?.DatabaseSettings?.InternetServices Is Nothing Then Return
        _WeatherTimer.Stop()
        _TrafficTimer.Stop()
        _TrafficProvider = CreateTrafficProvider(MyriadDatabaseBasic.GetStationSettings(ModGeneral.Max(StationId, 0), True))
        LatestTrafficReport = Nothing
        _WeatherTimer_Elapsed(_WeatherTimer, Nothing)
        _TrafficTimer_Elapsed(_TrafficTimer, Nothing)
    End Sub

    ''' <summary>The provider for the station's traffic settings, or Nothing when it has none.</summary>
    Private Shared Function CreateTrafficProvider(settings As StationSettings) As ISmartInfoTrafficProvider
        If settings?.Traffic Is Nothing Then Return Nothing
        Select Case settings.Traffic.Provider
            Case StationSettings.TrafficProviderEnum.HighwaysEngland
                Return New HighwaysEnglandTrafficProvider(settings)
            Case StationSettings.TrafficProviderEnum.TrafficScotland
                Return New TrafficScotlandProvider(settings)
            Case StationSettings.TrafficProviderEnum.TrafficWales
                Return New TrafficWalesProvider(settings)
            Case StationSettings.TrafficProviderEnum.Generic
                Return New GenericTrafficProvider(settings)
            Case StationSettings.TrafficProviderEnum.Here
                Return New HereTrafficProvider(settings)
            Case StationSettings.TrafficProviderEnum.InrixUk
                Return New InrixTrafficProvider(settings)
            Case Else
                Return Nothing
        End Select
    End Function

#End Region

#Region "Debug"

    Private Enum DebugOptions
        ''' <summary>The exit is written only at the Maximum debug level.</summary>
        QuietExit
    End Enum

    Private Sub DebugEnterOverridable(<CallerMemberName> Optional method As String = "", <CallerFilePath> Optional file As String = "", <CallerLineNumber> Optional line As Integer = 0)
        ___BRDebug.EnterMethod2(DebugMode.Normal, "", method, file, line)
    End Sub

    Private Sub DebugExitOverridable(<CallerMemberName> Optional method As String = "", <CallerFilePath> Optional file As String = "", <CallerLineNumber> Optional line As Integer = 0)
        ___BRDebug.ExitMethod2(DebugMode.Normal, "", method, file, line)
    End Sub

    Private Sub DebugEnterHighFrequencyFunction(<CallerMemberName> Optional method As String = "", <CallerFilePath> Optional file As String = "", <CallerLineNumber> Optional line As Integer = 0)
        ___BRDebug.EnterMethod2(DebugMode.Maximum, "", method, file, line)
    End Sub

    Private Sub DebugExitHighFrequencyFunction(options As DebugOptions, info As String, <CallerMemberName> Optional method As String = "", <CallerFilePath> Optional file As String = "", <CallerLineNumber> Optional line As Integer = 0)
        ___BRDebug.ExitMethod2(DebugMode.Maximum, info, method, file, line)
    End Sub

    Private Sub DebugExit(options As DebugOptions, info As String, <CallerMemberName> Optional method As String = "", <CallerFilePath> Optional file As String = "", <CallerLineNumber> Optional line As Integer = 0)
        ___BRDebug.ExitMethod2(If(options = DebugOptions.QuietExit, DebugMode.Maximum, DebugMode.Normal), info, method, file, line)
    End Sub

    Private Sub DebugInfo(info As String)
        ___BRDebug.Append(info, DebugMode.Normal, DebugIndent.None)
    End Sub

    Private Shared Function ParameterInfo(item As MediaItem) As String
        Return String.Format("MediaId {0} '{1}'", item.MediaId, item.ItemTitle)
    End Function

#End Region

#Region "IDisposable"

    ''' <summary>Stops the weather and traffic reads and cancels any lookup under way.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler _WeatherTimer.Elapsed, AddressOf _WeatherTimer_Elapsed
        RemoveHandler _TrafficTimer.Elapsed, AddressOf _TrafficTimer_Elapsed
        _WeatherTimer.Dispose()
        _TrafficTimer.Dispose()
        _WeatherTimer = Nothing
        _TrafficTimer = Nothing
        _DisplayCancellationSource?.Cancel()
    End Sub

#End Region

End Class
End Namespace
