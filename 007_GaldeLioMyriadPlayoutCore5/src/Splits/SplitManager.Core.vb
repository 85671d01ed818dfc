Imports GaldeLio.MyriadCore5.Splits
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadPlayoutCore5.Connections
Imports GaldeLio.MyriadPlayoutCore5.Connections.MyriadNetwork

Namespace Splits
Partial Public Class SplitManager
    Inherits MyriadConnectionBase
    Implements ISplitManager

#Region "Events"

    Public Event StatusChanged As ISplitManager.StatusChangedEventHandler Implements ISplitManager.StatusChanged
    Public Event SplitGroupsInformation As ISplitManager.SplitGroupsInformationEventHandler Implements ISplitManager.SplitGroupsInformation
    Public Event SplitGroupNotification As ISplitManager.SplitGroupNotificationEventHandler Implements ISplitManager.SplitGroupNotification
    Public Event SplitBreaksInformation As ISplitManager.SplitBreaksInformationEventHandler Implements ISplitManager.SplitBreaksInformation
    Public Event SplitBreakNotification As ISplitManager.SplitBreakNotificationEventHandler Implements ISplitManager.SplitBreakNotification
    Public Event SplitBreakLogEdited As ISplitManager.SplitBreakLogEditedEventHandler Implements ISplitManager.SplitBreakLogEdited

    ''' <summary>
    ''' Lets code outside the manager raise SplitBreakNotification, with this manager as the sender.
    ''' </summary>
    Public Sub TriggerSplitBreakNotificationEvent(e As SplitBreakNotificationEventArgs) Implements ISplitManager.TriggerSplitBreakNotificationEvent
        RaiseEvent SplitBreakNotification(Me, e)
    End Sub

    ''' <summary>
    ''' The split breaks of the station's log were edited (break lengths may have changed)
    ''' </summary>
    Public Sub TriggerSplitBreakLogEdited()
        ' Raised from SplitLog_HoursChangedEvent and open to callers; it carries no break dates,
        ' so listeners must read the lengths again themselves.
        RaiseEvent SplitBreakLogEdited(Me, EventArgs.Empty)
    End Sub

#End Region

