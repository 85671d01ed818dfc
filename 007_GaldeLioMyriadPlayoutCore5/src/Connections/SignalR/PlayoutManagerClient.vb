' Receives server-pushed callbacks from a SignalR playout manager hub through
' IPlayoutManagerCallback and re-raises them as .NET events for local listeners. The current Qae
' items live in one shared QaeItems object; both the bulk replacement and the per-log-item
' patching lock that object, so other readers should lock it too. Two boolean properties switch
' server-side subscriptions for Qae and split player events on or off, sending a request only
' while connected. Every split callback ignores a null payload. Feature use counters are copied
' into a caller-supplied dictionary on demand.
Imports System.ComponentModel
Imports GaldeLio.Common5
Imports GaldeLio.HardwareServiceCore5
Imports GaldeLio.HardwareServiceCore5.SmoothStream
Imports GaldeLio.Licensing5.Core
Imports GaldeLio.LinqToTwitterExt5
Imports GaldeLio.MyriadCore5.Connections
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore5
Imports ItemChangeTypeEnum = GaldeLio.MyriadDatabaseCore5.ILog.ItemChangeTypeEnum
Imports GaldeLio.MyriadMediaEngineCore5.Connections.EngineHost.Responses
Imports GaldeLio.MyriadMediaEngineCore5.Connections.EngineHost.SignalR
Imports GaldeLio.MyriadMediaEngineCore5.Extensions
Imports GaldeLio.MyriadPlayoutCore5.Connections.MyriadNetwork.Requests
Imports GaldeLio.MyriadPlayoutCore5.Connections.MyriadNetwork.Responses
Imports GaldeLio.MyriadPlayoutCore5.Connections.MyriadNetwork.SignalR
Imports GaldeLio.MyriadPlayoutCore5.Connections.SignalR.Requests
Imports GaldeLio.MyriadPlayoutCore5.Splits
Imports GaldeLio.Requests
Imports Microsoft.AspNet.SignalR.Client
Imports Newtonsoft.Json

Namespace Connections.SignalR
Partial Public Class PlayoutManagerClient
    Implements INotifyPropertyChanged, IPlayoutManagerCallback

#Region "Private Members"
    ''' <summary>
    ''' When this is Nothing, both Request* property setters ignore every assignment, so no
    ''' subscription request can be sent.
    ''' </summary>
    Private _HubProxy As IHubProxy
#End Region


#Region "Properties"
    Public Sub QaeEventCallback(params As IPlayoutManagerCallback.QaeCallbackParams) Implements IPlayoutManagerCallback.QaeEventCallback

        ' Forwarded unchanged with no null check, unlike the split callbacks.
        RaiseEvent QaeEvent(Me, params)
    End Sub

    ''' <summary>
    ''' Must be assigned before SetQaeCurrentItems runs, because that method locks on it without a
    ''' null check.
    ''' </summary>
    Private _QaeCurrentItems As QaeItems
    Public ReadOnly Property QaeCurrentItems As QaeItems
        Get
            Return _QaeCurrentItems
        End Get

    End Property

    Private Sub SetQaeCurrentItems(items As QaeItems)
        ' PhysicalDevice is cleared on the incoming objects themselves before they are stored, so
        ' the caller's items are changed as well.
        If items IsNot Nothing AndAlso items.Cart IsNot Nothing Then
            items.Cart.ForEach(
                Sub(c) c.PhysicalDevice = Nothing)
        End If

        ' Contents are replaced in place rather than swapping the reference, so existing holders
        ' see the update and the lock stays on the same object. Clearing and refilling inside one
        ' lock means a reader holding the lock never sees a half-filled list. A null items or Cart
        ' leaves the collection empty.
        SyncLock QaeCurrentItems
            QaeCurrentItems.ClearAll()

            If items IsNot Nothing AndAlso items.Cart IsNot Nothing Then
                For Each item In items.Cart
                    QaeCurrentItems.AddItem(item)
                Next
            End If
        End SyncLock

        ' The event carries the incoming items argument, which may be Nothing, rather than
        ' QaeCurrentItems.
        RaiseEvent QaeItemsUpdated(Me, items)
    End Sub

    Private _RequestQaeEvents As Boolean

    Public Property RequestQaeEvents As Boolean
        Get
            Return _RequestQaeEvents
        End Get
        Set(value As Boolean)
            ' Setting the value it already holds sends nothing, for example assigning False when
            ' already False.
            If _HubProxy Is Nothing OrElse _RequestQaeEvents.Equals(value) Then
                Exit Property
            End If

            ' The request is started but not awaited, and the flag is updated at once, so the
            ' property reflects what was asked for rather than what the server confirmed. When not
            ' connected, the flag is forced to False whatever was assigned: setting True while
            ' disconnected leaves False and still raises a change notification.
            If Me.ConnectionState = ConnectionStateEnum.Connected Then
                DoChangeQaeEventsRequestAsync(value)
                _RequestQaeEvents = value
                NotifyPropertyChanged(NameOf(RequestQaeEvents))
            Else
                _RequestQaeEvents = False
                NotifyPropertyChanged(NameOf(RequestQaeEvents))
            End If
        End Set
    End Property

    Public Event LogItemChangedEvent(sender As PlayoutManagerClient, reference As Integer, changeType As ItemChangeTypeEnum, jsonValue As String)
    Public Sub LogItemChanged(reference As Integer, changeType As ItemChangeTypeEnum, jsonValue As String) Implements IPlayoutManagerCallback.LogItemChanged
        Dim changeReference = reference

        ' The null-conditional skips patching when there is no cache or no Cart, but the event
        ' below is still raised.
        If QaeCurrentItems?.Cart IsNot Nothing Then
            SyncLock QaeCurrentItems
                ' Iterates a snapshot copy under the lock; the entries are the same objects, so
                ' the edits still reach the cache. Several entries can share one reference, and
                ' each of them is updated.
                Dim tempList = QaeCurrentItems.Cart.ToList()

                Using enumerator = tempList.Where(Function(t) t.LogItem.Reference = changeReference).GetEnumerator()
                    While enumerator.MoveNext()
                        Dim item = enumerator.Current

                        ' jsonValue is deserialised to the type that matches changeType. Any other
                        ' change type leaves the cache untouched and only reaches the event.
                        Select Case changeType
                            Case ItemChangeTypeEnum.PlayingState
                                item.LogItem.PlayingState = JsonConvert.DeserializeObject(Of LogItemPlayingStateEnum)(jsonValue)
                            Case ItemChangeTypeEnum.FailureCode
                                item.LogItem.FailureCode = JsonConvert.DeserializeObject(Of LogItemFailureCodeFlags)(jsonValue)
                            Case ItemChangeTypeEnum.ChainType
                                item.LogItem.ChainType = JsonConvert.DeserializeObject(Of LogItemChainTypeEnum)(jsonValue)
                            Case ItemChangeTypeEnum.EstimatedStartDateTimeUtc
                                item.LogItem.EstimatedStartDateTimeUtc = JsonConvert.DeserializeObject(Of Date)(jsonValue)
                        End Select
                    End While
                End Using
            End SyncLock
        End If
        ' Raised outside the lock for every change, even when no cached item matched the
        ' reference.
        RaiseEvent LogItemChangedEvent(Me, changeReference, changeType, jsonValue)
    End Sub
