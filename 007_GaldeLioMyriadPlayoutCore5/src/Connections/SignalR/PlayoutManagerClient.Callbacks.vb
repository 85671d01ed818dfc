Imports System.ComponentModel
Imports GaldeLio.MyriadCore5.NowPlaying
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadPlayoutCore5.SmartInfo
Imports GaldeLio.MyriadPlayoutCore5.SmartInfo.Traffic
Imports GaldeLio.MyriadPlayoutCore5.SmartInfo.Weather

Namespace Connections.SignalR

    ''' <summary>
    ''' The Playout Server's calls back to this client: each is passed on as an event for the
    ''' remote views (the server side is the playout host, not part of this library), and what
    ''' the client keeps (user, on-air status, QAE items and state, smart info) is updated first
    ''' </summary>
    Partial Public Class PlayoutManagerClient

        ''' <summary>
        ''' This event is raised through NotifyPropertyChanged, which SetProperty calls only when a
        ''' stored value actually changes.
        ''' </summary>
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' The name is always passed explicitly here. SetProperty supplies it from its own
        ''' CallerMemberName parameter.
        ''' </summary>
        Protected Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        Public Event CurrentUserChangedReceived As Action(Of PlayoutManagerClient, MyriadUser)
        Public Sub CurrentUserChanged(user As MyriadUser) Implements IPlayoutManagerCallback.CurrentUserChanged
            ' The user is stored before the event is raised, so handlers reading CurrentUser
            ' already see the new user. SetProperty raises PropertyChanged only when the stored
            ' value actually changes.
            CurrentUser = user
            RaiseEvent CurrentUserChangedReceived(Me, user)
        End Sub

        Public Event RemoteUserAuthenticatedReceived As Action(Of PlayoutManagerClient, String)
        Public Sub RemoteUserAuthenticated(userName As String) Implements IPlayoutManagerCallback.RemoteUserAuthenticated
            ' The name is passed on only; nothing is stored on the client.
            RaiseEvent RemoteUserAuthenticatedReceived(Me, userName)
        End Sub

        Public Event OnAirStatusChangedReceived As Action(Of PlayoutManagerClient, OnAirControl.StatusEnum?)
        Public Sub OnAirStatusChanged(state As OnAirControl.StatusEnum?) Implements IPlayoutManagerCallback.OnAirStatusChanged
            ' Nothing is accepted and stored, so OnAirControlStatus can become Nothing when the
            ' server reports no status.
            OnAirControlStatus = state
            RaiseEvent OnAirStatusChangedReceived(Me, state)
        End Sub

        Public Event StationOpenedReceived As Action(Of PlayoutManagerClient, StationInfo)
        Public Sub StationOpened(station As StationInfo) Implements IPlayoutManagerCallback.StationOpened
            ' A Nothing station is dropped without raising the event, so handlers can rely on a
            ' station object.
            If station Is Nothing Then Return
            RaiseEvent StationOpenedReceived(Me, station)
        End Sub

        Public Event StationClosedReceived As Action(Of PlayoutManagerClient, Integer)
        Public Sub StationClosed(stationId As Integer) Implements IPlayoutManagerCallback.StationClosed
            ' The id is passed on only; nothing on the client is changed.
            RaiseEvent StationClosedReceived(Me, stationId)
        End Sub

        Public Event QaeItemPositionUpdateReceived As Action(Of PlayoutManagerClient, Integer, QaeBase.QaeItemPositionUpdate)
        Public Sub QaeItemPositionUpdate(itemReference As Integer, newPosition As QaeBase.QaeItemPositionUpdate) Implements IPlayoutManagerCallback.QaeItemPositionUpdate
            ' A Nothing position is dropped, so handlers always receive an update object.
            If newPosition Is Nothing Then Return
            RaiseEvent QaeItemPositionUpdateReceived(Me, itemReference, newPosition)
        End Sub

        ''' <summary>
        ''' The new items replace QaeCurrentItems, and QaeItemsUpdated is raised
        ''' </summary>
        Public Sub QaeItemsUpdate(items As QaeItems) Implements IPlayoutManagerCallback.QaeItemsUpdate
            ' A Nothing update is ignored, so the current items are not emptied by it.
            If items Is Nothing Then Return
            SetQaeCurrentItems(items)
        End Sub

        Public Event QaeStateUpdateReceived As Action(Of PlayoutManagerClient, QaeState)
        Public Sub QaeStateUpdate(state As QaeState) Implements IPlayoutManagerCallback.QaeStateUpdate
            ' A Nothing state is ignored and the previous QaeState is kept. This differs from the
            ' smart info callbacks below.
            If state Is Nothing Then Return
            QaeState = state
            RaiseEvent QaeStateUpdateReceived(Me, state)
        End Sub

        Public Event SmartInfoCurrentItemReceived As Action(Of PlayoutManagerClient, SmartInfoItem)
        Public Sub SmartInfoCurrentItemUpdate(info As SmartInfoItem) Implements IPlayoutManagerCallback.SmartInfoCurrentItemUpdate
            ' Nothing is stored as given, clearing SmartInfo, and is still passed on to handlers.
            SmartInfo = info
            RaiseEvent SmartInfoCurrentItemReceived(Me, info)
        End Sub

        Public Event SmartInfoWeatherReceived As Action(Of PlayoutManagerClient, WeatherReport)
        Public Sub SmartInfoWeatherUpdate(info As WeatherReport) Implements IPlayoutManagerCallback.SmartInfoWeatherUpdate
            ' As with SmartInfo, Nothing clears the stored weather report and is still passed on.
            SmartInfoWeatherReport = info
            RaiseEvent SmartInfoWeatherReceived(Me, info)
        End Sub

        Public Event SmartInfoTrafficReceived As Action(Of PlayoutManagerClient, TrafficReport)
        Public Sub SmartInfoTrafficUpdate(info As TrafficReport) Implements IPlayoutManagerCallback.SmartInfoTrafficUpdate
            ' As with SmartInfo, Nothing clears the stored traffic report and is still passed on.
            SmartInfoTrafficReport = info
            RaiseEvent SmartInfoTrafficReceived(Me, info)
        End Sub

        Public Event CurrentShowInformationReceived As Action(Of PlayoutManagerClient, ShowInformationEventArgs)
        Public Sub SetCurrentShowInformationByCallback(e As ShowInformationEventArgs) Implements IPlayoutManagerCallback.SetCurrentShowInformationByCallback
            ' Show information is not kept on the client; it is only passed on, and a Nothing
            ' argument is dropped.
            If e Is Nothing Then Return
            RaiseEvent CurrentShowInformationReceived(Me, e)
        End Sub

    End Class

End Namespace
