' Lists the one-way calls a playout manager makes on its remote SignalR clients; every member is a
' Sub, so nothing is returned to the caller. The calls cover the current user and on-air state,
' stations opening and closing, QAE mode, item and state changes, and log item edits. They also
' cover SmartInfo current item, weather and traffic updates, split actions and status, and
' now-playing and show information. The split manager and split player calls each carry a
' stationId, so one client can follow several stations.
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadCore5.Connections
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadCore5.Ocp.Station
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.DbCoreShared
Imports GaldeLio.MyriadDatabaseCore5.OnAirControl
Imports GaldeLio.MyriadPlayoutCore5.Connections.MyriadNetwork
Imports GaldeLio.MyriadPlayoutCore5.SmartInfo
Imports GaldeLio.MyriadPlayoutCore5.SmartInfo.Traffic
Imports GaldeLio.MyriadPlayoutCore5.SmartInfo.Weather
Imports GaldeLio.MyriadPlayoutCore5.Splits

Namespace Connections.SignalR
    Public Interface IPlayoutManagerCallback

        Sub CurrentUserChanged(user As MyriadUser)
        Sub RemoteUserAuthenticated(userName As String)
        ''' <summary>
        ''' The state is nullable, so a call may arrive with no status value at all.
        ''' </summary>
        Sub OnAirStatusChanged(state As StatusEnum?)
        Sub StationOpened(station As StationInfo)
        Sub StationClosed(stationId As Integer)

        Sub QaeEventCallback(params As QaeCallbackParams)

        Sub QaeItemPositionUpdate(itemReference As Integer, newPosition As QaeBase.QaeItemPositionUpdate)

        Sub QaeItemsUpdate(items As QaeItems)
        Sub QaeStateUpdate(state As QaeState)

        ''' <summary>
        ''' The changed item arrives as JSON text rather than as a typed object, and changeType says
        ''' which kind of change it is.
        ''' </summary>
        Sub LogItemChanged(reference As Integer, changeType As ILog.ItemChangeTypeEnum, jsonValue As String)

        ''' <summary>
        ''' Packs one QAE callback into a single argument: what happened, the QAE mode and an
        ''' integer reference.
        ''' </summary>
        Class QaeCallbackParams
            Public Property CallbackType As CallbackTypeEnum
            Public Property QaeMode As QaeModeEnum
            Public Property Reference As Integer

            Public Sub New()


            End Sub
            ''' <summary>
            ''' Sets only the callback type, so QaeMode stays at its zero value and Reference stays
            ''' 0.
            ''' </summary>
            Public Sub New(callbackType As CallbackTypeEnum)
                Me.CallbackType = callbackType
            End Sub

            ''' <summary>
            ''' Values count from ModeChange = 0 to GoPressed = 6, so their order fixes any numeric
            ''' form that is sent.
            ''' </summary>
            Public Enum CallbackTypeEnum
                ModeChange
                Paused
                Resumed
                SecondaryStarted
                SecondaryCompleted
                LogPlaybackTransferred
                GoPressed
            End Enum

        End Class


        Sub SmartInfoCurrentItemUpdate(info As SmartInfoItem)

        Sub SmartInfoWeatherUpdate(info As WeatherReport)
        Sub SmartInfoTrafficUpdate(info As TrafficReport)

        Sub SplitGroupActionByCallback(e As SplitGroupActionEventArgs)
        Sub SplitBreakActionByCallback(e As SplitBreakActionEventArgs)
        ''' <summary>
        ''' Sends the status with the station id in place of the ISplitManager sender used by that
        ''' interface's events.
        ''' </summary>
        Sub SplitManagerStatusUpdate(stationId As Integer, splitStatus As SplitStatus)
        Sub SplitManagerSplitGroupsInformationNotification(stationId As Integer, e As SplitGroupInfoEventArgs)
        Sub SplitManagerSplitBreaksInformationNotification(stationId As Integer, e As SplitBreakInfoEventArgs)
        Sub SplitManagerSplitGroupNotification(stationId As Integer, e As SplitGroupNotificationEventArgs)
        Sub SplitManagerSplitBreakNotification(stationId As Integer, e As SplitBreakNotificationEventArgs)

        ''' <summary>
        ''' Takes the same arguments as SplitManagerSplitBreakNotification; only the method name
        ''' tells a client the notice came from a split player and not the manager.
        ''' </summary>
        Sub SplitPlayerSplitBreakNotification(stationId As Integer, e As SplitBreakNotificationEventArgs)

        Sub SetCurrentAndNextLogItemsByCallback(e As NowPlayingEventArgs)
        Sub SetCurrentShowInformationByCallback(e As ShowInformationEventArgs)


    End Interface
End Namespace