#End Region


    ''' <summary>
    ''' Triggered when Media Engine Players are updated
    ''' </summary>
    ''' <param name="sender">MediaEngineRemote instance</param>
    Private Sub _MediaEngineRemote_MediaPlayersConfigurationUpdatedEvent(sender As MediaEngineRemote, e As EventArgs)
        ' Raises a change notification under the name "MediaEngineRemote" so that bindings re-read
        ' it after the player configuration changes.
        NotifyPropertyChanged("MediaEngineRemote")
    End Sub

#Region "Splits"
    Private _RequestSplitPlayerEvents As Boolean

    Public Property RequestSplitPlayerEvents As Boolean
        Get
            Return _RequestSplitPlayerEvents
        End Get
        Set(value As Boolean)
            ' Same guard as RequestQaeEvents: no hub proxy or an unchanged value means nothing is
            ' sent.
            If _HubProxy Is Nothing OrElse _RequestSplitPlayerEvents.Equals(value) Then
                Exit Property
            End If

            ' Same connected-only rule as RequestQaeEvents: while disconnected the flag is forced
            ' to False.
            If Me.ConnectionState = ConnectionStateEnum.Connected Then
                DoChangeSplitPlayerEventsRequestAsync(value)
                _RequestSplitPlayerEvents = value
                NotifyPropertyChanged("RequestSplitPlayerEvents")
            Else
                _RequestSplitPlayerEvents = False
                NotifyPropertyChanged("RequestSplitPlayerEvents")
            End If
        End Set
    End Property

    ''' <summary>
    ''' stationId is not passed on; only e reaches the event, and a null e is dropped.
    ''' </summary>
    Public Sub SplitPlayerSplitBreakNotification(stationId As Integer, e As MyriadPlayoutCore5.Connections.MyriadNetwork.SplitBreakNotificationEventArgs) Implements IPlayoutManagerCallback.SplitPlayerSplitBreakNotification
        If e Is Nothing Then
            Exit Sub
        End If

        RaiseEvent SplitPlayerBreakNotificationReceived(Me, e)

    End Sub
    Public Event SplitPlayerBreakNotificationReceived As Action(Of PlayoutManagerClient, MyriadPlayoutCore5.Connections.MyriadNetwork.SplitBreakNotificationEventArgs)

    Public Event SplitManagerStatusUpdateReceived As Action(Of PlayoutManagerClient, SplitStatus)
    ''' <summary>
    ''' A null status is dropped, so handlers never receive Nothing.
    ''' </summary>
    Public Sub SplitManagerStatusUpdate(stationId As Integer, splitStatus As SplitStatus) Implements IPlayoutManagerCallback.SplitManagerStatusUpdate
        If splitStatus Is Nothing Then
            Exit Sub
        End If

        RaiseEvent SplitManagerStatusUpdateReceived(Me, splitStatus)
    End Sub

    Public Event SplitGroupsInformationReceived As Action(Of PlayoutManagerClient, MyriadPlayoutCore5.Connections.MyriadNetwork.SplitGroupInfoEventArgs)
    Public Sub SplitManagerSplitGroupsInformationNotification(stationId As Integer, e As MyriadPlayoutCore5.Connections.MyriadNetwork.SplitGroupInfoEventArgs) Implements IPlayoutManagerCallback.SplitManagerSplitGroupsInformationNotification
        If e Is Nothing Then
            Exit Sub
        End If

        RaiseEvent SplitGroupsInformationReceived(Me, e)
    End Sub

    Public Event SplitGroupActionReceived As Action(Of PlayoutManagerClient, SplitGroupActionEventArgs)
    Public Sub SplitGroupActionByCallback(e As SplitGroupActionEventArgs) Implements IPlayoutManagerCallback.SplitGroupActionByCallback
        If e Is Nothing Then
            Exit Sub
        End If

        RaiseEvent SplitGroupActionReceived(Me, e)
    End Sub

    Public Event SplitBreaksInformationReceived(sender As PlayoutManagerClient, e As MyriadPlayoutCore5.Connections.MyriadNetwork.SplitBreakInfoEventArgs)
    Public Sub SplitManagerSplitBreaksInformationNotification(stationId As Integer, e As MyriadPlayoutCore5.Connections.MyriadNetwork.SplitBreakInfoEventArgs) Implements IPlayoutManagerCallback.SplitManagerSplitBreaksInformationNotification
        If e Is Nothing Then
            Exit Sub
        End If

        RaiseEvent SplitBreaksInformationReceived(Me, e)
    End Sub

    Public Event SplitBreakActionReceived As Action(Of PlayoutManagerClient, SplitBreakActionEventArgs)
    Public Sub SplitBreakActionByCallback(e As SplitBreakActionEventArgs) Implements IPlayoutManagerCallback.SplitBreakActionByCallback
        If e Is Nothing Then
            Exit Sub
        End If

        RaiseEvent SplitBreakActionReceived(Me, e)
    End Sub

    Public Sub SplitManagerSplitGroupNotification(stationId As Integer, e As MyriadPlayoutCore5.Connections.MyriadNetwork.SplitGroupNotificationEventArgs) Implements IPlayoutManagerCallback.SplitManagerSplitGroupNotification
        If e Is Nothing Then
            Exit Sub
        End If

        RaiseEvent SplitGroupNotificationReceived(Me, e)
    End Sub
    Public Event SplitGroupNotificationReceived As Action(Of PlayoutManagerClient, MyriadPlayoutCore5.Connections.MyriadNetwork.SplitGroupNotificationEventArgs)

    ''' <summary>
    ''' Raises a different event from SplitPlayerSplitBreakNotification even though both carry the
    ''' same argument type, so listeners can tell the two sources apart.
    ''' </summary>
    Public Sub SplitManagerSplitBreakNotification(stationId As Integer, e As MyriadPlayoutCore5.Connections.MyriadNetwork.SplitBreakNotificationEventArgs) Implements IPlayoutManagerCallback.SplitManagerSplitBreakNotification
        If e Is Nothing Then
            Exit Sub
        End If

        RaiseEvent SplitManagerBreakNotificationReceived(Me, e)
    End Sub
    Public Event SplitManagerBreakNotificationReceived As Action(Of PlayoutManagerClient, MyriadPlayoutCore5.Connections.MyriadNetwork.SplitBreakNotificationEventArgs)

