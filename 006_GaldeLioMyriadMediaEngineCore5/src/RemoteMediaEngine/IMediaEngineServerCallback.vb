' Declares the callback contract a client implements to receive engine-wide notifications over the
' duplex channel of the MediaEngineServer contract. Every operation is one-way, so the server
' sends without waiting and gets no result or fault back.
Option Strict On
Option Explicit On

Imports System.ServiceModel

Namespace RemoteMediaEngine

<ServiceContract(Name:="MediaEngineServerCallback", [Namespace]:="http://schemas.galdelio.com/MyriadMediaEngine/2015/10")>
Public Interface IMediaEngineServerCallback
    
    <OperationContract(IsOneWay:=True)>
    Sub ServerTerminating()

    <OperationContract(IsOneWay:=True)>
    Sub SettingsChanged(ByVal settings As MediaEngineSettings)

    <OperationContract(IsOneWay:=True)>
    Sub PlayLogsAvailable(ByVal logCount As Integer)

    <OperationContract(IsOneWay:=True)>
    Sub FallbackMediaListRunningChanged(ByVal isListRunning As Boolean)

End Interface

End Namespace
