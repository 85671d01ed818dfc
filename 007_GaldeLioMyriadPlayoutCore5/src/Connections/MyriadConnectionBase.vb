Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadCore5.Connections
Imports GaldeLio.MyriadCore5.NowPlaying
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.Stations.Settings.Connections

Namespace Connections

''' <summary>
''' Base of a station's connections to other systems (studio systems, split players, remote
''' playout): the connection's state and settings, and the station's now-playing information the
''' connections send, which the station's QAE keeps up to date.
''' </summary>
Public MustInherit Class MyriadConnectionBase
    Implements IMyriadConnection, INotifyPropertyChanged

#Region "Station now-playing information"

    ''' <summary>
    ''' What a station is playing: the current show and the current and next log items
    ''' </summary>
    Public Class StationCurrentInformation
        ''' <summary>
        ''' Starts as an empty ShowInformation, so readers get an object rather than Nothing unless
        ''' a caller assigns Nothing to this public property.
        ''' </summary>
        Public Property ShowInformation As New ShowInformation
        Public Property CurrentHourMode As DbCoreShared.QaeModeEnum
        ''' <summary>
        ''' This private list is also its own lock object. Both methods below lock on it, and it is
        ''' ReadOnly, so the lock object never changes.
        ''' </summary>
        Private ReadOnly _CurrentOcpLogItems As New LogItems

        ''' <summary>
        ''' Replaces the current and next items
        ''' </summary>
        Public Sub SetCurrentOcpLogItems(items As IEnumerable(Of LogItem))
            ' Clear and AddRange run inside one lock. A concurrent GetCurrentOcpLogItems therefore
            ' sees either the whole old set or the whole new set, never the empty list in between.
            SyncLock _CurrentOcpLogItems
                _CurrentOcpLogItems.Clear()
                ' Passing Nothing leaves the list empty, which is how callers clear the current
                ' and next items.
                If items IsNot Nothing Then _CurrentOcpLogItems.AddRange(items)
            End SyncLock
        End Sub

        ''' <summary>
        ''' A copy of the current and next items; with onlyWithTitles, the items that have a title
        ''' </summary>
        Public Function GetCurrentOcpLogItems(onlyWithTitles As Boolean) As LogItems
            ' The result is a separate LogItems, so callers can enumerate or change it after the
            ' lock is released without disturbing the stored list.
            Dim result As New LogItems
            SyncLock _CurrentOcpLogItems
                ' With onlyWithTitles False, every item is kept. With True, items whose ItemTitle
                ' is Nothing, empty or whitespace are dropped: items titled "News" and "  " give
                ' just "News".
                result.AddRange(_CurrentOcpLogItems.Where(Function(i) Not onlyWithTitles OrElse Not String.IsNullOrWhiteSpace(i.ItemTitle)))
            End SyncLock
            Return result
        End Function
    End Class

    ''' <summary>
    ''' This dictionary is shared by all connection instances and keyed by station id. It is also
    ''' the lock for the three shared methods.
    ''' </summary>
    Private Shared ReadOnly AllStationCurrentInfo As New Dictionary(Of Integer, StationCurrentInformation)

    ''' <summary>
    ''' The station's now-playing information, made on first use, so the connections of the
    ''' station share one
    ''' </summary>
    Public Shared Function LinkStationNowPlayingInformation(stationId As Integer) As StationCurrentInformation
        ' The lookup and the add happen under one lock. Two connections linking the same station
        ' at the same moment therefore get the same object, not two separate ones.
        SyncLock AllStationCurrentInfo
            Dim info As StationCurrentInformation = Nothing
            If Not AllStationCurrentInfo.TryGetValue(stationId, info) Then
                info = New StationCurrentInformation
                AllStationCurrentInfo.Add(stationId, info)
            End If
            Return info
        End SyncLock
    End Function

    ''' <summary>
    ''' Forgets the station's now-playing information (its playout has stopped here)
    ''' </summary>
    Public Shared Sub UnLinkStationNowPlayingInformation(stationId As Integer)
        SyncLock AllStationCurrentInfo
            ' Removing an unknown id does nothing. Connections still holding the removed object
            ' keep it, and the next Link creates a fresh object that they do not share.
            AllStationCurrentInfo.Remove(stationId)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The station's now-playing information, or Nothing when no playout has linked it
    ''' </summary>
    Public Shared Function GetStationCurrentInfo(stationId As Integer) As StationCurrentInformation
        SyncLock AllStationCurrentInfo
            Dim info As StationCurrentInformation = Nothing
            ' When the id is absent, TryGetValue leaves info as Nothing, and that is what is
            ' returned.
            AllStationCurrentInfo.TryGetValue(stationId, info)
            Return info
        End SyncLock
    End Function

