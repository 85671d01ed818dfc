Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadMediaEngineCore5.RemoteMediaEngine

Partial Public Class MediaEngineRemote

    ''' <summary>
    ''' Identifies the current connection to the remote engine: a new value each time a connect
    ''' succeeds, so an engine that mirrors these players can tell a new set from the old one.
    ''' </summary>
    Private _InstanceGuid As Guid
    Public Property InstanceGuid As Guid
        Get
            Return _InstanceGuid
        End Get
        Private Set(value As Guid)
            If Not _InstanceGuid.Equals(value) Then
                _InstanceGuid = value
                NotifyPropertyChanged("InstanceGuid")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Raised after a connect has filled RemoteMediaPlayers and MediaEngineSettings from the
    ''' remote engine.
    ''' </summary>
    Public Event MediaPlayersConfigurationUpdatedEvent(sender As MediaEngineRemote, e As EventArgs)

    ''' <summary>
    ''' Connects (see Connect) off the calling thread and reports the outcome as a connect result:
    ''' too many clients, a bad address, and any other failure each have their own value.
    ''' </summary>
    Public Async Function ConnectAsync(engineBaseAddress As String, silentMode As Boolean) As Task(Of ConnectResultEnum)
        Dim returnCode As IMediaEngineServer.ReturnCodeEnum = Await Task.Run(Function() Connect(engineBaseAddress, silentMode))
        Select Case returnCode
            Case IMediaEngineServer.ReturnCodeEnum.Ok
                If ConnectionState <> ConnectionStateEnum.Connected Then Return ConnectResultEnum.CouldNotConnectError
                InstanceGuid = Guid.NewGuid()
                RaiseEvent MediaPlayersConfigurationUpdatedEvent(Me, EventArgs.Empty)
                Return ConnectResultEnum.ok
            Case IMediaEngineServer.ReturnCodeEnum.TooManyClients
                Return ConnectResultEnum.tooManyInstancesOfThisModuleRunning
            Case IMediaEngineServer.ReturnCodeEnum.InvalidParameter
                Return ConnectResultEnum.EndpointsNotFound
            Case Else
                Return ConnectResultEnum.CouldNotConnectError
        End Select
    End Function

End Class
