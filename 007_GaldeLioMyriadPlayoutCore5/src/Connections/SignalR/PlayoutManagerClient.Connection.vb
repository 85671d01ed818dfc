Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadPlayoutCore5.Connections.MyriadNetwork
Imports GaldeLio.MyriadPlayoutCore5.SmartInfo.Traffic
Imports GaldeLio.MyriadPlayoutCore5.SmartInfo.Weather
Imports Microsoft.AspNet.SignalR.Client
Imports EngineRemote = GaldeLio.MyriadMediaEngineCore5.Connections.EngineHost.SignalR.MediaEngineRemote

Namespace Connections.SignalR

    ''' <summary>
    ''' The client's connection: what it connects to and as whom, its state, and connecting,
    ''' disconnecting and reconnecting (after the server was unreachable, the connection closed, or
    ''' the keep-alive call through a Remote Edit Server failed), with what was read from the
    ''' server on connecting.
    ''' </summary>
    Partial Public Class PlayoutManagerClient

        Public Enum ClientConnectionTypeEnum
            ''' <summary>The playout server's own service</summary>
            Playout
            ''' <summary>One engine of the playout server (EngineReference)</summary>
            PlayoutEngine
            ''' <summary>A Remote Edit Server (on site or through the cloud) that passes the playout calls on</summary>
            RemoteEditServer
        End Enum

        Public Enum ConnectionStateEnum
            NotConnected
            Connecting
            Connected
            Failed
        End Enum

        Public Enum ConnectionStateExceptionStateEnum
            ''' <summary>The server could not be reached; a reconnect follows</summary>
            Retryable
            ''' <summary>The connection failed once started; no reconnect follows</summary>
            StartFailed
        End Enum

        Public Class ConnectionStateExceptionEventArgs
            Inherits EventArgs

            Public ReadOnly Property State As ConnectionStateExceptionStateEnum
            Public ReadOnly Property Exception As Exception

            Public Sub New(state As ConnectionStateExceptionStateEnum, ex As Exception)
                Me.State = state
                Me.Exception = ex
            End Sub
        End Class

        Public Event ConnectedEvent(sender As PlayoutManagerClient, e As EventArgs)
        Public Event ConnectionStateException(sender As PlayoutManagerClient, e As ConnectionStateExceptionEventArgs)
        Public Event QaeEvent As Action(Of PlayoutManagerClient, IPlayoutManagerCallback.QaeCallbackParams)
        ''' <summary>
        ''' Raised after QaeCurrentItems has been refilled (items is Nothing when it was emptied)
        ''' </summary>
        Public Event QaeItemsUpdated As Action(Of PlayoutManagerClient, QaeItems)
        Public Event SetCurrentAndNextLogItemsReceived As Action(Of PlayoutManagerClient, NowPlayingEventArgs)

        Private Const KEEP_ALIVE_INTERVAL_MS As Double = 30000
        Private Shared ReadOnly RECONNECT_DELAY As TimeSpan = TimeSpan.FromSeconds(5)

        Private ReadOnly _ServerAddress As String
        Private ReadOnly _ApplicationType As IPlayoutManager.ClientApplicationTypeEnum
        Private ReadOnly _AuthenticationUsername As String
        Private ReadOnly _AuthenticationPasswordMd5 As String
        Private ReadOnly _MultiStationId As Integer
        Private ReadOnly _SplitExternalReference As String
        Private ReadOnly _ServicePathSuffix As String
        ''' <summary>
        ''' Through a Remote Edit Server the playout's callbacks carry the "PlayoutRemote" prefix,
        ''' and the database and station are opened by the client
        ''' </summary>
        Private ReadOnly _ConnectingViaRESProxy As Boolean

        Private WithEvents _Connection As HubConnection
        Private _ShouldBeConnected As Boolean
        Private _ReconnectPending As Integer
        Private WithEvents _KeepAliveTimer As New Timers.Timer(KEEP_ALIVE_INTERVAL_MS)

        ' Kept so that a reconnect registers again as the split controller or slave
        Private _IsSplitController As Boolean
        Private _SplitControllerRegisterInformation As ISplitManager.SplitsRegisterInformation
        Private _IsSplitSlave As Boolean
        Private _SplitSlaveRegisterInformation As ISplitManager.SplitsRegisterInformation

        ''' <param name="serverAddress">host, with an optional ":port"; a playoutcloud address reaches a Remote Edit Server through the cloud</param>
        ''' <param name="multiStationId">the station to select (multi-station servers), -1 for none</param>
        ''' <param name="splitExternalReference">with no station id, the station to select by its split external reference</param>
        ''' <param name="servicePathSuffix">added to the service's address</param>
        Public Sub New(serverAddress As String,
                       connectionType As ClientConnectionTypeEnum,
                       applicationType As IPlayoutManager.ClientApplicationTypeEnum,
                       username As String,
                       passwordMd5 As String,
                       Optional multiStationId As Integer = -1,
                       Optional splitExternalReference As String = "",
                       Optional servicePathSuffix As String = "")
            _ServerAddress = If(serverAddress, "")
            _ClientConnectionType = connectionType
            _ApplicationType = applicationType
            _AuthenticationUsername = username
            _AuthenticationPasswordMd5 = passwordMd5
            _MultiStationId = multiStationId
            _SplitExternalReference = If(splitExternalReference, "")
            _ServicePathSuffix = If(servicePathSuffix, "")
            _ConnectingViaRESProxy = (connectionType = ClientConnectionTypeEnum.RemoteEditServer)
            _QaeCurrentItems = New QaeItems
        End Sub