#End Region

#Region "Property changes"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' CallerMemberName fills in the name of the calling property. Callers raising a change for
    ''' some other property, such as StatusHasChanged, pass the name explicitly.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(<CallerMemberName> Optional propName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#End Region

    Protected ReadOnly _Watcher As New ObjectWatcher(Me)

    ''' <summary>
    ''' Held while the connection is being made or released
    ''' </summary>
    Protected ReadOnly _ConnectionStatusSemaphore As New SemaphoreSlim(1)

    ''' <summary>
    ''' The station id is fixed for the connection's life. It is the key into the shared now-playing
    ''' information and appears in every Debug line.
    ''' </summary>
    Public Sub New(stationId As Integer)
        Me.StationId = stationId
    End Sub

    Public ReadOnly Property StationId As Integer

    Private _ConnectionType As ConnectionTypeEnum
    Public Property ConnectionType As ConnectionTypeEnum Implements IMyriadConnection.ConnectionType
        Get
            Return _ConnectionType
        End Get
        Protected Set(value As ConnectionTypeEnum)
            ' This setter raises no change notification, unlike Settings, OnAirControl and
            ' CurrentUser.
            _ConnectionType = value
        End Set
    End Property

    Protected _Settings As SettingsBase
    Public Property Settings As SettingsBase Implements IMyriadConnection.Settings
        Get
            Return _Settings
        End Get
        Set(value As SettingsBase)
            ' The comparison is by reference. Assigning the same instance again after changing its
            ' contents raises no PropertyChanged.
            If _Settings IsNot value Then
                _Settings = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Defaults to False; subclasses override it when they are basic connections.
    ''' </summary>
    Public Overridable ReadOnly Property IsBasicConnection As Boolean Implements IMyriadConnection.IsBasicConnection
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Defaults to an empty string; subclasses override it to describe their server.
    ''' </summary>
    Public Overridable ReadOnly Property ServerInformation As String Implements IMyriadConnection.ServerInformation
        Get
            Return ""
        End Get
    End Property

    Protected _OnAirControl As OnAirControl
    Public Property OnAirControl As OnAirControl Implements IMyriadConnection.OnAirControl
        Get
            Return _OnAirControl
        End Get
        Set(value As OnAirControl)
            ' Only a different object raises PropertyChanged, as with Settings.
            If _OnAirControl IsNot value Then
                _OnAirControl = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Private _CurrentUser As MyriadUser
    Public Property CurrentUser As MyriadUser Implements IMyriadConnection.CurrentUser
        Get
            Return _CurrentUser
        End Get
        Set(value As MyriadUser)
            ' Only a different user object raises PropertyChanged, as with Settings.
            If _CurrentUser IsNot value Then
                _CurrentUser = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

