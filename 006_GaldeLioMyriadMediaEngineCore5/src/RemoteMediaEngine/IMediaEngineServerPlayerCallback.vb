' Declares the callback contract a client implements to receive player events over the
' MediaEngineServerPlayer duplex channel. Every operation here is request/reply, unlike the engine
' callbacks, so each server call waits until the client's handler returns and can receive its
' fault.
Option Strict On
Option Explicit On

Imports System.ServiceModel

Namespace RemoteMediaEngine

''' <summary>
''' The known types let the serializer handle these event-argument types when they are passed
''' through a PlayerEventArgs parameter.
''' </summary>
<ServiceContract(Name:="MediaEngineServerPlayerCallback", [Namespace]:="http://schemas.galdelio.com/MyriadMediaEngine/2015/10")>
<ServiceKnownType(GetType(MediaPlayerState.PlayerEventArgs))>
<ServiceKnownType(GetType(MediaPlayerState.PlayerListItemChangedEventArgs))>
Public Interface IMediaEngineServerPlayerCallback

    <OperationContract(IsOneWay:=False)>
    Sub Action(ByVal e As MediaPlayerState.PlayerEventArgs)

    ''' <summary>
    ''' The server receives the client's Boolean answer, so it has to wait for the client to reply.
    ''' </summary>
    <OperationContract()>
    Function PreviewAction(ByVal e As MediaPlayerState.PlayerEventArgs) As Boolean

    <OperationContract(IsOneWay:=False)>
    Sub MediaItemChanged(ByVal mediaItem As MediaItem)

    <OperationContract(IsOneWay:=False)>
    Sub ItemCued(item As MediaPlayerLocal.ItemCuedEventClass)


    <OperationContract(IsOneWay:=False)>
    Sub PositionLevelsChanged(ByVal e As PositionLevelChangedEventArgs)

    <OperationContract(IsOneWay:=False)>
    Sub CurrentVolumeChanged(ByVal newVolume As Single)

    <OperationContract(IsOneWay:=False)>
    Sub DefaultVolumeChanged(ByVal newVolume As Single)

End Interface

End Namespace