#Region "Properties"

        Private Sub SetProperty(Of T)(ByRef field As T, value As T, <CallerMemberName> Optional propName As String = "")
            If Equals(field, value) Then Return
            field = value
            NotifyPropertyChanged(propName)
        End Sub

        Private ReadOnly _ClientConnectionType As ClientConnectionTypeEnum
        Public ReadOnly Property ClientConnectionType As ClientConnectionTypeEnum
            Get
                Return _ClientConnectionType
            End Get
        End Property

        ''' <summary>Reach the playout server's services over https</summary>
        Public Property UseSSL As Boolean

        ''' <summary>The engine a PlayoutEngine connection reaches</summary>
        Public Property EngineReference As String

        ''' <summary>The name this connection is known by; "Myriad (computer name)" once connected if not set</summary>
        Private _ConnectionReference As String = ""
        Public Property ConnectionReference As String
            Get
                Return _ConnectionReference
            End Get
            Set(value As String)
                SetProperty(_ConnectionReference, value)
            End Set
        End Property

        Private _ConnectionState As ConnectionStateEnum = ConnectionStateEnum.NotConnected
        Public Property ConnectionState As ConnectionStateEnum
            Get
                Return _ConnectionState
            End Get
            Private Set(value As ConnectionStateEnum)
                SetProperty(_ConnectionState, value)
            End Set
        End Property

        Private _RemoteSettings As IPlayoutManager.Settings
        Public Property RemoteSettings As IPlayoutManager.Settings
            Get
                Return _RemoteSettings
            End Get
            Private Set(value As IPlayoutManager.Settings)
                SetProperty(_RemoteSettings, value)
            End Set
        End Property

        Private _CurrentUser As MyriadUser
        Public Property CurrentUser As MyriadUser
            Get
                Return _CurrentUser
            End Get
            Private Set(value As MyriadUser)
                SetProperty(_CurrentUser, value)
            End Set
        End Property

        Private _RemoteDatabaseInformation As DatabaseDescription
        Public Property RemoteDatabaseInformation As DatabaseDescription
            Get
                Return _RemoteDatabaseInformation
            End Get
            Private Set(value As DatabaseDescription)
                SetProperty(_RemoteDatabaseInformation, value)
            End Set
        End Property

        Private _MyriadDatabaseSettings As DatabaseSettings
        Public Property MyriadDatabaseSettings As DatabaseSettings
            Get
                Return _MyriadDatabaseSettings
            End Get
            Private Set(value As DatabaseSettings)
                SetProperty(_MyriadDatabaseSettings, value)
            End Set
        End Property

        Private _RemoteStationInformation As StationInfo
        Public Property RemoteStationInformation As StationInfo
            Get
                Return _RemoteStationInformation
            End Get
            Private Set(value As StationInfo)
                SetProperty(_RemoteStationInformation, value)
            End Set
        End Property

        Private _RemoteStationEnablerCodeInformation As Stations.StationEnablerCodeInfo
        Public Property RemoteStationEnablerCodeInformation As Stations.StationEnablerCodeInfo
            Get
                Return _RemoteStationEnablerCodeInformation
            End Get
            Private Set(value As Stations.StationEnablerCodeInfo)
                SetProperty(_RemoteStationEnablerCodeInformation, value)
            End Set
        End Property

        Private _MyriadStationSettings As StationSettings
        Public Property MyriadStationSettings As StationSettings
            Get
                Return _MyriadStationSettings
            End Get
            Private Set(value As StationSettings)
                SetProperty(_MyriadStationSettings, value)
            End Set
        End Property

        Private _QaeState As QaeState
        Public Property QaeState As QaeState
            Get
                Return _QaeState
            End Get
            Private Set(value As QaeState)
                SetProperty(_QaeState, value)
            End Set
        End Property

        Private _OnAirControlStatus As OnAirControl.StatusEnum?
        Public Property OnAirControlStatus As OnAirControl.StatusEnum?
            Get
                Return _OnAirControlStatus
            End Get
            Private Set(value As OnAirControl.StatusEnum?)
                SetProperty(_OnAirControlStatus, value)
            End Set
        End Property

        Private _SmartInfo As MyriadPlayoutCore5.SmartInfo.SmartInfoItem
        Public Property SmartInfo As MyriadPlayoutCore5.SmartInfo.SmartInfoItem
            Get
                Return _SmartInfo
            End Get
            Private Set(value As MyriadPlayoutCore5.SmartInfo.SmartInfoItem)
                SetProperty(_SmartInfo, value)
            End Set
        End Property

        Private _SmartInfoWeatherReport As WeatherReport
        Public Property SmartInfoWeatherReport As WeatherReport
            Get
                Return _SmartInfoWeatherReport
            End Get
            Private Set(value As WeatherReport)
                SetProperty(_SmartInfoWeatherReport, value)
            End Set
        End Property

        Private _SmartInfoTrafficReport As TrafficReport
        Public Property SmartInfoTrafficReport As TrafficReport
            Get
                Return _SmartInfoTrafficReport
            End Get
            Private Set(value As TrafficReport)
                SetProperty(_SmartInfoTrafficReport, value)
            End Set
        End Property

        Private _MediaEngineRemote As EngineRemote
        ''' <summary>
        ''' The server's media engine, reached through this connection's hub
        ''' </summary>
        Public Property MediaEngineRemote As EngineRemote
            Get
                Return _MediaEngineRemote
            End Get
            Private Set(value As EngineRemote)
                If _MediaEngineRemote Is value Then Return
                If _MediaEngineRemote IsNot Nothing Then RemoveHandler _MediaEngineRemote.MediaPlayersConfigurationUpdatedEvent, AddressOf _MediaEngineRemote_MediaPlayersConfigurationUpdatedEvent
                _MediaEngineRemote = value
                If value IsNot Nothing Then AddHandler value.MediaPlayersConfigurationUpdatedEvent, AddressOf _MediaEngineRemote_MediaPlayersConfigurationUpdatedEvent
                NotifyPropertyChanged(NameOf(MediaEngineRemote))
            End Set
        End Property

