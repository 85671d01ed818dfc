Option Explicit On

Imports System.Collections.Concurrent

Imports Microsoft.AspNet
Imports Microsoft.AspNet.SignalR
Imports Microsoft.AspNet.SignalR.Client

Imports Newtonsoft

Imports Prism.Commands

Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5.Connections
Imports GaldeLio.MyriadCore5.Connections.Responses

Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.Stations

Imports GaldeLio.MyriadPlayoutCore5.Configuration
Imports GaldeLio.MyriadPlayoutCore5.Settings

Namespace Connections.SignalR

    ''' <summary>
    ''' Manages the Connection to the Myriad Playout Server via Signal R
    ''' </summary>
    Partial Public Class PlayoutManagerClient
        Implements IPlayoutManagerCallback, System.ComponentModel.INotifyPropertyChanged

#Region "Public Routines"

#Region "Connection"

        ''' <summary>
        ''' Start the connection to Myriad Playout Server
        ''' </summary>
        ''' <param name="silentMode">true for s/m - stops the 'retry' dialog popping up if the connection fails</param>
        Private Async Function StartConnectionAsync(silentMode As Boolean) As Task(Of ConnectResultEnum)

            'retry connection?
            Me._ShouldBeConnected = True

            ' Cleared at the start of every attempt, so a reconnect does not carry the previous
            ' setting forward. Nothing later in this method sets it back.
            Me.RequestQaeEvents = False

            ' The keep-alive timer is halted for the whole attempt. Within this method it is only
            ' restarted at the proxy branch below, after authentication has passed.
            Me._KeepAliveTimer?.Stop()

            ' Set before the first await, so anything watching the state sees Connecting while the
            ' hub and cloud calls run. The failure branches below set NotConnected or Failed
            ' themselves, or leave it to DisconnectAsync.
            Me.ConnectionState = ConnectionStateEnum.Connecting

            ' IndexOf must be greater than 0, not merely found, so the cloud suffix only counts
            ' when a host name comes before it. An address that starts with the suffix is treated
            ' as an on-site server.
            Dim useMyriadAnywhere As Boolean = Me._ServerAddress.IndexOf(".playoutcloud.example", StringComparison.InvariantCultureIgnoreCase) > 0


            Dim HubAddressDictionary As New Dictionary(Of String, String)

            'note - when this is from SiteManager, we don't know the port number
            Dim portNumber As Integer = 9180
            ' Port choice: 9180 by default, and for the edit-server type 443 for the cloud or 6947
            ' on site. For example, a plain on-site edit-server address with no port connects on
            ' 6947.
            If Me.ClientConnectionType = PlayoutManagerClient.ClientConnectionTypeEnum.RemoteEditServer Then
                If useMyriadAnywhere Then
                    portNumber = 443
                Else
                    portNumber = 6947
                End If
            End If

            Dim index As Integer
            ' ParseLine returns the host part before the first colon and reports through index
            ' where the rest of the text begins. Both the cloud and direct branches below build
            ' their URLs from this host alone.
            Dim serverAddress = ParseLine(Me._ServerAddress, 0, ":", index, True, True)

            ' An explicit port only overrides the default when index falls inside the string and
            ' the address is not a cloud one. Val reads the leading digits from index onward, so
            ' with an index just past the colon a trailing port such as 6000 replaces the default,
            ' and cloud addresses always keep 443.
            If Not useMyriadAnywhere AndAlso IsInRange(index, 1, Me._ServerAddress.Length - 1) Then
                portNumber = CInt(Val(Me._ServerAddress.Substring(index)))
            End If

            Dim address As String = Nothing
            Dim hubName As String = Nothing

            ' Each connection type picks both the service URL and the hub name. The two playout
            ' types share one hub, and the edit-server type uses a different one. An unmatched
            ' type leaves address as Nothing, which the check below turns into EndpointsNotFound.
            Select Case Me.ClientConnectionType
                Case PlayoutManagerClient.ClientConnectionTypeEnum.Playout

                    address = SharedFn.GetPlayoutServiceAddress(serverAddress, portNumber, Me.UseSSL)
                    hubName = "PlayoutManager"

                Case PlayoutManagerClient.ClientConnectionTypeEnum.PlayoutEngine

                    address = SharedFn.GetPlayoutEngineServiceAddress(EngineReference, serverAddress, portNumber, Me.UseSSL)
                    hubName = "PlayoutManager"

                Case PlayoutManagerClient.ClientConnectionTypeEnum.RemoteEditServer

                    If useMyriadAnywhere Then
                        'read from Myriad Cloud
                        Dim endpointConnectionString As String

                        ' The cloud service is asked over HTTPS for the endpoints of this host.
                        ' Its JSON reply supplies the path segment that the final proxy URL is
                        ' built from.
                        Using myriadAnywhere As New System.Net.WebClient()
                            Try
                                Dim endpoints As String = myriadAnywhere.DownloadString(New Uri(String.Format("https://{0}:{1}/json/find_endpoints?username=test", serverAddress, ToInvariantString(portNumber))))

                                ' An empty or whitespace reply is treated like a failed lookup.
                                ' The attempt is torn down and EndpointsNotFound is returned
                                ' before any hub connection is created.
                                If String.IsNullOrWhiteSpace(endpoints) Then
                                    ReportError("connecting to Myriad Anywhere Cloud - please check that you have entered a valid playoutcloud.example URL - ", "'No Endpoint information found'", silentMode)

                                    Await Me.DisconnectAsync()
                                    ExitMethod2(DebugMode.Normal, "Myriad Anywhere did not return any endpoints")
                                    Return ConnectResultEnum.EndpointsNotFound
                                Else
                                    Try
                                        Dim deserialisedValue = Newtonsoft.Json.JsonConvert.DeserializeObject(endpoints)
                                        ' Only the first endpoint in the returned array is used.
                                        ' An empty array or a missing ConnectionString field
                                        ' throws here and lands in the inner Catch, giving the
                                        ' same EndpointsNotFound result.
                                        endpointConnectionString = CStr(deserialisedValue(0)("ConnectionString"))

                                    Catch ex As Exception
                                        ReportError("reading the connection information from Myriad Anywhere Cloud ", ex, silentMode)

                                        Call DisconnectAsync()
                                        ExitMethod2(DebugMode.Normal, "Failed to get endpoint from Myriad Anywhere")
                                        Return ConnectResultEnum.EndpointsNotFound
                                    End Try
                                End If

                            Catch ex As Exception
                                ReportError("connecting to Myriad Anywhere Cloud - please check that you have entered a valid playoutcloud.example URL - ", ex, silentMode)

                                Call DisconnectAsync()
                                ExitMethod2(DebugMode.Normal, "Failed to get endpoint from Myriad Anywhere")
                                Return ConnectResultEnum.EndpointsNotFound
                            End Try

                        End Using

                        'Connector Plugin Address
                        address = String.Format("https://{0}:{1}/{2}/_WebServiceProxy/0/MyriadRES5",
                                                serverAddress,
                                                ToInvariantString(portNumber),
                                                endpointConnectionString)

                    Else
                        'connecting direct to Myriad Playout Server on-site
                        address = SharedFn.GetRemoteEditServerServiceAddress(serverAddress, portNumber)
                    End If

                    ' Both edit-server routes, cloud and on-site, talk to the same hub name. Only
                    ' the URL differs between them.
                    hubName = "ConnectionSr"

            End Select


            ' A blank address stops the attempt before a HubConnection exists, so _Connection and
            ' _HubProxy keep whatever values they had before.
            If String.IsNullOrWhiteSpace(address) Then

                Me.ConnectionState = ConnectionStateEnum.NotConnected

                Return ConnectResultEnum.EndpointsNotFound

            Else

                ' The > "" comparison is True for any non-empty suffix. A Nothing suffix compares
                ' as an empty string and adds no path segment.
                If Me._ServicePathSuffix > "" Then
                    address = address & "/" & Me._ServicePathSuffix
                End If

                ' The dictionary is passed empty, so the connection carries no extra query-string
                ' values. A new connection and proxy replace any earlier ones on every attempt.
                Me._Connection = New HubConnection(address, HubAddressDictionary)
                Me._HubProxy = Me._Connection.CreateHubProxy(hubName)
                'Note need to send the Type Name when sending information via Signal R so that Newtonsoft.Json can work out when it's receiving derived types 
                'see https://stackoverflow.com/questions/32042331/signalr-json-net-derived-types
                'the binder lets those names name only this program's own types and simple values, or lists of them
                Me._HubProxy.JsonSerializer.TypeNameHandling = Newtonsoft.Json.TypeNameHandling.Auto
                ' The binder is set on the same serializer the proxy uses for every incoming
                ' message. The settings are therefore in force before any handler below can
                ' receive data.
                Me._HubProxy.JsonSerializer.SerializationBinder = New MessageTypesBinder

                'add the connection methods then start to establish the connection to the server
                Dim EventIdPrefix As String = If(Me._ConnectingViaRESProxy, "PlayoutRemote", "")

                ' All server-to-client handlers are registered before Start is awaited. This
                ' client library only subscribes a hub's events when they exist at start time, and
                ' handlers added later would never fire. On the proxy route every event name gets
                ' the prefix, so the same handler methods serve both routes.
                Me._HubProxy.On(Of MyriadDatabaseCore5.MyriadUser)(EventIdPrefix & "CurrentUserChanged", AddressOf Me.CurrentUserChanged)

                Me._HubProxy.On(Of String)(EventIdPrefix & "RemoteUserAuthenticated", AddressOf Me.RemoteUserAuthenticated)
                Me._HubProxy.On(Of StationInfo)(EventIdPrefix & "StationOpened", AddressOf Me.StationOpened)
                Me._HubProxy.On(Of Integer)(EventIdPrefix & "StationClosed", AddressOf Me.StationClosed)

                Me._HubProxy.On(Of OnAirControl.StatusEnum)(EventIdPrefix & "OnAirStatusChanged", AddressOf Me.OnAirStatusChanged)

                Me._HubProxy.On(Of Integer, MyriadDatabaseCore5.ILog.ItemChangeTypeEnum, String)(EventIdPrefix & "LogItemChanged", AddressOf Me.LogItemChanged)

                Me._HubProxy.On(Of IPlayoutManagerCallback.QaeCallbackParams)(EventIdPrefix & "QaeEventCallback", AddressOf Me.QaeEventCallback)
                Me._HubProxy.On(Of QaeItems)(EventIdPrefix & "QaeItemsUpdate", AddressOf Me.QaeItemsUpdate)
                Me._HubProxy.On(Of QaeState)(EventIdPrefix & "QaeStateUpdate", AddressOf Me.QaeStateUpdate)

                'real-time position updates for any items playing on this screen
                Me._HubProxy.On(Of Integer, QaeBase.QaeItemPositionUpdate)(EventIdPrefix & "QaeItemPositionUpdate", AddressOf Me.QaeItemPositionUpdate)

                Me._HubProxy.On(Of SmartInfo.SmartInfoItem)(EventIdPrefix & "SmartInfoCurrentItemUpdate", AddressOf Me.SmartInfoCurrentItemUpdate)
                Me._HubProxy.On(Of SmartInfo.Weather.WeatherReport)(EventIdPrefix & "SmartInfoWeatherUpdate", AddressOf Me.SmartInfoWeatherUpdate)
                Me._HubProxy.On(Of SmartInfo.Traffic.TrafficReport)(EventIdPrefix & "SmartInfoTrafficUpdate", AddressOf Me.SmartInfoTrafficUpdate)

                Me._HubProxy.On(Of Splits.SplitGroupActionEventArgs)(EventIdPrefix & "SplitGroupActionByCallback", AddressOf Me.SplitGroupActionByCallback)
                Me._HubProxy.On(Of Splits.SplitBreakActionEventArgs)(EventIdPrefix & "SplitBreakActionByCallback", AddressOf Me.SplitBreakActionByCallback)

                Me._HubProxy.On(Of Integer, SplitStatus)(EventIdPrefix & "SplitManagerStatusUpdate", AddressOf Me.SplitManagerStatusUpdate)

                Me._HubProxy.On(Of Integer, MyriadNetwork.SplitGroupInfoEventArgs)(EventIdPrefix & "SplitManagerSplitGroupsInformationNotification", AddressOf Me.SplitManagerSplitGroupsInformationNotification)
                Me._HubProxy.On(Of Integer, MyriadNetwork.SplitBreakInfoEventArgs)(EventIdPrefix & "SplitManagerSplitBreaksInformationNotification", AddressOf Me.SplitManagerSplitBreaksInformationNotification)

                Me._HubProxy.On(Of Integer, MyriadNetwork.SplitGroupNotificationEventArgs)(EventIdPrefix & "SplitManagerSplitGroupNotification", AddressOf Me.SplitManagerSplitGroupNotification)
                Me._HubProxy.On(Of Integer, MyriadNetwork.SplitBreakNotificationEventArgs)(EventIdPrefix & "SplitManagerSplitBreakNotification", AddressOf Me.SplitManagerSplitBreakNotification)

                Me._HubProxy.On(Of Integer, MyriadNetwork.SplitBreakNotificationEventArgs)(EventIdPrefix & "SplitPlayerSplitBreakNotification", AddressOf Me.SplitPlayerSplitBreakNotification)

                Me._HubProxy.On(Of NowPlayingEventArgs)(EventIdPrefix & "SetCurrentAndNextLogItemsByCallback", AddressOf Me.SetCurrentAndNextLogItemsByCallback)
                Me._HubProxy.On(Of ShowInformationEventArgs)(EventIdPrefix & "SetCurrentShowInformationByCallback", AddressOf Me.SetCurrentShowInformationByCallback)

                'Media Engine Interface
                Me.MediaEngineRemote = New GaldeLio.MyriadMediaEngineCore5.Connections.EngineHost.SignalR.MediaEngineRemote With {.HubProxy = Me._HubProxy}

                ' The media engine shares this hub proxy and attaches its own handlers with the
                ' same prefix. That also happens before Start, for the same reason as the handlers
                ' above.
                Me.MediaEngineRemote.AttachProxyCallBackHandlers(EventIdPrefix)

            End If

            Try

                ' Failures while opening the connection itself skip all the inner Catch blocks and
                ' reach the outer ones at the end of the method. There, HTTP errors lead to a
                ' retry and anything else to Failed.
                Await Me._Connection.Start()

                Try
                    Dim authenticationResult As BooleanResult

                    ' Only a direct Websocket client uses the plain Authenticate call. Every other
                    ' application type, and any proxy connection, sends its application type as
                    ' well so the server can tell clients apart.
                    If Not Me._ConnectingViaRESProxy AndAlso Me._ApplicationType = IPlayoutManager.ClientApplicationTypeEnum.Websocket Then

                        authenticationResult = Await Me._HubProxy.Invoke(Of BooleanResult)("Authenticate", Me._AuthenticationUsername, Me._AuthenticationPasswordMd5)

                    Else

                        authenticationResult = Await Me._HubProxy.Invoke(Of BooleanResult)("AuthenticateWithApplicationType", Me._AuthenticationUsername, Me._AuthenticationPasswordMd5, Me._ApplicationType)

                    End If

                    ' Only an explicit False fails authentication. A reply of Nothing lets the
                    ' connection go ahead as if it had passed.
                    If authenticationResult IsNot Nothing AndAlso Not authenticationResult.Result Then
                        ReportError("authenticating with Myriad", authenticationResult.ExceptionMessage, silentMode)

                        Await Me.DisconnectAsync()
                        ExitMethod2(DebugMode.Normal, "authentication failed - " & authenticationResult.FailOrExceptionMessage)
                        Return ConnectResultEnum.GetSettingsFailure

                    End If

                Catch ex As Exception
                    ReportError("authenticating with Myriad", ex, silentMode)

                    Call DisconnectAsync()
                    ExitMethod2(DebugMode.Normal, "Authentication Failed")
                    Return ConnectResultEnum.GetSettingsFailure
                End Try

                Dim defaultConnectionReference As String = $"Myriad ({My.Computer.Name})"
                ' The default name is built from the local machine name, and it is only applied
                ' when no reference was set beforehand.
                If Me.ConnectionReference = "" Then Me.ConnectionReference = defaultConnectionReference

                ' On the proxy route the client has to prepare the server side itself. It reports
                ' its version, opens a database, opens the station and asks for the on-air playout
                ' connection, in that order. Each step must succeed before the next one runs.
                If Me._ConnectingViaRESProxy Then
                    Try
                        ' Any error from the version report is swallowed, so a proxy that lacks
                        ' this method does not stop the connection.
                        Await Me._HubProxy.Invoke("ReportClientVersion", GetApplicationProductName(), GetApplicationVersionString())

                    Catch ex As Exception
                        'may get an error doing this as Res proxy probably won't support it

                    End Try

                    ' Keep-alives are only restarted on this route, once authentication has
                    ' passed.
                    Me._KeepAliveTimer?.Start()

                    Try

                        'get the list of databases
                        Dim databasesResult As ObjectResult(Of List(Of Common5.DatabaseDescription)) = Await Me._HubProxy.Invoke(Of ObjectResult(Of List(Of Common5.DatabaseDescription)))("ReadDatabases")

                        If databasesResult Is Nothing Then
                            ReportError("reading the list of available databases", "no information was received", silentMode)

                            Await Me.DisconnectAsync()
                            ExitMethod2(DebugMode.Normal, "Read DBs failed - no result")
                            Return ConnectResultEnum.GetSettingsFailure
                        Else
                            If databasesResult.Result Is Nothing Then
                                ReportError("reading the list of available databases", databasesResult.ToString, silentMode)

                                Await Me.DisconnectAsync()
                                ExitMethod2(DebugMode.Normal, "Read DBs failed - " & databasesResult.FailOrExceptionMessage())
                                Return ConnectResultEnum.GetSettingsFailure
                            End If
                        End If

                        ' get database list
                        Dim databaseResultStr As IEnumerable(Of String) = From db As Common5.DatabaseDescription In databasesResult.Result Select db.ShortName

                        ' The first database in the list is opened. When the list is empty,
                        ' FirstOrDefault passes Nothing and the outcome depends on the server's
                        ' OpenDatabase reply.
                        Dim openDatabaseResult As BooleanResult = Await Me._HubProxy.Invoke(Of BooleanResult)("OpenDatabase", databaseResultStr.FirstOrDefault)

                        If openDatabaseResult Is Nothing Then
                            ReportError("selecting the database", "no information was received", silentMode)

                            Await Me.DisconnectAsync()
                            ExitMethod2(DebugMode.Normal, "OpenDatabase failed - no result")
                            Return ConnectResultEnum.GetSettingsFailure
                        Else
                            If openDatabaseResult.Result = False Then
                                ReportError("selecting the database", openDatabaseResult.ToString, silentMode)

                                Await Me.DisconnectAsync()
                                ExitMethod2(DebugMode.Normal, "OpenDatabase failed - " & openDatabaseResult.FailOrExceptionMessage)
                                Return ConnectResultEnum.GetSettingsFailure
                            End If
                        End If

                        'Open Station
                        Dim openStationResult As BooleanResult = Await Me._HubProxy.Invoke(Of BooleanResult)("OpenStation", Me._MultiStationId)

                        If openStationResult Is Nothing Then
                            ReportError("selecting the station", "no information was received", silentMode)

                            Await Me.DisconnectAsync()
                            ExitMethod2(DebugMode.Normal, "OpenStation failed - no result")
                            Return ConnectResultEnum.GetSettingsFailure
                        Else
                            If openStationResult.Result = False Then
                                ReportError("selecting the station", openStationResult.ToString, silentMode)

                                Await Me.DisconnectAsync()
                                ExitMethod2(DebugMode.Normal, "OpenStation failed - " & openStationResult.FailOrExceptionMessage)
                                Return ConnectResultEnum.GetSettingsFailure
                            End If
                        End If


                        Dim playoutResult As ObjectResult(Of ConnectResultEnum) = Await Me._HubProxy.Invoke(Of ObjectResult(Of ConnectResultEnum))("ConnectToOnAirPlayout")

                        If playoutResult Is Nothing Then
                            ReportError("connecting to the OnAir Myriad Playout", "no information was received", silentMode)

                            Await Me.DisconnectAsync()
                            ExitMethod2(DebugMode.Normal, "Connect To OAC failed - no result")
                            Return ConnectResultEnum.GetSettingsFailure
                        Else
                            ' VB evaluates this as (Result = Success) = False, so any result other
                            ' than Success counts as a failure. For example, a reply carrying
                            ' EndpointsNotFound fails here with GetSettingsFailure.
                            If playoutResult.Result = ConnectResultEnum.Success = False Then
                                ReportError("connecting to the OnAir Myriad Playout", playoutResult.ToString, silentMode)

                                Await Me.DisconnectAsync()
                                ExitMethod2(DebugMode.Normal, "GetSettings failed - " & playoutResult.FailOrExceptionMessage)
                                Return ConnectResultEnum.GetSettingsFailure
                            End If
                        End If

                    Catch ex As Exception
                        ReportError("connecting to the database/On Air computer", ex, silentMode)

                        Call DisconnectAsync()
                        ExitMethod2(DebugMode.Normal, "GetSettings failed")
                        Return ConnectResultEnum.GetSettingsFailure
                    End Try
                End If

                Dim result As String

                Try
                    result = "Connected: Retrieving Settings"
                    Append(result, DebugMode.Normal, DebugIndent.None)

                    Dim serverResult As ObjectResult(Of IPlayoutManager.Settings) = Await Me._HubProxy.Invoke(Of ObjectResult(Of IPlayoutManager.Settings))("GetSettings")

                    ' The null-conditional treats a missing reply and an empty Result the same
                    ' way. Either one disconnects, because the settings are needed by the steps
                    ' that follow.
                    If serverResult?.Result Is Nothing Then
                        ReportError("getting the Settings from Myriad Playout", serverResult?.FailOrExceptionMessage, silentMode)

                        Await Me.DisconnectAsync()
                        ExitMethod2(DebugMode.Normal, "GetSettings failed - " & serverResult?.FailOrExceptionMessage)
                        Return ConnectResultEnum.GetSettingsFailure
                    Else
                        Me.RemoteSettings = serverResult?.Result
                    End If

                Catch ex As Exception
                    ReportError("getting the Settings from Myriad Playout", ex, silentMode)

                    Call DisconnectAsync()
                    ExitMethod2(DebugMode.Normal, "GetSettings failed")
                    Return ConnectResultEnum.GetSettingsFailure
                End Try


                Try

                    result = "Connected: Retrieving Current User"
                    Append(result, DebugMode.Normal, DebugIndent.None)

                    Dim serverResult As ObjectResult(Of MyriadUser) = Await Me._HubProxy.Invoke(Of ObjectResult(Of MyriadUser))("GetCurrentUser")

                    ' The current user is taken as the server sends it, and a thrown call aborts
                    ' the connection like the other required steps.
                    Me.CurrentUser = serverResult.Result

                Catch ex As Exception
                    ReportError("getting the current user from Myriad Playout", ex, silentMode)

                    Call DisconnectAsync()
                    ExitMethod2(DebugMode.Normal, "Get Current User failed")
                    Return ConnectResultEnum.GetSettingsFailure
                End Try

                ' Only direct connections in multi-station mode pick a station here. The numeric
                ' ID wins when it is 0 or more, and the split external reference is the fallback.
                ' With neither set, task4 stays Nothing and the step passes.
                If Not Me._ConnectingViaRESProxy AndAlso Me._RemoteSettings.MultiStationMode Then
                    Try

                        'Changed this to Station ID rather than Station Reference to allow different stations to use the same library ID
                        'for now split connection still uses the Station Reference as it needs it before a Station is selected

                        Dim task4 As BooleanResult = Nothing

                        If Me._MultiStationId >= 0 Then
                            task4 = Await Me._HubProxy.Invoke(Of BooleanResult)("StationSelect", Me._MultiStationId)

                        ElseIf Me._SplitExternalReference > "" Then
                            task4 = Await Me._HubProxy.Invoke(Of BooleanResult)("StationSelectBySplitExternalReference", Me._SplitExternalReference)

                        End If

                        If task4 IsNot Nothing AndAlso task4.Result = False Then
                            ReportError("selecting the correct station from Myriad", task4.FailOrExceptionMessage, silentMode)

                            Await Me.DisconnectAsync()
                            ExitMethod2(DebugMode.Normal, "StationSelect Failed")

                            Return ConnectResultEnum.GetSettingsFailure
                        End If

                    Catch ex As Exception
                        ReportError("selecting the correct Station from Myriad", ex, silentMode)

                        Call DisconnectAsync()
                        ExitMethod2(DebugMode.Normal, "Database Get Info Failed")
                        Return ConnectResultEnum.GetSettingsFailure
                    End Try
                End If

                Try
                    'get the database information
                    Dim serverResult As ObjectResult(Of Common5.DatabaseDescription) = Await Me._HubProxy.Invoke(Of ObjectResult(Of Common5.DatabaseDescription))("DatabaseGetDescription")

                    ' The database description and database settings are optional. A missing reply
                    ' is ignored, and an empty Result is only reported. Only a thrown call
                    ' disconnects.
                    If serverResult IsNot Nothing Then
                        If serverResult.Result IsNot Nothing Then
                            Me.RemoteDatabaseInformation = serverResult.Result
                        Else
                            ReportError("reading the Database Information from Myriad", serverResult.ExceptionMessage, silentMode)
                        End If
                    End If

                    Dim databaseSettingsResult As ObjectResult(Of DatabaseSettings) = Await Me._HubProxy.Invoke(Of ObjectResult(Of DatabaseSettings))("DatabaseGetSettings")

                    If databaseSettingsResult IsNot Nothing Then
                        If databaseSettingsResult.Result IsNot Nothing Then
                            Me.MyriadDatabaseSettings = databaseSettingsResult.Result
                        Else
                            ReportError("reading the Database Settings from Myriad", databaseSettingsResult.ExceptionMessage, silentMode)
                        End If
                    End If


                Catch ex As Exception
                    ReportError("reading the Database Information from Myriad", ex, silentMode)

                    Call DisconnectAsync()
                    ExitMethod2(DebugMode.Normal, "Database Get Info Failed")
                    Return ConnectResultEnum.GetSettingsFailure
                End Try

                Dim openStationsResult As List(Of StationInfo) = Nothing
                Try

                    'Get All Open Stations and check if the new Selected Station is open
                    Dim serverResult As ObjectResult(Of List(Of StationInfo)) = Await Me._HubProxy.Invoke(Of ObjectResult(Of List(Of StationInfo)))("StationGetOpenStations")

                    ' A missing reply leaves the list Nothing, which skips the whole station block
                    ' below without failing the connection.
                    If serverResult IsNot Nothing Then
                        openStationsResult = serverResult.Result
                    End If

                Catch ex As Exception
                    ReportError("reading the open Stations from Myriad", ex, silentMode)

                    Call DisconnectAsync()
                    ExitMethod2(DebugMode.Normal, "Station Get Open Stations Failed")
                    Return ConnectResultEnum.GetSettingsFailure
                End Try

                'check the new Selected Station and if open means that the Station has been restarted so we need to reload what we are playing
                If openStationsResult IsNot Nothing AndAlso openStationsResult.Count > 0 Then

                    'get the station's information (user selected)
                    Try

                        Dim serverResult As ObjectResult(Of StationInfo) = Await Me._HubProxy.Invoke(Of ObjectResult(Of StationInfo))("StationGetSelectedInformation")

                        If serverResult IsNot Nothing Then
                            If serverResult.Result IsNot Nothing Then
                                Me.RemoteStationInformation = serverResult.Result
                            Else
                                ReportError("reading the Station information from Myriad", serverResult.ExceptionMessage, silentMode)

                            End If
                        End If

                        Dim settingsUpdated = False


                        Try

                            'get the stations enabler code
                            Dim EnablerCodeInfoResult As ObjectResult(Of Stations.StationEnablerCodeInfo) = Await Me._HubProxy.Invoke(Of ObjectResult(Of Stations.StationEnablerCodeInfo))("StationGetSelectedEnablerCodeInfo")

                            If EnablerCodeInfoResult IsNot Nothing Then
                                If EnablerCodeInfoResult.Result IsNot Nothing Then
                                    Me.RemoteStationEnablerCodeInformation = EnablerCodeInfoResult.Result

                                    ' The media players are set up only for the Anywhere and
                                    ' Playout Remote application types, and only when the matching
                                    ' licence flag is True. A failed setup marks the state as
                                    ' Failed and returns SetupMediaPlayersFailure.
                                    Select Case Me._ApplicationType
                                        Case IPlayoutManager.ClientApplicationTypeEnum.Anywhere, IPlayoutManager.ClientApplicationTypeEnum.AnywhereViaRes

                                            If Me.RemoteStationEnablerCodeInformation?.AnywherePro Then
                                                'myriad anywhere is licensed
                                                settingsUpdated = True

                                                'need to get the settings for the Sound Cards and QAE
                                                If Not Await Me.MediaEngineRemote.SetupMediaPlayersAsync(False, silentMode) Then
                                                    Await Me.DisconnectAsync()
                                                    Me.ConnectionState = ConnectionStateEnum.Failed
                                                    Return ConnectResultEnum.SetupMediaPlayersFailure

                                                End If
                                            End If

                                        Case IPlayoutManager.ClientApplicationTypeEnum.PlayoutRemote, IPlayoutManager.ClientApplicationTypeEnum.PlayoutRemoteViaRes
                                            If Me.RemoteStationEnablerCodeInformation?.PlayoutRemotePro Then
                                                'Playout Remote is licensed
                                                settingsUpdated = True

                                                If Not Await Me.MediaEngineRemote.SetupMediaPlayersAsync(False, silentMode) Then
                                                    Await Me.DisconnectAsync()
                                                    Me.ConnectionState = ConnectionStateEnum.Failed

                                                    Return ConnectResultEnum.SetupMediaPlayersFailure
                                                End If


                                            End If

                                    End Select

                                Else
                                    ' A licence reply with no Result is only reported when it
                                    ' carries a message, and it is always reported silently,
                                    ' whatever silentMode is.
                                    If EnablerCodeInfoResult.FailOrExceptionMessage > "" Then
                                        ReportError("reading the Station Enabler Code from Myriad", EnablerCodeInfoResult.FailOrExceptionMessage, True)
                                    End If
                                End If
                            End If


                        Catch ex As Exception
                            ' A failed licence read is reported but not fatal on its own. On the
                            ' proxy route, though, settingsUpdated stays False and the check below
                            ' then disconnects.
                            ReportError("reading the Station Enabler Code from Myriad", ex, silentMode)

                        End Try

                        ' A proxy connection is refused unless one of the licensed branches above
                        ' set settingsUpdated. Direct connections pass this check whatever the
                        ' licence says.
                        If Me._ConnectingViaRESProxy And Not settingsUpdated Then
                            'user is connecting via the Remote Edit Server and we shouldn't allow it if they aren't licensed to do so
                            ReportError("connecting to the OnAir Myriad Playout", "This Station does not have the correct Enabler Code to enable remote connections via Remote Edit Server", silentMode)

                            Await Me.DisconnectAsync()
                            ExitMethod2(DebugMode.Normal, "Enabler code doesn't exist/allow this type of connection")
                            Return ConnectResultEnum.GetSettingsFailure
                        End If

                        'then go on and get the Myriad's Station Settings 

                        'make sure ChannelSettings are converted to the right type
                        Dim tempTypeName As Newtonsoft.Json.TypeNameHandling = Me._HubProxy.JsonSerializer.TypeNameHandling
                        ' The current setting is saved and restored around this one call, so
                        ' forcing Auto for the station settings cannot leak into later calls,
                        ' whatever value was in force before.
                        Me._HubProxy.JsonSerializer.TypeNameHandling = Newtonsoft.Json.TypeNameHandling.Auto


                        Dim serverResult2 As ObjectResult(Of StationSettings) = Await Me._HubProxy.Invoke(Of ObjectResult(Of StationSettings))("StationGetSelectedSettings")

                        Me._HubProxy.JsonSerializer.TypeNameHandling = tempTypeName

                        If serverResult2 IsNot Nothing Then
                            If serverResult2.Result IsNot Nothing Then
                                Me.MyriadStationSettings = serverResult2.Result

                            Else
                                ReportError("reading the Station Settings from Myriad", serverResult2.ExceptionMessage, silentMode)

                            End If
                        End If

                    Catch ex As Exception
                        ReportError("reading the Station Information from Myriad", ex, silentMode)

                        Call DisconnectAsync()
                        ExitMethod2(DebugMode.Normal, "Station Get Info Failed")
                        Return ConnectResultEnum.GetSettingsFailure
                    End Try

                    Try

                        ' Unlike QaeGetState, this assigns the reply's Result even when it is
                        ' Nothing. Any error is swallowed, because the QAE state is not required
                        ' to finish connecting.
                        Dim serverResult3 As ObjectResult(Of QaeState) = Await Me._HubProxy.Invoke(Of ObjectResult(Of QaeState))("QaeGetState")

                        If serverResult3 IsNot Nothing Then
                            Me.QaeState = serverResult3.Result
                        End If

                    Catch ex As Exception

                    End Try

                    'determine what the current On Air Control status is
                    Await Me.GetOnAirControlStatusAsync()

                End If

                result = "Connected: Getting any SmartInfo"
                Append(result, DebugMode.Normal, DebugIndent.None)


                Try

                    'and finally the smart info
                    Dim task22 = Me._HubProxy.Invoke(Of ObjectResult(Of SmartInfo.SmartInfoItem))("SmartInfoGetCurrentItem")
                    ' The three requests are started without awaiting each one, so they run at the
                    ' same time and the total wait is the slowest of the three rather than their
                    ' sum.
                    Dim task23 = Me._HubProxy.Invoke(Of ObjectResult(Of SmartInfo.Weather.WeatherReport))("SmartInfoGetCurrentWeather")
                    Dim task24 = Me._HubProxy.Invoke(Of ObjectResult(Of SmartInfo.Traffic.TrafficReport))("SmartInfoGetCurrentTraffic")

                    'wait for all tasks to complete
                    Await Task.WhenAll(New Task() {task22, task23, task24})


                    ' After WhenAll returns normally every task has finished, so these checks
                    ' pass. If any of the three throws, WhenAll rethrows and the Catch skips all
                    ' three assignments.
                    If task22.IsCompleted Then
                        ' The outer Result is the reply wrapper. A wrapper that arrives with an
                        ' empty inner Result is still assigned, which clears any earlier smart
                        ' info.
                        If task22?.Result IsNot Nothing Then
                            Me.SmartInfo = task22.Result.Result

                        Else
                            ReportError("reading the Smart Information from Myriad", "no information was received", silentMode)
                        End If
                    End If

                    'weather
                    If task23.IsCompleted Then
                        If task23.Result IsNot Nothing Then
                            Me.SmartInfoWeatherReport = task23.Result.Result

                        Else
                            ReportError("reading the Smart Weather from Myriad", "no information was received", silentMode)

                        End If
                    End If

                    'traffic
                    If task24.IsCompleted Then
                        If task24.Result IsNot Nothing Then
                            Me.SmartInfoTrafficReport = task24.Result.Result

                        Else
                            ReportError("reading the Smart Traffic from Myriad", "no information was received", silentMode)

                        End If
                    End If

                Catch ex As Exception
                    ReportError("reading the Smart information from Myriad", ex, silentMode)

                End Try

                'connected to remote server - we can now handle command messages
                Me.ConnectionState = ConnectionStateEnum.Connected

                ' The event is raised only after the state is Connected, so handlers can issue hub
                ' calls straight away.
                RaiseEvent ConnectedEvent(Me, EventArgs.Empty)

                Return ConnectResultEnum.Success

            Catch httpEx As System.Net.Http.HttpRequestException
                ' HTTP-level failures are reported silently whatever silentMode is, and marked
                ' retryable. They are the only failures that ask for a reconnect.
                ReportError(Nothing, "starting the connection to Myriad Playout (HttpRequest)", httpEx, True, False)

                RaiseEvent ConnectionStateException(Me, New ConnectionStateExceptionEventArgs(ConnectionStateExceptionStateEnum.Retryable, httpEx))

                ' A reconnect is requested with a five-second delay, and the method returns
                ' CouldNotConnectError without waiting for it.
                Me.ReconnectAsync(TimeSpan.FromSeconds(5))
                Return ConnectResultEnum.CouldNotConnectError

            Catch httpClientEx As HttpClientException

                ReportError(Nothing, "starting the connection to Myriad Playout (HttpClient)", httpClientEx, True, False)

                RaiseEvent ConnectionStateException(Me, New ConnectionStateExceptionEventArgs(ConnectionStateExceptionStateEnum.Retryable, httpClientEx))

                Me.ReconnectAsync(TimeSpan.FromSeconds(5))
                Return ConnectResultEnum.CouldNotConnectError


            Catch ex As Exception
                ReportError(Nothing, "connecting to the Myriad Playout", ex, silentMode, False)
                ' Any other start failure is final. The state becomes Failed, listeners get
                ' StartFailed, and no reconnect is requested.
                Me.ConnectionState = ConnectionStateEnum.Failed

                RaiseEvent ConnectionStateException(Me, New ConnectionStateExceptionEventArgs(ConnectionStateExceptionStateEnum.StartFailed, ex))

                Return ConnectResultEnum.CouldNotConnectError

            End Try

        End Function

#End Region

#End Region

        ''' <summary>
        ''' Binds the type names that the hub's messages carry to this program's own types (its
        ''' GaldeLio assemblies), simple values, and arrays, lists and dictionaries of these; any
        ''' other type name stops the message being read
        ''' </summary>
        Friend Class MessageTypesBinder
            Inherits Newtonsoft.Json.Serialization.DefaultSerializationBinder

            ''' <summary>
            ''' The default binder resolves the name first, then the resolved type must pass the
            ''' whitelist. A rejected type throws a serialization exception, so that message is not
            ''' read.
            ''' </summary>
            Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
                Dim boundType As Type = MyBase.BindToType(assemblyName, typeName)
                If Not IsMessageType(boundType) Then Throw New Newtonsoft.Json.JsonSerializationException($"Type '{boundType.FullName}' is not one a message may carry.")
                Return boundType
            End Function

            Private Shared Function IsMessageType(t As Type) As Boolean
                ' Arrays are judged by their element type, so a String array passes and an array
                ' of a rejected type does not.
                If t.IsArray Then Return IsMessageType(t.GetElementType)
                ' Every generic argument must pass first, recursively. A list of an unlisted type
                ' is rejected even though the list type itself would be allowed.
                If t.IsGenericType AndAlso Not t.GetGenericArguments.All(AddressOf IsMessageType) Then Return False
                If t.Assembly.GetName.Name.StartsWith("GaldeLio.", StringComparison.Ordinal) Then Return True
                ' Generic types from other assemblies are allowed only from the two collection
                ' namespaces. For example, Dictionary(Of String, Integer) passes, but Nullable(Of
                ' Integer) fails because it lives in the System namespace.
                If t.IsGenericType Then Return t.Namespace = "System.Collections.Generic" OrElse t.Namespace = "System.Collections.ObjectModel"
                ' Non-generic types from other assemblies pass only as primitives, enums or one of
                ' the listed value types, so any other framework class name is refused.
                Return t.IsPrimitive OrElse t.IsEnum OrElse t Is GetType(String) OrElse t Is GetType(Decimal) OrElse t Is GetType(Date) OrElse t Is GetType(TimeSpan) OrElse t Is GetType(Guid)
            End Function
        End Class

    End Class

End Namespace
