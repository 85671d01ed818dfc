' Stand-in for GaldeLio.HardwareServiceCore5.Connection (hardware server client). The hardware
' server drives GPIO, relay and serial devices; it is a device host and is not rebuilt. This client
' answers from one in-memory server per port on this machine (StandInServer), which offers one GPIO
' device: lines 1-8 are inputs, lines 9-16 outputs. Any other address is not found.
Imports System.Net

Namespace GaldeLio.HardwareServiceCore5
    Public Class ServerSettings
        Public Property Address As String = "localhost"
        Public Property Port As Integer = 12542
        Public Property OpenTimeout As TimeSpan = TimeSpan.FromSeconds(20)
    End Class

    Public Class Connection
        Implements IDisposable

        Public Event Connected As EventHandler
        Public Event Disconnected As EventHandler
        Public Event Faulted As EventHandler
        Public Event DeviceUnavailable As EventHandler(Of HardwareServerEventArgs)
        Public Event OnServiceTerminating As EventHandler(Of HardwareServerEventArgs)
        ''' <summary>A subscribed line changed state.</summary>
        Public Event LineEvent As EventHandler(Of HardwareEvent)

        Private _StandInServer As StandInServer
        Private ReadOnly _Subscriptions As New List(Of ClientLineSubscription)

        Public ReadOnly Property ClientName As String
        Public ReadOnly Property Server As New ServerSettings
        Public ReadOnly Property ConnectionState As HardwareCommunicationState = HardwareCommunicationState.Unavailable

        Public Sub New(clientName As String)
            Me.ClientName = clientName
        End Sub

        Public Function Connect() As HardwareReturnCodeEnum
            If _StandInServer IsNot Nothing Then Return HardwareReturnCodeEnum.Success
            _ConnectionState = HardwareCommunicationState.Connecting
            If Not IsThisMachine(Server.Address) Then
                _ConnectionState = HardwareCommunicationState.Faulted
                RaiseEvent Faulted(Me, EventArgs.Empty)
                Return HardwareReturnCodeEnum.ServerNotFound
            End If
            _StandInServer = StandInServer.ForPort(Server.Port)
            AddHandler _StandInServer.LineChanged, AddressOf StandInServer_LineChanged
            _ConnectionState = HardwareCommunicationState.Connected
            RaiseEvent Connected(Me, EventArgs.Empty)
            Return HardwareReturnCodeEnum.Success
        End Function

        Public Sub Disconnect()
            If _StandInServer Is Nothing Then Return
            RemoveHandler _StandInServer.LineChanged, AddressOf StandInServer_LineChanged
            _StandInServer = Nothing
            SyncLock _Subscriptions
                _Subscriptions.Clear()
            End SyncLock
            _ConnectionState = HardwareCommunicationState.Closed
            RaiseEvent Disconnected(Me, EventArgs.Empty)
        End Sub

        Public Function GetVersion() As Version
            Return New Version(5, 9)
        End Function

        Public Function QueryHardware() As HardwareConfiguration
            If _StandInServer Is Nothing Then Return Nothing
            Return _StandInServer.Configuration
        End Function

        Public Function QueryHardware2() As HardwareConfiguration
            Return QueryHardware()
        End Function

        Public Function QueryHardware3() As HardwareConfiguration
            Return QueryHardware()
        End Function

        Public Function SubscribeLine(deviceReference As Integer, lineIndex As Short) As ClientLineSubscription
            If _StandInServer Is Nothing OrElse _StandInServer.FindLine(deviceReference, lineIndex) Is Nothing Then Return Nothing
            Dim subscription As New ClientLineSubscription With {.DeviceReference = deviceReference, .LineIndex = lineIndex}
            SyncLock _Subscriptions
                _Subscriptions.Add(subscription)
            End SyncLock
            Return subscription
        End Function

        Public Sub Unsubscribe(subscription As ClientLineSubscription)
            SyncLock _Subscriptions
                _Subscriptions.Remove(subscription)
            End SyncLock
        End Sub

        Public Function GetLineState(deviceReference As Integer, lineIndex As Short) As HardwareLineStateEnum
            If _StandInServer Is Nothing Then Return HardwareLineStateEnum.Off
            Return _StandInServer.GetLineState(deviceReference, lineIndex)
        End Function

        ''' <summary>Sets a line; a pulse sets it On for pulseDuration, then Off.</summary>
        Public Function SetLineState(deviceReference As Integer, lineIndex As Short, newState As HardwareLineStateEnum, pulseDuration As TimeSpan) As HardwareReturnCodeEnum
            If _StandInServer Is Nothing Then Return HardwareReturnCodeEnum.NotConnected
            Return _StandInServer.SetLineState(deviceReference, lineIndex, newState, pulseDuration)
        End Function

        Private Sub StandInServer_LineChanged(sender As Object, e As HardwareEvent)
            Dim subscribed As Boolean
            SyncLock _Subscriptions
                subscribed = _Subscriptions.Any(Function(s) s.DeviceReference = e.DeviceReference AndAlso s.LineIndex = e.LineIndex)
            End SyncLock
            If subscribed Then RaiseEvent LineEvent(Me, e)
        End Sub

        Private Shared Function IsThisMachine(address As String) As Boolean
            If String.IsNullOrWhiteSpace(address) OrElse address = "." Then Return True
            If String.Equals(address, "localhost", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(address, Environment.MachineName, StringComparison.OrdinalIgnoreCase) Then Return True
            Dim ip As IPAddress = Nothing
            Return IPAddress.TryParse(address, ip) AndAlso IPAddress.IsLoopback(ip)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Disconnect()
        End Sub
    End Class
End Namespace