#Region "Construction and players"

    ''' <summary>
    ''' The one list every manager method loops over. AddSplitPlayer keeps it free of duplicates,
    ''' and nothing here locks it.
    ''' </summary>
    Private ReadOnly _SplitPlayers As New List(Of SplitPlayerBase)

    ''' <summary>
    ''' The outputs that play the station's splits
    ''' </summary>
    Public ReadOnly Property SplitPlayers As List(Of SplitPlayerBase)
        Get
            ' This returns the live list; adding through it skips AddSplitPlayer, so no log
            ' handler is hooked and the status is not updated.
            Return _SplitPlayers
        End Get
    End Property

    Public Sub New(stationId As Integer, settings As StationSettings.SplitSettingsClass)
        MyBase.New(stationId)
        Me.Settings = settings
        ConnectionType = MyriadCore5.Connections.ConnectionTypeEnum.JingleControlSplitStudio
        ' Without settings, the reference is "" and never Nothing.
        ExternalReference = If(settings?.ExternalReference, "")
        ' Compares against the default SplitStatus, so StatusChanged is raised here only when that
        ' first status differs from the default.
        UpdateSplitStatus()
    End Sub

    Public ReadOnly Property ExternalReference As String Implements ISplitManager.ExternalReference

    ''' <summary>
    ''' Adds an output (the program hosting playout knows the local engines and remote computers)
    ''' </summary>
    Public Sub AddSplitPlayer(player As SplitPlayerBase)
        ' Nothing and repeats are ignored, so a log's handler is never attached twice for one
        ' player.
        If player Is Nothing OrElse _SplitPlayers.Contains(player) Then Return
        _SplitPlayers.Add(player)
        ' Only a LocalSplitPlayer whose engine has a log gets the hook; for remote players the
        ' TryCast and ?. chain give Nothing.
        Dim splitLog As ILog = TryCast(player, LocalSplitPlayer)?.Qae?.Log
        If splitLog IsNot Nothing Then AddHandler splitLog.HoursChangedEvent, AddressOf SplitLog_HoursChangedEvent
        UpdateSplitStatus()
    End Sub

    Public Sub RemoveSplitPlayer(player As SplitPlayerBase)
        ' A player that was not in the list changes nothing, so no handler is removed and no
        ' status update happens.
        If Not _SplitPlayers.Remove(player) Then Return
        Dim splitLog As ILog = TryCast(player, LocalSplitPlayer)?.Qae?.Log
        If splitLog IsNot Nothing Then RemoveHandler splitLog.HoursChangedEvent, AddressOf SplitLog_HoursChangedEvent
        UpdateSplitStatus()
    End Sub

    ''' <summary>
    ''' A local split station's log holds the split breaks: an edit of its hours (other than its play
    ''' markers) may change their lengths
    ''' </summary>
    Private Sub SplitLog_HoursChangedEvent(sender As ILog, startHourUtc As Date, endHourUtc As Date, changeType As ILog.HoursChangeTypeEnum)
        ' A change to play markers only moves playback, so it raises no edit; every other kind of
        ' hours change does.
        If changeType <> ILog.HoursChangeTypeEnum.PlayMarkers Then TriggerSplitBreakLogEdited()
    End Sub

    ''' <summary>
    ''' Some split plays on this computer (so the break lengths can be read here)
    ''' </summary>
    Public ReadOnly Property HasAnyLocalSplits As Boolean
        Get
            ' RequestSplitBreakLengthsAsync uses this to choose between reading the lengths here
            ' and asking a remote master.
            Return _SplitPlayers.Any(Function(p) TypeOf p Is LocalSplitPlayer)
        End Get
    End Property

    Public Property SplitController As ISplitManager.ControllerInformation Implements ISplitManager.SplitController

#End Region

#Region "Status"

    ''' <summary>
    ''' Replaced as a whole by UpdateSplitStatus rather than changed in place, so a status already
    ''' passed to StatusChanged keeps its values.
    ''' </summary>
    Private _SplitManagerStatus As New SplitStatus
    Public ReadOnly Property SplitManagerStatus As SplitStatus Implements ISplitManager.SplitManagerStatus
        Get
            Return _SplitManagerStatus
        End Get
    End Property

    ''' <summary>
    ''' Works out the status from the players and reports it when it changed
    ''' </summary>
    Private Sub UpdateSplitStatus()
        Dim masters = _SplitPlayers.OfType(Of RemoteSplitMaster).ToList()
        Dim remotes = _SplitPlayers.OfType(Of RemoteSplitPlayer).ToList()
        ' For example, one local player and two remote players with one connected give
        ' NumberLocalSplits 1, NumberRemoteSplits 2 and NumberConnectedRemoteSplits 1.
        ' HasRemoteMaster is True if any master is in the list, and IsRemoteMasterConnected if any
        ' one of them is connected.
        Dim newStatus As New SplitStatus With {
            .IsConnected = IsConnected,
            .NumberLocalSplits = _SplitPlayers.OfType(Of LocalSplitPlayer).Count,
            .NumberRemoteSplits = remotes.Count,
            .NumberConnectedRemoteSplits = remotes.Where(Function(r) r.RemoteConnection.IsConnected).Count,
            .HasRemoteMaster = masters.Count > 0,
            .IsRemoteMasterConnected = masters.Any(Function(m) m.RemoteSplitMasterConnection IsNot Nothing AndAlso m.RemoteSplitMasterConnection.IsConnected)}
        ' Compared with Equals, so StatusChanged and the property notice happen only when the
        ' status reports a difference.
        If Not newStatus.Equals(_SplitManagerStatus) Then
            _SplitManagerStatus = newStatus
            RaiseEvent StatusChanged(Me, newStatus)
            NotifyPropertyChanged(NameOf(SplitManagerStatus))
        End If
    End Sub

#End Region

