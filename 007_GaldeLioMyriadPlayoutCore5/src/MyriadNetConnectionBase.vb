' Abstract base for a network link that wraps a ControlClient4, which connects to a remote
' endpoint, requests control and exchanges text messages. Settings, on-air control ownership and a
' toggle command decide when a connection is requested. The client's events set IsConnected, and a
' combined Status plus change notifications are derived from it. Per-station now-playing data
' lives in a shared dictionary keyed by station id: shared Update methods fill it from the audio
' engine, and instance Send methods serialise it to the remote end once control is granted. The
' constructor registers the station entry that every Update and Send method needs, and subclasses
' supply NetworkType and received-message handling.
Imports System.ComponentModel
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.Network5
Imports Prism.Commands

Public MustInherit Class MyriadNetConnectionBase
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Only Ocp is handled differently here: it needs a nonzero port, has an offset added to that
    ''' port, and skips the show and log-item push when control is granted. Every other value takes
    ''' the common path.
    ''' </summary>
    Public Enum NetworkTypeEnum
        Unknown = 0
        Ocp = 1
        MyriadNetwork = 4
        MyriadNetworkMaster = 12
    End Enum

    ''' <summary>
    ''' Read by RequestConnection and the control-granted handler to choose between the Ocp path and
    ''' the common path.
    ''' </summary>
    Public MustOverride ReadOnly Property NetworkType As NetworkTypeEnum

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Protected Friend, so subclasses and other code in the assembly can raise notifications for
    ''' their own properties.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Used for telemetry, which is tracked only in SendSocialMessage.
    ''' </summary>
    Protected _Watcher As New ObjectWatcher(Me)

    ''' <summary>
    ''' Shared by all instances and stations: the number of "next" items sent after the current one.
    ''' Zero or less turns off next items entirely.
    ''' </summary>
    Public Shared SendNextItemsCount As Integer = 1
    ''' <summary>
    ''' A database scan stops at the first caller item more than this many hours after the current
    ''' item's base time.
    ''' </summary>
    Public Shared NumberHoursToCheck As Integer = 2

    ''' <summary>
    ''' Cached now-playing state for one station, shared by every connection created for that
    ''' station id.
    ''' </summary>
    Public Class StationCurrentInformation
        Public ReadOnly Property ShowInformation As New ShowInformationClass
        Public Class ShowInformationClass
            Public Property Reference As String = ""
            Public Property Title As String = ""
        End Class
        Public CurrentHourMode As DbCoreShared.QaeModeEnum
        ''' <summary>
        ''' Slot 0 holds the current item or a blank placeholder, and the remaining slots hold next
        ''' items. It is locked both when it is replaced and when it is serialised.
        ''' </summary>
        Public ReadOnly CurrentOcpLogItems As New LogItems

    End Class

    ''' <summary>
    ''' Shared across all instances. Entries are added only by the constructor and never removed,
    ''' and methods do nothing for a station that has no entry.
    ''' </summary>
    Private Shared ReadOnly AllStationCurrentInfo As New Dictionary(Of Integer, StationCurrentInformation)


    Private _StationId As Integer
    ''' <summary>
    ''' Set only by the constructor, through the private setter.
    ''' </summary>
    Public Property StationId As Integer
        Get
            Return _StationId
        End Get
        Private Set(value As Integer)
            If Not _StationId.Equals(value) Then
                _StationId = value
                NotifyPropertyChanged("StationId")
            End If
        End Set
    End Property

    Private _CurrentUser As MyriadUser
    ''' <summary>
    ''' A change pushes presenter info straight away, and that push is sent only while connected.
    ''' While the stored value is Nothing, every assignment counts as a change, including assigning
    ''' Nothing again.
    ''' </summary>
    Public Property CurrentUser As MyriadUser
        Get
            Return _CurrentUser
        End Get
        Set(value As MyriadUser)
            If (_CurrentUser Is Nothing) OrElse Not _CurrentUser.Equals(value) Then
                _CurrentUser = value
                SendCurrentLoggedInUserInfoInternal()
                NotifyPropertyChanged("CurrentUser")
            End If
        End Set
    End Property

    Public Event MessageRecievedEvent(sender As MyriadNetConnectionBase, message As String)

    ''' <summary>
    ''' Raised after the subclass has processed the message, so listeners see it after the
    ''' subclass's own handling.
    ''' </summary>
    Protected Sub MessageRecievedFromNetwork(message As String)
        RaiseEvent MessageRecievedEvent(Me, message)
    End Sub

    Public Event IsConnectionRequestedChangedEvent(sender As MyriadNetConnectionBase)

    Private _IsConnectionRequested As Boolean
    ''' <summary>
    ''' Status is derived from this flag, so each change also raises StatusChangedEvent and a
    ''' "Status" notification.
    ''' </summary>
    Public Property IsConnectionRequested As Boolean
        Get
            Return _IsConnectionRequested
        End Get
        Protected Set(value As Boolean)
            If Not _IsConnectionRequested = value Then
                _IsConnectionRequested = value
                RaiseEvent IsConnectionRequestedChangedEvent(Me)
                RaiseEvent StatusChangedEvent(Me, Status)
                NotifyPropertyChanged("IsConnectionRequested")
                NotifyPropertyChanged("Status")
            End If
        End Set
    End Property

    Public Event IsConnectedChangedEvent(sender As MyriadNetConnectionBase)

    Private _IsConnected As Boolean
    ''' <summary>
    ''' Same pattern as IsConnectionRequested: Status is derived from this flag, so it is notified
    ''' whenever the flag changes.
    ''' </summary>
    Public Property IsConnected As Boolean
        Get
            Return _IsConnected
        End Get
        Protected Set(value As Boolean)
            If Not _IsConnected = value Then
                _IsConnected = value
                RaiseEvent IsConnectedChangedEvent(Me)
                RaiseEvent StatusChangedEvent(Me, Status)
                NotifyPropertyChanged("IsConnected")
                NotifyPropertyChanged("Status")
            End If
        End Set
    End Property

    Public Enum StatusEnum
        <ComponentModel.Description("Not connected")>
        None
        <ComponentModel.Description("Connecting")>
        ConnectionRequested
        <ComponentModel.Description("Ok")>
        IsConnected
    End Enum

    ''' <summary>
    ''' IsConnected takes precedence. If both flags are true the status is IsConnected, and if only
    ''' the request flag is set it is ConnectionRequested.
    ''' </summary>
    Public ReadOnly Property Status As StatusEnum
        Get
            If IsConnected Then
                Return StatusEnum.IsConnected
            ElseIf IsConnectionRequested Then
                Return StatusEnum.ConnectionRequested
            Else
                Return StatusEnum.None
            End If
        End Get
    End Property

    Public Event StatusChangedEvent(sender As MyriadNetConnectionBase, newStatus As StatusEnum)

    ''' <summary>
    ''' Always executable. The command parameter is not passed on, and ToggleControl acts on this
    ''' instance.
    ''' </summary>
    Public Property ToggleControlCommand As New DelegateCommand(Of MyriadNetConnectionBase)(AddressOf ToggleControl, AddressOf CanToggleControl)

    Protected WithEvents _Settings As Stations.Settings.Connections.SettingsBase

    ''' <summary>
    ''' Because _Settings is WithEvents, assigning a new object moves the IsEnabledChanged handler
    ''' to it. IsEnabled is also notified because it is derived from the settings.
    ''' </summary>
    Public Property Settings As Stations.Settings.Connections.SettingsBase
        Get
            Return _Settings
        End Get
        Set(value As Stations.Settings.Connections.SettingsBase)
            If (_Settings Is Nothing) OrElse Not _Settings.Equals(value) Then
                _Settings = value
                Me.NotifyPropertyChanged("Settings")
                Me.NotifyPropertyChanged("IsEnabled")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Passes the settings' enabled change on as an IsEnabled notification.
    ''' </summary>
    Private Sub _Settings_IsEnabledChanged(sender As Stations.Settings.Connections.SettingsBase, newValue As Boolean) Handles _Settings.IsEnabledChanged
        Me.NotifyPropertyChanged("IsEnabled")
    End Sub

    ''' <summary>
    ''' False when no settings are assigned. Otherwise it reflects the settings' EffectiveEnabled.
    ''' </summary>
    Public Overridable ReadOnly Property IsEnabled As Boolean
        Get
            If _Settings Is Nothing Then Return False

            Return _Settings.EffectiveEnabled
        End Get
    End Property

    Private Function CanToggleControl() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Releases when connected or already requested, and otherwise requests with silentMode False.
    ''' </summary>
    Private Sub ToggleControl()
        If IsConnected Or IsConnectionRequested Then
            ReleaseConnection()
        Else
            RequestConnection(False)
        End If
    End Sub

    Protected WithEvents _OnAirControl As OnAirControl

    ''' <summary>
    ''' Assigning an object that is already the controller, while enabled, starts a connection
    ''' request at once. A non-controller or a disabled link only stores the value.
    ''' </summary>
    Public Property OnAirControl As OnAirControl
        Get
            Return _OnAirControl
        End Get
        Set(value As OnAirControl)
            If (_OnAirControl Is Nothing) OrElse (Not _OnAirControl.Equals(value)) Then
                _OnAirControl = value
                If ((_OnAirControl IsNot Nothing) AndAlso _OnAirControl.IsController) And IsEnabled Then
                    Me.RequestConnection(True)
                End If
                Me.NotifyPropertyChanged("OnAirControl")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Defaults that RequestConnection overwrites from the lock level whenever an on-air control is
    ''' assigned.
    ''' </summary>
    Protected _RequestMode As ControlClientBase.NetworkRequestEnum = ControlClientBase.NetworkRequestEnum.Immediately
    Protected _ReleaseMode As ControlClientBase.NetworkReleaseEnum = ControlClientBase.NetworkReleaseEnum.ReleaseOnTimeout

    Public Property Connection As ControlClient4
        Get
            Return _Connection
        End Get
        Set(value As ControlClient4)
            If (_Connection Is Nothing) OrElse Not _Connection.Equals(value) Then
                _Connection = value
                Me.NotifyPropertyChanged("Connection")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Empty when there is no client. Changes are forwarded by _Connection_PropertyChanged.
    ''' </summary>
    Public Overridable ReadOnly Property ServerInformation As String
        Get
            If _Connection Is Nothing Then
                Return ""
            Else
                Return _Connection.ServerInformation
            End If
        End Get
    End Property

    ''' <summary>
    ''' Gaining control while enabled and not connected requests a connection. Losing control
    ''' releases it unless the status is already None.
    ''' </summary>
    Private Sub _OnAirControl_IsControllerChangedEvent(sender As OnAirControl) Handles _OnAirControl.IsControllerChangedEvent
        If sender Is Nothing Then Exit Sub

        If sender.IsController Then
            If Me.IsEnabled AndAlso Not Me.IsConnected Then
                Me.RequestConnection(True)
            End If
        Else
            If Not Me.Status = StatusEnum.None Then
                Me.ReleaseConnection()
            End If
        End If
    End Sub

    Private Sub _OnAirControl_IsControlRequestedChangedEvent(sender As OnAirControl) Handles _OnAirControl.IsControlRequestedChangedEvent
    End Sub

    ''' <summary>
    ''' WithEvents, so assigning a new client through Connection rewires all of the handlers below
    ''' to it.
    ''' </summary>
    Protected WithEvents _Connection As ControlClient4

    Private Sub _Connection_Connected(sender As Object, e As EventArgs) Handles _Connection.Connected
    End Sub

    Private Sub _Connection_Connecting(sender As Object, e As EventArgs) Handles _Connection.Connecting
    End Sub

    ''' <summary>
    ''' Only IsConnected is cleared and the request flag is kept, so Status falls back to
    ''' ConnectionRequested if a request is still standing.
    ''' </summary>
    Private Sub _Connection_ControlEnded(sender As Object, e As ControlClientBase.NetworkControlEndedEventArgs) Handles _Connection.ControlEnded
        IsConnected = False
        DoControlEndedWork()
    End Sub

    Protected Overridable Sub DoControlEndedWork()
    End Sub

    ''' <summary>
    ''' IsConnected is set first because UpdateCurrentLoggedInUserInfo and
    ''' SendCurrentAndNextLogItems return early when not connected. The subclass hook then runs
    ''' after the pushes.
    ''' </summary>
    Private Sub _Connection_ControlGranted(sender As Object, e As EventArgs) Handles _Connection.ControlGranted
        Me.IsConnected = True
        Me.UpdateCurrentLoggedInUserInfo()
        If Me.NetworkType <> NetworkTypeEnum.Ocp Then
            Me.SendCurrentHourInfo()
            Me.SendCurrentAndNextLogItems()
        End If
        DoControlGrantedWork()
    End Sub

    Protected Overridable Sub DoControlGrantedWork()
    End Sub

    ''' <summary>
    ''' A refusal clears IsConnected but leaves the request flag set.
    ''' </summary>
    Private Sub _Connection_ControlRefused(sender As Object, e As ControlClientBase.NetworkControlFailEventArgs) Handles _Connection.ControlRefused
        Me.IsConnected = False
    End Sub

    ''' <summary>
    ''' Handled the same way as ControlEnded, including the subclass hook.
    ''' </summary>
    Private Sub _Connection_Disconnected(sender As Object, e As EventArgs) Handles _Connection.Disconnected
        Me.IsConnected = False
        DoControlEndedWork()
    End Sub

    ''' <summary>
    ''' Subclass-specific handling of each received message text.
    ''' </summary>
    Protected MustOverride Sub DoProcessRecievedMessageWork(messageText As String)

    Private Sub _Connection_MessageRecieved(sender As Object, e As ControlClientBase.MessageEventArgs) Handles _Connection.MessageRecieved
        DoProcessRecievedMessageWork(e.MessageText)
        MessageRecievedFromNetwork(e.MessageText)
    End Sub

    Private Sub _Connection_MessageSent(sender As Object, e As ControlClientBase.MessageEventArgs) Handles _Connection.MessageSent
    End Sub

    Private Sub _Connection_PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Handles _Connection.PropertyChanged
        Select Case e.PropertyName
            Case "ServerInformation"
                Me.NotifyPropertyChanged("ServerInformation")

        End Select
    End Sub

    Private Sub _Connection_ReleasingControl(sender As Object, e As EventArgs) Handles _Connection.ReleasingControl
    End Sub

    Private Sub _Connection_RequestingControl(sender As Object, e As EventArgs) Handles _Connection.RequestingControl
    End Sub

    ''' <summary>
    ''' Every validation failure returns False before any state changes. For example, an Ocp link
    ''' with port 0 fails, while other network types need only an address, and a disabled link or a
    ''' non-controller on-air control also fails. With no on-air control, the request and release
    ''' modes from the previous call, or the defaults, are kept.
    ''' </summary>
    Public Overridable Function RequestConnection(silentMode As Boolean) As Boolean
        If _Settings Is Nothing Then Return False
        With _Settings
            If NetworkType = NetworkTypeEnum.Ocp Then
                If (.EffectiveComputerAddress = "") Or (.EffectiveComputerPort = 0) Then Return False
            Else
                If .EffectiveComputerAddress = "" Then Return False
            End If
            If .EffectiveEnabled = False Then Return False
        End With
        If Not (_OnAirControl Is Nothing) Then
            If _OnAirControl.IsController = False Then Return False
            ' A Proactive lock requests control immediately and releases on timeout. Every other
            ' lock level waits on a timeout and releases immediately.
            Select Case _OnAirControl.LockLevel
                Case OnAirControl.LockLevelEnum.Proactive
                    _RequestMode = ControlClientBase.NetworkRequestEnum.Immediately
                    _ReleaseMode = ControlClientBase.NetworkReleaseEnum.ReleaseOnTimeout
                Case Else
                    _RequestMode = ControlClientBase.NetworkRequestEnum.TimeoutWaiting
                    _ReleaseMode = ControlClientBase.NetworkReleaseEnum.ReleaseImmediately
            End Select
        End If
        ' Set before StartConnection so that Status reads ConnectionRequested while the client is
        ' connecting.
        Me.IsConnectionRequested = True
        If Me.NetworkType = NetworkTypeEnum.Ocp Then
            ' The Ocp link connects to the configured port plus 6900, so a configured port of 100
            ' becomes 7000.
            _Connection.StartConnection(_Settings.EffectiveComputerAddress, _Settings.EffectiveComputerPort + 6900, _RequestMode, _ReleaseMode, "MyriadPlayout5")
        Else
            _Connection.StartConnection(_Settings.EffectiveComputerAddress, _Settings.EffectiveComputerPort, _RequestMode, _ReleaseMode, "MyriadPlayout5")
        End If

        Return True
    End Function

    ''' <summary>
    ''' Clears the request flag first. If the client is already NotConnected, IsConnected is cleared
    ''' directly instead of through a disconnect.
    ''' </summary>
    Public Overridable Sub ReleaseConnection()
        Me.IsConnectionRequested = False
        If (_Connection IsNot Nothing) Then
            If _Connection.Status <> ControlClientBase.StatusEnum.NotConnected Then
                _Connection.DisconnectAsync()
            Else
                Me.IsConnected = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies the show reference, show title and mode from the engine state into the station's
    ''' cache. It returns False only when the engine or its state is missing, and returns True even
    ''' when the station has no entry.
    ''' </summary>
    Public Shared Function UpdatedCurrentHourInfo(qae As QnxtAudioEngine) As Boolean
        Const methodName As String = "UpdatedCurrentHourInfo"
        EnterMethod2(DebugMode.Normal, "", methodName)
        If (qae Is Nothing) OrElse (qae.QaeState Is Nothing) Then
            ExitMethod2(DebugMode.Normal, "No QAE", methodName)
            Return False
        End If
        With qae.QaeState
            Dim currInfo As StationCurrentInformation = Nothing
            If AllStationCurrentInfo.TryGetValue(qae.StationId, currInfo) Then
                currInfo.ShowInformation.Reference = .CurrentHourShowReference
                currInfo.ShowInformation.Title = .CurrentHourShowTitle
                currInfo.CurrentHourMode = .Mode
            End If
        End With
        ExitMethod2(DebugMode.Normal, "", methodName)
        Return True
    End Function


    ''' <summary>
    ''' Sends a SET_SHOW message with both fields quoted after ReplaceTypographics2. Once the entry
    ''' is found it returns True whatever SendMessage returns, and that result is only logged.
    ''' </summary>
    Public Overridable Function SendCurrentHourInfo() As Boolean

        EnterMethod()

        Dim currInfo As StationCurrentInformation = Nothing
        If Not AllStationCurrentInfo.TryGetValue(StationId, currInfo) Then
            ExitMethod2(DebugMode.Normal, "Couldn't find stationInfo", "SendCurrentHourInfo")
            Return False
        End If

        Dim message As String = String.Format("SET_SHOW Show=""{0}"" Title=""{1}""", ReplaceTypographics2(currInfo.ShowInformation.Reference), ReplaceTypographics2(currInfo.ShowInformation.Title))
        Dim result As Boolean = _Connection.SendMessage(message)

        ExitMethod("Result: " & result.ToString)

        Return True
    End Function

    ''' <summary>
    ''' Returns Nothing for a station id the constructor never registered.
    ''' </summary>
    Public Shared Function GetStationCurrentInfo(stationId As Integer) As StationCurrentInformation
        Dim currInfo As StationCurrentInformation = Nothing
        If Not AllStationCurrentInfo.TryGetValue(stationId, currInfo) Then Return Nothing

        Return currInfo
    End Function


    ''' <summary>
    ''' Rebuilds the station's cached list as the current item followed by up to SendNextItemsCount
    ''' next items. The next items come first from the engine's active items and are then topped up
    ''' from the database log. It returns False only when the engine or the station entry is
    ''' missing.
    ''' </summary>
    Public Shared Function UpdateCurrentAndNextLogItems(qae As QnxtAudioEngine) As Boolean
        EnterMethod()
        If qae Is Nothing Then
            ExitMethod("No QAE")
            Return False
        End If

        Dim currInfo As StationCurrentInformation = Nothing
        If Not AllStationCurrentInfo.TryGetValue(qae.StationId, currInfo) Then
            ExitMethod2(DebugMode.Normal, "Couldn't find stationInfo", "UpdateCurrentAndNextLogItems")
            Return False
        End If

        ' Local copies of the shared settings, so one run uses consistent values.
        Dim numToSend As Integer = SendNextItemsCount
        Dim maxHour As Integer = NumberHoursToCheck

        Dim log As LogItems = New LogItems

        Dim currentItemDateBaseUtc As DateTime

        With qae
            Dim dbLog As ILog = .MyriadDatabase.GetSharedPlayoutLog(.StationId, False)

            Dim currentItemLogItem As LogItem = Nothing

            ' The first active item is treated as current. It is dropped when it has completed and
            ' the station is set to clear on stop.
            Dim currentMainItem As QaeBaseItem = .ActiveItems.Items.FirstOrDefault
            If (currentMainItem IsNot Nothing) AndAlso currentMainItem.IsCompleted AndAlso (dbLog.StationSettings.NowPlaying.ClearOnCurrentItemStopped) Then currentMainItem = Nothing
            ' Slot 0 is always filled, with a blank LogItem when there is no current item or its
            ' type is not sent as current. This is why log.Count - 1 is the number of next items.
            If currentMainItem IsNot Nothing Then
                currentItemLogItem = currentMainItem.LogItem
                currentItemDateBaseUtc = currentMainItem.LogItem.SequenceBaseDateTimeUtc

                Dim d As MyriadItemTypeDetailsClass = dbLog.StationSettings.GetMyriadItemTypeDetails(currentItemLogItem.ItemType)
                If (d IsNot Nothing) AndAlso d.OcpSendIfCurrent Then
                    log.Add(currentMainItem.LogItem)
                Else
                    log.Add(New LogItem)
                End If
            Else
                log.Add(New LogItem)
            End If

            ' Next items are gathered only when at least one is wanted and the engine is not in
            ' Manual mode.
            If (numToSend > 0) And (.QaeState.Mode <> DbCoreShared.QaeModeEnum.Manual) Then
                ' Item types that are allowed to go out and are also marked to be sent as next.
                Dim sendableItemTypes As List(Of MyriadItemTypes) = (From i In dbLog.StationSettings.MyriadItemTypeDetails Where i.CanSendToOcp And i.OcpSendIfNext Select i.ItemType).ToList

                If .ActiveItems.ItemsCount > 1 Then
                    ' Active items after the first one that have a log item of a sendable type,
                    ' capped at numToSend.
                    Dim additionalItemsToSend As List(Of LogItem) = (From i In .ActiveItems.Items.Skip(1) Where i.LogItem IsNot Nothing AndAlso sendableItemTypes.Contains(i.LogItem.ItemType) Select i.LogItem).ToList
                    If additionalItemsToSend.Count > 0 Then
                        log.AddRange(additionalItemsToSend.Take(numToSend))
                    End If
                End If

                ' For example, with numToSend 3 and a log holding the current item plus one next
                ' item, 1 < 3, so the database is read.
                If (log.Count - 1 < numToSend) Then
                    ' Need to grab from database as well
                    Append($"Have {log.Count - 1} 'next' items, need {numToSend}, so need to top up from database ", DebugMode.Normal, DebugIndent.None)

                    ' Scans backwards for the last item with a positive SequenceBase. If one is
                    ' found, the database read continues from the sequence that follows it.
                    Dim lastDbItemSequence As LogItemSequence = (From i In log.Reverse Where i.SequenceBase > 0 Select i.ItemSequence).FirstOrDefault
                    If lastDbItemSequence.SequenceBase > 0 Then
                        lastDbItemSequence = dbLog.ReadNextItemSequence(lastDbItemSequence)
                    End If
                    ' Fallback starting points, tried in order: the second active item, then the
                    ' item after the current item's reference, then the item after the engine's
                    ' main sequence. Any exception is swallowed and the sequence is left as it
                    ' was.
                    If lastDbItemSequence.SequenceBase = 0 Then
                        Try
                            If .ActiveItems.ItemsCount > 1 AndAlso (.ActiveItems.Items.Item(1) IsNot Nothing) Then
                                Dim nextItem As LogItem = .ActiveItems.Items.Item(1).LogItem
                                lastDbItemSequence = nextItem.ItemSequence
                                ' With no current item, the second active item's base time becomes
                                ' the reference time for the hour limit.
                                If currentItemDateBaseUtc = Nothing Then currentItemDateBaseUtc = nextItem.SequenceBaseDateTimeUtc
                            ElseIf (currentItemLogItem IsNot Nothing) AndAlso (currentItemLogItem.Reference > 0) Then
                                lastDbItemSequence = dbLog.ReadNextItemSequence(currentItemLogItem.Reference)
                            Else
                                If .QaeState.MainItemSequence.SequenceBase > 0 Then
                                    lastDbItemSequence = dbLog.ReadNextItemSequence(.QaeState.MainItemSequence.Reference)
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                    If lastDbItemSequence.SequenceBase > 0 Then
                        ' We are going to check the items in the database, if the list of sendable items is empty we will just get the next (eg: Caller)
                        ' if we have a list of sendable items, we will retrieve items until we have the right number, and we will check the next 'Caller' item
                        ' but we only want to check the items for the next NumberHoursToCheck hours
                        Dim whereClause As String = ""
                        ' Caller items are always matched so they can act as time markers, plus
                        ' queued items of the sendable types. For example, types 3 and 7 produce
                        ' "(([ItemType]=Caller) OR (([ItemType]=3 OR [ItemType]=7) AND
                        ' [ItemStatus]=Queued))".
                        If sendableItemTypes.Count <> 0 Then
                            whereClause = $"(([ItemType]={CInt(MyriadItemTypes.Ctrl_Caller)}) OR ({("([ItemType]=" & String.Join(" OR [ItemType]=", Array.ConvertAll(sendableItemTypes.ToArray, Function(i) CInt(i))) & ")")} AND [ItemStatus]={CInt(LogItemStatusEnum.Queued)}))"
                        Else
                            whereClause = $"([ItemType]={CInt(MyriadItemTypes.Ctrl_Caller)})"
                        End If

                        ' Reads one more than the number still missing. For example, needing 3 and
                        ' having 1 gives 2 missing, so 3 rows are read.
                        Dim numToGet As Integer = numToSend - (log.Count - 1)
                        numToGet = numToGet + 1
                        Dim dbItems As LogItems = dbLog.ReadItems(lastDbItemSequence, numToGet, LogItem.AdditionalInfoEnum.All, whereClause, .SilentMode)
                        If dbItems IsNot Nothing Then
                            Append($"Read {dbItems.Count} items from the database", DebugMode.Normal, DebugIndent.None)
                            For Each dbItem As LogItem In dbItems
                                ' Caller rows are never added to the log. The first one sets the
                                ' base time if none is set yet, and a caller more than maxHour
                                ' hours after the base ends the scan. Other rows are added only
                                ' when queued and marked OcpSendIfNext.
                                Select Case dbItem.ItemType
                                    Case MyriadItemTypes.Ctrl_Caller
                                        If currentItemDateBaseUtc = Nothing Then currentItemDateBaseUtc = dbItem.SequenceBaseDateTimeUtc
                                        If (dbItem.SequenceBaseDateTimeUtc - currentItemDateBaseUtc).TotalHours > maxHour Then Exit For

                                    Case Else
                                        If dbItem.ItemStatus = LogItemStatusEnum.Queued Then
                                            Dim d As MyriadItemTypeDetailsClass = dbLog.StationSettings.GetMyriadItemTypeDetails(dbItem.ItemType)
                                            If (d IsNot Nothing) AndAlso d.OcpSendIfNext Then
                                                log.Add(dbItem)
                                            End If
                                        End If
                                End Select
                                ' Stops as soon as enough next items have been collected.
                                If log.Count - 1 >= numToSend Then Exit For
                            Next
                        End If
                    End If
                End If
            End If
            ' The list is replaced under the same lock that SendCurrentAndNextLogItems uses, so a
            ' reader never serialises a half-filled list.
            SyncLock currInfo.CurrentOcpLogItems
                currInfo.CurrentOcpLogItems.Clear()
                currInfo.CurrentOcpLogItems.AddItems(log)
            End SyncLock
            ' The billboard file is written from a separate list copy, and only when the station
            ' setting asks for it.
            If dbLog.StationSettings.NowPlaying.WriteBillboardFile Then
                dbLog.WriteBillboardFileAsync(log.ToList)
            End If
        End With

        ExitMethod("Success")

        Return True
    End Function

    ''' <summary>
    ''' Sends whatever UpdateCurrentAndNextLogItems last cached. It does nothing unless connected,
    ''' with settings and a station entry.
    ''' </summary>
    Public Sub SendCurrentAndNextLogItems()
        EnterMethod()

        If Not Me.IsConnected Then
            ExitMethod("Not connection")
            Exit Sub
        End If
        If _Settings Is Nothing Then
            ExitMethod("No settings")
            Exit Sub
        End If

        Dim currInfo As StationCurrentInformation = Nothing
        If Not AllStationCurrentInfo.TryGetValue(StationId, currInfo) Then
            ExitMethod2(DebugMode.Normal, "Couldn't find stationInfo", "SendCurrentAndNextLogItems")
            Exit Sub
        End If

        Dim s As String
        ' Serialises under the lock and sends after releasing it, so a slow send never blocks a
        ' cache update.
        SyncLock currInfo.CurrentOcpLogItems
            s = currInfo.CurrentOcpLogItems.GetLegacySerialisation
        End SyncLock
        Dim result As Boolean = _Connection.SendMessage("SET LOG CURRENTITEMS," & s)

        ExitMethod("Result: " & result.ToString)
    End Sub

    ''' <summary>
    ''' Returns the client's send result.
    ''' </summary>
    Public Overridable Function SendMessage(message As String) As Boolean
        Dim rv As Boolean = False
        If _Connection.SendMessage(message) Then rv = True
        Return rv

    End Function

    Public Enum SendMessageSourceEnum
        Manual
        QAE
    End Enum

    ''' <summary>
    ''' Null arguments are turned into empty strings. Telemetry is tracked before the connection
    ''' check, so an attempt is recorded even when it is not sent. Once connected it returns True
    ''' whatever the client's send result.
    ''' </summary>
    Public Overridable Function SendSocialMessage(reference As String, message As String, source As SendMessageSourceEnum) As Boolean
        Const methodName As String = "Send Social Message"
        If reference Is Nothing Then reference = ""
        If message Is Nothing Then message = ""
        EnterMethod($"{methodName} Reference {reference} message '{message}' ")
        If _Settings Is Nothing Then
            ExitMethod("No settings")
            Return False
        End If

        Dim tel As New Dictionary(Of String, String)
        Dim tem As New Dictionary(Of String, Double)
        tel("reference") = reference
        tel("source") = source.ToString
        ' The metric is -1 when the pattern matches the message and 0 otherwise.
        tem("containsFileTag") = If(Text.RegularExpressions.Regex.IsMatch(message, "(<)*?(>)", Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Singleline), -1, 0)
        _Watcher.TrackEvent("SendSocialMessage", tel, tem)
        If Not Me.IsConnected Then
            ExitMethod("Not connection")
            Return False
        End If

        Dim networkMessage As String = "SOCIAL "
        ' Builds the message as "SOCIAL " followed by a Ref section and a Message section, each
        ' added through AddStringSection2.
        networkMessage = AddStringSection2(networkMessage, "Ref", reference, "=", True, " ")
        networkMessage = AddStringSection2(networkMessage, "Message", message, "=", True, " ")

        _Connection.SendMessage(networkMessage)

        ExitMethod()
        Return True
    End Function

    ''' <summary>
    ''' Always returns True. The push itself is skipped when there are no settings or no connection.
    ''' </summary>
    Public Overridable Function UpdateCurrentLoggedInUserInfo() As Boolean
        Me.SendCurrentLoggedInUserInfoInternal()
        Return True
    End Function

    Private Sub SendCurrentLoggedInUserInfoInternal()

        EnterMethod()
        If _Settings Is Nothing Then
            ExitMethod("No settings")
            Exit Sub
        End If
        If Not (Me.IsConnected) Then
            ExitMethod("Not connected")
            Exit Sub
        End If

        ' Sends the login name and full name, both empty when no user is set.
        Dim message As String = String.Format("SET_PRESENTER Presenter=""{0}"" Fullname=""{1}""", If(Me.CurrentUser Is Nothing, "", Me.CurrentUser.LoginName), If(Me.CurrentUser Is Nothing, "", Me.CurrentUser.Name))
        Dim result As Boolean = _Connection.SendMessage(message)
        ExitMethod("Result: " & result.ToString)
    End Sub


#Region " Constructors "

    ''' <summary>
    ''' Registers the station entry only once, so later instances for the same station share the
    ''' existing cache. The new client is assigned through Connection, which attaches the WithEvents
    ''' handlers.
    ''' </summary>
    Public Sub New(stationId As Integer)
        Me.StationId = stationId
        Me.Connection = New ControlClient4
        If Not AllStationCurrentInfo.ContainsKey(stationId) Then
            AllStationCurrentInfo.Add(stationId, New StationCurrentInformation)
        End If
    End Sub

    ''' <summary>
    ''' Releases the connection first and then clears OnAirControl and Settings, which also detaches
    ''' their WithEvents handlers.
    ''' </summary>
    Public Overridable Sub Shutdown()
        ReleaseConnection()
        OnAirControl = Nothing
        Settings = Nothing
    End Sub

#End Region

End Class