#End Region

#Region "Connect, disconnect, reconnect"

        ''' <summary>
        ''' Connects (closing any earlier connection) and reads the server's settings, user,
        ''' station and state. While the server can't be reached, connecting is retried in the
        ''' background.
        ''' </summary>
        ''' <param name="silentMode">report failures without showing them</param>
        Public Async Function ConnectAsync(silentMode As Boolean) As Task(Of ConnectResultEnum)
            Await CloseConnectionAsync()
            Return Await StartConnectionAsync(silentMode)
        End Function

        ''' <summary>
        ''' Closes the connection and stops any retry
        ''' </summary>
        Public Async Function DisconnectAsync() As Task
            _ShouldBeConnected = False
            Await CloseConnectionAsync()
            ConnectionState = ConnectionStateEnum.NotConnected
        End Function

        Private Async Function CloseConnectionAsync() As Task
            _KeepAliveTimer.Stop()
            Dim connection = _Connection
            _Connection = Nothing
            _HubProxy = Nothing
            MediaEngineRemote = Nothing
            SetProperty(_RequestQaeEvents, False, NameOf(RequestQaeEvents))
            SetProperty(_RequestSplitPlayerEvents, False, NameOf(RequestSplitPlayerEvents))
            If connection IsNot Nothing Then
                ' Stop waits for the server's answer, so it runs off the caller's thread
                Await Task.Run(Sub()
                                   connection.Stop()
                                   connection.Dispose()
                               End Sub)
            End If
        End Function

        ''' <summary>
        ''' After delay, connects again (silently) if the connection is still wanted, and registers
        ''' again as split controller or slave. Requests made while one waits are the same request.
        ''' </summary>
        Private Async Function ReconnectAsync(delay As TimeSpan) As Task
            If Interlocked.Exchange(_ReconnectPending, 1) = 1 Then Return
            Await Task.Delay(delay)
            Interlocked.Exchange(_ReconnectPending, 0)
            If Not _ShouldBeConnected OrElse ConnectionState = ConnectionStateEnum.Connected Then Return

            Append("Reconnecting to Myriad Playout", DebugMode.Normal, DebugIndent.None)
            Await CloseConnectionAsync()
            If Await StartConnectionAsync(True) <> ConnectResultEnum.Success Then Return

            If _IsSplitController Then Await RegisterAsSplitControllerAsync(_SplitControllerRegisterInformation)
            If _IsSplitSlave Then Await RegisterAsSplitSlaveAsync(_SplitSlaveRegisterInformation)
        End Function

        ''' <summary>
        ''' A connection that was up and has closed (SignalR's own reconnecting gave up) is made
        ''' again; failures while connecting are handled where the connection is started
        ''' </summary>
        Private Sub _Connection_Closed() Handles _Connection.Closed
            If Not _ShouldBeConnected OrElse ConnectionState <> ConnectionStateEnum.Connected Then Return
            ConnectionState = ConnectionStateEnum.NotConnected
            RaiseEvent ConnectionStateException(Me, New ConnectionStateExceptionEventArgs(ConnectionStateExceptionStateEnum.Retryable, _Connection?.LastError))
            Call ReconnectAsync(RECONNECT_DELAY)
        End Sub

        ''' <summary>
        ''' Through a Remote Edit Server, a call every 30 seconds keeps the connection open; when it
        ''' fails, the connection is made again
        ''' </summary>
        Private Async Sub _KeepAliveTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _KeepAliveTimer.Elapsed
            Dim proxy = _HubProxy
            If proxy Is Nothing OrElse ConnectionState <> ConnectionStateEnum.Connected Then Return
            Try
                Await proxy.Invoke(Of IPlayoutManager.CurrentTimeResult)("GetCurrentTime")
                Return
            Catch ex As Exception
                ReportError("keeping the connection to Myriad Playout open", ex, True)
            End Try
            If Not _ShouldBeConnected Then Return
            _KeepAliveTimer.Stop()
            ConnectionState = ConnectionStateEnum.NotConnected
            Await ReconnectAsync(RECONNECT_DELAY)
        End Sub

#End Region

#Region "Server requests"

        ''' <summary>
        ''' Reads whether this station is in on-air control (also kept in OnAirControlStatus);
        ''' Nothing when it can't be read
        ''' </summary>
        Public Async Function GetOnAirControlStatusAsync() As Task(Of OnAirControl.StatusEnum?)
            Dim proxy = _HubProxy
            If proxy Is Nothing Then Return Nothing
            Try
                Dim result = Await proxy.Invoke(Of ObjectResult(Of OnAirControl.StatusEnum))("OnAirControlGetStatus")
                If result Is Nothing OrElse result.FailOrExceptionMessage > "" Then Return Nothing
                OnAirControlStatus = result.Result
                Return result.Result
            Catch ex As Exception
                ReportError("reading the On Air Control status from Myriad Playout", ex, True)
                Return Nothing
            End Try
        End Function

        Private Async Sub DoChangeSplitPlayerEventsRequestAsync(newValue As Boolean)
            Try
                Dim result = Await _HubProxy.Invoke(Of BooleanResult)(If(newValue, "SplitPlayerStartEvents", "SplitPlayerStopEvents"))
                If result IsNot Nothing AndAlso Not result.Result Then
                    ReportError("changing the Split Player events request", result.FailOrExceptionMessage, True)
                End If
            Catch ex As Exception
                ReportError("changing the Split Player events request", ex, True)
            End Try
        End Sub

#End Region

    End Class

End Namespace
