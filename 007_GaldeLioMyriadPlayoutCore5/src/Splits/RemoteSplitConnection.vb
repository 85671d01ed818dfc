Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadCore5.Splits
Imports GaldeLio.MyriadDatabaseCore5
Imports Microsoft.AspNet.SignalR.Client

Namespace Splits

    ''' <summary>
    ''' The SignalR link to the split hub of another playout computer (a remote split player, or
    ''' the remote master this computer plays splits for). The other computer's playout host serves
    ''' the hub; it is not part of this library.
    ''' </summary>
    Public Class RemoteSplitConnection
        Implements IDisposable

        ''' <summary>
        ''' The hub name passed to CreateHubProxy; it must match the hub name the other computer's
        ''' playout host serves, or every invoke through the proxy fails.
        ''' </summary>
        Public Const HubName As String = "SplitsHub"

        ''' <summary>
        ''' Created once in the constructor and owned by this instance: Disconnect only stops it,
        ''' and Dispose releases it.
        ''' </summary>
        Private ReadOnly _HubConnection As HubConnection
        ''' <summary>
        ''' Built once in the constructor and shares _HubConnection, so its calls work only while
        ''' that connection is started.
        ''' </summary>
        Public ReadOnly Property Proxy As RemoteSplitProxy

        Public Sub New(address As String, port As Integer)
            _HubConnection = New HubConnection($"http://{address}:{port}/")
            Proxy = New RemoteSplitProxy(_HubConnection.CreateHubProxy(HubName))
        End Sub

        Public ReadOnly Property IsConnected As Boolean
            Get
                ' Only the Connected state counts, so Connecting, Reconnecting and Disconnected
                ' all read as False.
                Return _HubConnection.State = ConnectionState.Connected
            End Get
        End Property

        ''' <summary>
        ''' A failed Start does not throw: it is logged with the URL and reported as False, and
        ''' nothing retries, so the caller decides whether to try again.
        ''' </summary>
        Public Async Function ConnectAsync() As Task(Of Boolean)
            Try
                Await _HubConnection.Start()
                Return True
            Catch ex As Exception
                ___BRDebug.Append($"RemoteSplitConnection: connecting to {_HubConnection.Url}: {ex.Message}", DebugMode.Normal, DebugIndent.None)
                Return False
            End Try
        End Function

        Public Sub Disconnect()
            _HubConnection.Stop()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _HubConnection.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' The split hub's methods, each answering whether it was done
    ''' </summary>
    Public Class RemoteSplitProxy
        Private ReadOnly _Hub As IHubProxy

        Public Sub New(hub As IHubProxy)
            _Hub = hub
        End Sub

        ''' <summary>
        ''' Both a Nothing reply and any exception (hub error, transport failure, connection not
        ''' started) become False after logging, so a caller cannot tell a refusal from a failure.
        ''' </summary>
        Private Async Function InvokeAsync(method As String, ParamArray args() As Object) As Task(Of Boolean)
            Try
                Dim result As BooleanResult = Await _Hub.Invoke(Of BooleanResult)(method, args)
                Return result IsNot Nothing AndAlso result.Result
            Catch ex As Exception
                ___BRDebug.Append($"RemoteSplitProxy.{method}: {ex.Message}", DebugMode.Normal, DebugIndent.None)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Unlike the Boolean actions this skips InvokeAsync, so exceptions reach the awaiting
        ''' caller and a Nothing reply passes straight through.
        ''' </summary>
        Public Function ReadSplitBreakLengths(breakDates As List(Of Date)) As Task(Of List(Of SplitBreak))
            Return _Hub.Invoke(Of List(Of SplitBreak))("ReadSplitBreakLengths", breakDates)
        End Function

        ''' <summary>
        ''' Also bypasses InvokeAsync: the hub's BooleanResult, or its exception, goes back
        ''' unchanged.
        ''' </summary>
        Public Function GetNumberSplits() As Task(Of BooleanResult)
            Return _Hub.Invoke(Of BooleanResult)("GetNumberSplits")
        End Function

        ''' <summary>
        ''' Arguments are sent by position, so their order must match the hub method's parameters.
        ''' </summary>
        Public Function CueSplitGroup(groupId As Integer, reference As Integer) As Task(Of Boolean)
            Return InvokeAsync("CueSplitGroup", groupId, reference)
        End Function
        Public Function PlaySplitGroup(groupId As Integer, reference As Integer) As Task(Of Boolean)
            Return InvokeAsync("PlaySplitGroup", groupId, reference)
        End Function
        Public Function DumpSplitGroup(groupId As Integer, reference As Integer) As Task(Of Boolean)
            Return InvokeAsync("DumpSplitGroup", groupId, reference)
        End Function
        Public Function DumpAllSplitGroups() As Task(Of Boolean)
            Return InvokeAsync("DumpAllSplitGroups")
        End Function
        Public Function CueSplitBreak(breakDateUtc As Date, reference As Integer) As Task(Of Boolean)
            Return InvokeAsync("CueSplitBreak", breakDateUtc, reference)
        End Function
        Public Function PlaySplitBreak(breakDateUtc As Date, reference As Integer) As Task(Of Boolean)
            Return InvokeAsync("PlaySplitBreak", breakDateUtc, reference)
        End Function
        Public Function DumpSplitBreak(breakDateUtc As Date, reference As Integer) As Task(Of Boolean)
            Return InvokeAsync("DumpSplitBreak", breakDateUtc, reference)
        End Function
        Public Function DumpAllSplitBreaks() As Task(Of Boolean)
            Return InvokeAsync("DumpAllSplitBreaks")
        End Function
        ''' <summary>
        ''' The object is handed to SignalR as it is and serialized by it; its type is not checked
        ''' here.
        ''' </summary>
        Public Function SetCurrentShowInformation(info As Object) As Task(Of Boolean)
            Return InvokeAsync("SetCurrentShowInformation", info)
        End Function
        Public Function SetCurrentAndNextLogItems(items As LogItems) As Task(Of Boolean)
            Return InvokeAsync("SetCurrentAndNextLogItems", items)
        End Function
    End Class

End Namespace