#Region "Connection"

    ''' <summary>
    ''' Connects the remote players and masters; local players are ready at once
    ''' </summary>
    Public Overrides Function RequestConnection(silentMode As Boolean) As Boolean Implements IMyriadConnection.RequestConnection
        Debug($"silentMode:{silentMode}")
        ' Every remote connect starts before anything is awaited, so all of them run in parallel.
        IsConnectionRequested = True
        Dim connecting As New List(Of Task(Of Boolean))
        For Each player In _SplitPlayers
            If TypeOf player Is RemoteSplitPlayer Then connecting.Add(DirectCast(player, RemoteSplitPlayer).ConnectAsync())
            If TypeOf player Is RemoteSplitMaster Then connecting.Add(DirectCast(player, RemoteSplitMaster).ConnectToMasterAsync())
        Next
        ' True is returned at once. IsConnected turns True only in the continuation, even when
        ' some connects failed; HasConnectionIssue records that. OrElse skips Result for a task
        ' that did not run to completion. With only local players the list is empty, WhenAll
        ' completes at once, and there is no issue.
        Task.WhenAll(connecting).ContinueWith(Sub(t)
                                                  HasConnectionIssue = connecting.Any(Function(c) c.Status <> TaskStatus.RanToCompletion OrElse Not c.Result)
                                                  IsConnected = True
                                                  UpdateSplitStatus()
                                              End Sub)
        Return True
    End Function

#End Region

#Region "Groups"

    ''' <summary>
    ''' Answers (through SplitGroupsInformation) the lengths of the groups that the local players
    ''' have in their engines
    ''' </summary>
    Public Function RequestSplitGroupLengthsAsync(groups As List(Of Integer)) As Task(Of Boolean) Implements ISplitManager.RequestSplitGroupLengthsAsync
        ' Nothing gives False and no event; an empty list still raises the event with no entries.
        If groups Is Nothing Then Return Task.FromResult(False)
        Dim infos As New List(Of SplitGroup)
        For Each groupId In groups.Distinct()
            ' Searches the active items of every local player's engine for the first group item
            ' whose Information(1) equals the id; remote players add nothing.
            Dim groupItem As QaeBaseItem = _SplitPlayers.OfType(Of LocalSplitPlayer).
                SelectMany(Function(p) If(p.Qae?.ActiveItems?.GetAllItems(), New List(Of QaeBaseItem))).
                FirstOrDefault(Function(i) i.LogItem?.ItemType = MyriadMediaEngineCore5.MyriadItemTypes.Group AndAlso CInt(i.LogItem.Information(1)) = groupId)
            ' Group ids that are not found are left out. Shortest and longest are both the one
            ' item's ActualLength, so they are always equal.
            If groupItem IsNot Nothing Then infos.Add(New SplitGroup(groupId) With {.ShortestLength = groupItem.LogItem.ActualLength, .LongestLength = groupItem.LogItem.ActualLength})
        Next
        RaiseEvent SplitGroupsInformation(Me, New SplitGroupInfoEventArgs With {.GroupInfos = infos})
        Return Task.FromResult(True)
    End Function

    Public Async Function PlaySplitGroupAsync(groupId As Integer, reference As Integer) As Task(Of Boolean) Implements ISplitManager.PlaySplitGroupAsync
        Debug($"GroupID:{groupId}, reference:{reference}")
        ' Every player is asked in parallel; a faulted task makes the Await rethrow, so no
        ' notification is raised.
        Dim tasks = _SplitPlayers.Select(Function(p) p.PlaySplitGroupAsync(groupId, reference)).ToList()
        Await Task.WhenAll(tasks)
        ' For example, a local player answering False and a remote one answering True give True
        ' and one Playing notification; with no players the result is False.
        Dim playing As Boolean = tasks.Any(Function(t) t.Result)
        If playing Then RaiseEvent SplitGroupNotification(Me, New SplitGroupNotificationEventArgs(ISplitManager.NotificationTypeEnum.Playing, groupId, reference))
        Return playing
    End Function

#End Region

    ''' <summary>
    ''' Puts the base class IsConnected under the interface's name; it reports the flag set by
    ''' RequestConnection's continuation.
    ''' </summary>
    Private ReadOnly Property ISplitManager_IsConnected As Boolean Implements ISplitManager.IsConnected
        Get
            Return IsConnected
        End Get
    End Property

End Class
End Namespace
