Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadPlayoutCore5.Connections

Namespace Splits

    ''' <summary>
    ''' A split played by another playout computer, reached through its split hub at the split
    ''' settings' computer address and port
    ''' </summary>
    Public Class RemoteSplitPlayer
        Inherits RemoteSplitPlayerBase

        ''' <summary>
        ''' Made in the constructor from the settings' effective address and port and never
        ''' replaced, so it is never Nothing, unlike RemoteSplitMaster's connection.
        ''' </summary>
        Public ReadOnly Property RemoteConnection As RemoteSplitConnection

        Public Sub New(database As MyriadDatabase, stationId As Integer, settings As StationSettings.SplitSettingsClass)
            MyBase.New(database, stationId, settings)
            ' The connection is only built here; the hub calls fail (and answer False) until
            ' ConnectAsync has started it.
            RemoteConnection = New RemoteSplitConnection(settings.EffectiveComputerAddress, settings.EffectiveComputerPort)
        End Sub

        ''' <summary>
        ''' SplitManager.RequestConnection calls this for each remote player; the result is False
        ''' when Start failed and never an exception.
        ''' </summary>
        Public Function ConnectAsync() As Task(Of Boolean)
            Return RemoteConnection.ConnectAsync()
        End Function

        ''' <summary>
        ''' A hub fault reaches the caller here, because the proxy's GetNumberSplits does not catch.
        ''' </summary>
        Public Overrides Function GetNumberSplits() As Task(Of BooleanResult)
            Return RemoteConnection.Proxy.GetNumberSplits()
        End Function

        ''' <summary>
        ''' Skipped silently when the station has no current info or the hub is not connected, and
        ''' the hub's True/False answer is discarded.
        ''' </summary>
        Public Overrides Async Function SendCurrentShowInfoAsync() As Task
            Dim info = MyriadConnectionBase.GetStationCurrentInfo(StationId)
            If info IsNot Nothing AndAlso RemoteConnection.IsConnected Then Await RemoteConnection.Proxy.SetCurrentShowInformation(info.ShowInformation)
        End Function

        Public Overrides Async Function SendCurrentAndNextLogItemsAsync() As Task
            Dim info = MyriadConnectionBase.GetStationCurrentInfo(StationId)
            If info IsNot Nothing AndAlso RemoteConnection.IsConnected Then Await RemoteConnection.Proxy.SetCurrentAndNextLogItems(info.GetCurrentOcpLogItems(False))
        End Function

        ''' <summary>
        ''' No connection check here: when the hub is not connected, the invoke fails inside the
        ''' proxy and the result is False.
        ''' </summary>
        Public Overrides Function CueSplitGroupAsync(groupId As Integer, reference As Integer) As Task(Of Boolean)
            Return RemoteConnection.Proxy.CueSplitGroup(groupId, reference)
        End Function
        Public Overrides Function PlaySplitGroupAsync(groupId As Integer, reference As Integer) As Task(Of Boolean)
            Return RemoteConnection.Proxy.PlaySplitGroup(groupId, reference)
        End Function
        Public Overrides Function DumpSplitGroupAsync(groupId As Integer, reference As Integer) As Task(Of Boolean)
            Return RemoteConnection.Proxy.DumpSplitGroup(groupId, reference)
        End Function
        Public Overrides Function DumpAllSplitGroupsAsync() As Task(Of Boolean)
            Return RemoteConnection.Proxy.DumpAllSplitGroups()
        End Function
        Public Overrides Function CueSplitBreakAsync(breakDateUtc As Date, reference As Integer) As Task(Of Boolean)
            Return RemoteConnection.Proxy.CueSplitBreak(breakDateUtc, reference)
        End Function
        Public Overrides Function PlaySplitBreakAsync(breakDateUtc As Date, reference As Integer) As Task(Of Boolean)
            Return RemoteConnection.Proxy.PlaySplitBreak(breakDateUtc, reference)
        End Function
        Public Overrides Function DumpSplitBreakAsync(breakDateUtc As Date, reference As Integer) As Task(Of Boolean)
            Return RemoteConnection.Proxy.DumpSplitBreak(breakDateUtc, reference)
        End Function
        Public Overrides Function DumpAllSplitBreaksAsync() As Task(Of Boolean)
            Return RemoteConnection.Proxy.DumpAllSplitBreaks()
        End Function
    End Class

    ''' <summary>
    ''' The master computer this computer plays its splits for: the master sends the split actions
    ''' to this computer's own split hub, so as a player of the manager it does nothing itself; it
    ''' answers break lengths for the master and receives the show and items
    ''' </summary>
    Public Class RemoteSplitMaster
        Inherits RemoteSplitPlayerBase

        ''' <summary>
        ''' Nothing until ConnectToMasterAsync runs and again after DisconnectFromMasterAsync, so
        ''' every user (GetNumberSplits, the Send methods, SplitManager.UpdateSplitStatus) checks it
        ''' for Nothing first.
        ''' </summary>
        Public Property RemoteSplitMasterConnection As RemoteSplitConnection

        Public Sub New(database As MyriadDatabase, stationId As Integer, settings As StationSettings.SplitSettingsClass)
            MyBase.New(database, stationId, settings)
        End Sub

        Public Async Function ConnectToMasterAsync() As Task(Of Boolean)
            ' The connection is created lazily once; later calls reuse it and only call Start
            ' again.
            If RemoteSplitMasterConnection Is Nothing Then RemoteSplitMasterConnection = New RemoteSplitConnection(Settings.EffectiveComputerAddress, Settings.EffectiveComputerPort)
            Return Await RemoteSplitMasterConnection.ConnectAsync()
        End Function

        Public Function DisconnectFromMasterAsync() As Task
            ' Stop runs synchronously, and the reference is then dropped, so the next
            ' ConnectToMasterAsync builds a new connection from the current settings.
            RemoteSplitMasterConnection?.Disconnect()
            RemoteSplitMasterConnection = Nothing
            Return Task.CompletedTask
        End Function

        Public Overrides Function GetNumberSplits() As Task(Of BooleanResult)
            ' Only a missing connection object is caught here; one that exists but is not
            ' connected still goes to the hub, and the fault reaches the caller.
            If RemoteSplitMasterConnection Is Nothing Then Return Task.FromResult(New BooleanResult(False, "Not connected to the split master"))
            Return RemoteSplitMasterConnection.Proxy.GetNumberSplits()
        End Function

        Public Overrides Async Function SendCurrentShowInfoAsync() As Task
            Dim info = MyriadConnectionBase.GetStationCurrentInfo(StationId)
            ' The ?. gives Nothing when there is no connection, and AndAlso treats that as False,
            ' so nothing is sent.
            If info IsNot Nothing AndAlso RemoteSplitMasterConnection?.IsConnected Then Await RemoteSplitMasterConnection.Proxy.SetCurrentShowInformation(info.ShowInformation)
        End Function

        Public Overrides Async Function SendCurrentAndNextLogItemsAsync() As Task
            Dim info = MyriadConnectionBase.GetStationCurrentInfo(StationId)
            If info IsNot Nothing AndAlso RemoteSplitMasterConnection?.IsConnected Then Await RemoteSplitMasterConnection.Proxy.SetCurrentAndNextLogItems(info.GetCurrentOcpLogItems(False))
        End Function

        ''' <summary>
        ''' Every split action answers False at once, because the master drives the actions through
        ''' this computer's own hub. So in SplitManager's Any(...) test this player never makes an
        ''' action count as done.
        ''' </summary>
        Public Overrides Function CueSplitGroupAsync(groupId As Integer, reference As Integer) As Task(Of Boolean)
            Return Task.FromResult(False)
        End Function
        Public Overrides Function PlaySplitGroupAsync(groupId As Integer, reference As Integer) As Task(Of Boolean)
            Return Task.FromResult(False)
        End Function
        Public Overrides Function DumpSplitGroupAsync(groupId As Integer, reference As Integer) As Task(Of Boolean)
            Return Task.FromResult(False)
        End Function
        Public Overrides Function DumpAllSplitGroupsAsync() As Task(Of Boolean)
            Return Task.FromResult(False)
        End Function
        Public Overrides Function CueSplitBreakAsync(breakDateUtc As Date, reference As Integer) As Task(Of Boolean)
            Return Task.FromResult(False)
        End Function
        Public Overrides Function PlaySplitBreakAsync(breakDateUtc As Date, reference As Integer) As Task(Of Boolean)
            Return Task.FromResult(False)
        End Function
        Public Overrides Function DumpSplitBreakAsync(breakDateUtc As Date, reference As Integer) As Task(Of Boolean)
            Return Task.FromResult(False)
        End Function
        Public Overrides Function DumpAllSplitBreaksAsync() As Task(Of Boolean)
            Return Task.FromResult(False)
        End Function
    End Class

End Namespace