#Region "Connection state"

    Public Event IsConnectionRequestedChangedEvent(sender As MyriadConnectionBase) Implements IMyriadConnection.IsConnectionRequestedChangedEvent
    Public Event IsConnectedChangedEvent(sender As MyriadConnectionBase) Implements IMyriadConnection.IsConnectedChangedEvent
    Public Event ConnectionStatusChangedEvent(sender As MyriadConnectionBase, newStatus As IMyriadConnection.StatusEnum) Implements IMyriadConnection.ConnectionStatusChangedEvent

    Private _IsConnectionRequested As Boolean
    Public Property IsConnectionRequested As Boolean
        Get
            Return _IsConnectionRequested
        End Get
        Protected Set(value As Boolean)
            ' The events fire only on a real change, in this order: the dedicated event, then the
            ' status event and the ConnectionStatus and StatusCaption notifications, then this
            ' property's own PropertyChanged.
            If _IsConnectionRequested <> value Then
                _IsConnectionRequested = value
                RaiseEvent IsConnectionRequestedChangedEvent(Me)
                StatusHasChanged()
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Private _IsConnected As Boolean
    Public Property IsConnected As Boolean
        Get
            Return _IsConnected
        End Get
        Protected Set(value As Boolean)
            ' Same order as IsConnectionRequested: IsConnectedChangedEvent, then the status
            ' updates, then this property's notification.
            If _IsConnected <> value Then
                _IsConnected = value
                RaiseEvent IsConnectedChangedEvent(Me)
                StatusHasChanged()
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Private _HasConnectionIssue As Boolean
    ''' <summary>
    ''' Connected, but not everything it connects to answers
    ''' </summary>
    Public Property HasConnectionIssue As Boolean
        Get
            Return _HasConnectionIssue
        End Get
        Protected Set(value As Boolean)
            ' This raises no dedicated event, only the status updates. The flag changes
            ' ConnectionStatus only while IsConnected is True.
            If _HasConnectionIssue <> value Then
                _HasConnectionIssue = value
                StatusHasChanged()
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Connected (with or without an issue) comes before requested
    ''' </summary>
    Public ReadOnly Property ConnectionStatus As IMyriadConnection.StatusEnum Implements IMyriadConnection.ConnectionStatus
        Get
            ' IsConnected True with HasConnectionIssue True gives ConnectedWithIssue. IsConnected
            ' False with IsConnectionRequested True gives ConnectionRequested, whatever
            ' HasConnectionIssue holds. Both False gives None.
            If IsConnected Then
                Return If(HasConnectionIssue, IMyriadConnection.StatusEnum.ConnectedWithIssue, IMyriadConnection.StatusEnum.IsConnected)
            ElseIf IsConnectionRequested Then
                Return IMyriadConnection.StatusEnum.ConnectionRequested
            Else
                Return IMyriadConnection.StatusEnum.None
            End If
        End Get
    End Property

    Public ReadOnly Property StatusCaption As String Implements IMyriadConnection.StatusCaption
        Get
            ' The caption is derived from ConnectionStatus, so it changes whenever the status
            ' does. That is why StatusHasChanged notifies both names.
            Return EnumFunctions.GetEnumDescription(ConnectionStatus)
        End Get
    End Property

    Private Sub StatusHasChanged()
        ' Each setter calls this after storing its field, so ConnectionStatus is computed from the
        ' new values before handlers receive it.
        RaiseEvent ConnectionStatusChangedEvent(Me, ConnectionStatus)
        NotifyPropertyChanged(NameOf(ConnectionStatus))
        NotifyPropertyChanged(NameOf(StatusCaption))
    End Sub

#End Region

#Region "Sending"

    ''' <summary>
    ''' Sends the show and then the current and next items
    ''' </summary>
    Public Overridable Async Function SendAllInfoAsync() As Task Implements IMyriadConnection.SendAllInfoAsync
        ' The Boolean result of sending the show is discarded, so a show send that returns False
        ' does not stop the items being sent. An exception from it does stop them.
        Await SendCurrentShowInfoAsync()
        Await SendCurrentAndNextLogItemsAsync()
    End Function

    Public MustOverride Function SendCurrentShowInfoAsync() As Task(Of Boolean) Implements IMyriadConnection.SendCurrentShowInfoAsync
    Public MustOverride Function SendCurrentAndNextLogItemsAsync() As Task Implements IMyriadConnection.SendCurrentAndNextLogItemsAsync
    Public MustOverride Function SendSocialMessageAsync(reference As String, message As String, source As SendSocialMessageSourceEnum) As Task(Of Boolean) Implements IMyriadConnection.SendSocialMessageAsync

#End Region

#Region "Connecting"

    Public MustOverride Function RequestConnection(silentMode As Boolean) As Boolean Implements IMyriadConnection.RequestConnection
    Public MustOverride Function ReleaseConnectionAsync(reason As OnAirControl.ReleaseReasonEnum) As Task Implements IMyriadConnection.ReleaseConnectionAsync

    ''' <summary>
    ''' Releases the connection because the program is closing
    ''' </summary>
    Public Overridable Async Function ShutdownAsync() As Task Implements IMyriadConnection.ShutdownAsync
        ' This only releases when something is connected or requested, and always uses the Normal
        ' reason.
        If IsConnected OrElse IsConnectionRequested Then
            Await ReleaseConnectionAsync(OnAirControl.ReleaseReasonEnum.Normal)
        End If
    End Function

#End Region

    ''' <summary>
    ''' Writes a trace line naming the connection and the calling method
    ''' </summary>
    Protected Sub Debug(Optional info As String = "", <CallerMemberName> Optional method As String = "")
        ' For a subclass named SampleConnection on station 3, a call from RequestConnection with
        ' info "up" writes "SampleConnection(3).RequestConnection up". With no info, the line ends
        ' in a space.
        ___BRDebug.Append($"{Me.GetType.Name}({StationId}).{method} {info}", DebugMode.Normal, DebugIndent.None)
    End Sub

End Class

End Namespace