#End Region


#Region "Features Use Statistics"
    Private _QaeGoCount As Integer
    Private _FavouritesPlayedCount As Integer

    Private _LogSetChainTypeCount As Integer
    Private _QaeDumpCount As Integer

    Private _QaeToggleChainTypeCount As Integer

    ''' <summary>
    ''' A null dictionary is ignored. Existing keys are overwritten, so repeated calls leave the
    ''' latest counts, and the values are formatted with the invariant culture.
    ''' </summary>
    Public Sub AddFeaturesUseStatistics(props As Dictionary(Of String, String))
        If props Is Nothing Then
            Exit Sub
        End If

        props("QaeGoCount") = _QaeGoCount.ToInvariantString()

        props("FavouritesPlayedCount") = _FavouritesPlayedCount.ToInvariantString

        props("LogSetChainTypeCount") = _LogSetChainTypeCount.ToInvariantString

        props("QaeDumpCount") = _QaeDumpCount.ToInvariantString

        props("QaeToggleChainTypeCount") = _QaeToggleChainTypeCount.ToInvariantString
    End Sub

#End Region


    ''' <summary>
    ''' Unlike the split callbacks, a null e is forwarded to listeners unchanged.
    ''' </summary>
    Public Sub SetCurrentAndNextLogItemsByCallback(e As NowPlayingEventArgs) Implements IPlayoutManagerCallback.SetCurrentAndNextLogItemsByCallback
        RaiseEvent SetCurrentAndNextLogItemsReceived(Me, e)
    End Sub

End Class

End Namespace
