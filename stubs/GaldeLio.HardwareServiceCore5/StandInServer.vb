' Part of the GaldeLio.HardwareServiceCore5 stand-in: the in-memory hardware server that a
' Connection to this machine talks to. One GPIO device (reference 0): lines 1-8 are inputs, 9-16
' outputs. Line states are kept per server (one per port).
Imports System.Collections.Concurrent
Imports System.Threading.Tasks

Namespace GaldeLio.HardwareServiceCore5
    Friend Class StandInServer
        Private Shared ReadOnly _Servers As New ConcurrentDictionary(Of Integer, StandInServer)

        Public Event LineChanged As EventHandler(Of HardwareEvent)

        Public ReadOnly Property Configuration As New HardwareConfiguration
        Private ReadOnly _States As New ConcurrentDictionary(Of String, HardwareLineStateEnum)

        Public Shared Function ForPort(port As Integer) As StandInServer
            Return _Servers.GetOrAdd(port, Function(p) New StandInServer())
        End Function

        Private Sub New()
            Dim device As New DeviceBase With {.DeviceReference = 0, .Description = "Stand-in GPIO"}
            device.Identity.LongName = "Stand-in GPIO device"
            device.Identity.ShortName = "GPIO"
            For i As Short = 1 To 16
                device.Lines.Add(New Line With {.LineIndex = i,
                    .LineType = If(i <= 8, HardwareLineTypeEnum.Input, HardwareLineTypeEnum.Output),
                    .Description = If(i <= 8, $"Input {i}", $"Output {i - 8}")})
            Next
            Configuration.Devices.Add(device)
        End Sub

        Public Function FindLine(deviceReference As Integer, lineIndex As Short) As Line
            Dim device = Configuration.Devices.FirstOrDefault(Function(d) d.DeviceReference = deviceReference)
            Return device?.Lines.FirstOrDefault(Function(l) l.LineIndex = lineIndex)
        End Function

        Public Function GetLineState(deviceReference As Integer, lineIndex As Short) As HardwareLineStateEnum
            Dim state As HardwareLineStateEnum = HardwareLineStateEnum.Off
            _States.TryGetValue($"{deviceReference}:{lineIndex}", state)
            Return state
        End Function

        Public Function SetLineState(deviceReference As Integer, lineIndex As Short, newState As HardwareLineStateEnum, pulseDuration As TimeSpan) As HardwareReturnCodeEnum
            If Configuration.Devices.All(Function(d) d.DeviceReference <> deviceReference) Then Return HardwareReturnCodeEnum.DeviceUnavailable
            If FindLine(deviceReference, lineIndex) Is Nothing Then Return HardwareReturnCodeEnum.InvalidLine
            Select Case newState
                Case HardwareLineStateEnum.Pulse
                    Store(deviceReference, lineIndex, HardwareLineStateEnum.On)
                    Task.Delay(pulseDuration).ContinueWith(Sub(t) Store(deviceReference, lineIndex, HardwareLineStateEnum.Off))
                Case HardwareLineStateEnum.Start, HardwareLineStateEnum.SetState
                    ' A log event's start (or plain set) closes the line; its finish or pause opens it.
                    Store(deviceReference, lineIndex, HardwareLineStateEnum.On)
                Case HardwareLineStateEnum.Finish, HardwareLineStateEnum.Pause
                    Store(deviceReference, lineIndex, HardwareLineStateEnum.Off)
                Case Else
                    Store(deviceReference, lineIndex, newState)
            End Select
            Return HardwareReturnCodeEnum.Success
        End Function

        Private Sub Store(deviceReference As Integer, lineIndex As Short, state As HardwareLineStateEnum)
            _States($"{deviceReference}:{lineIndex}") = state
            RaiseEvent LineChanged(Me, New HardwareEvent With {.DeviceReference = deviceReference, .LineIndex = lineIndex, .State = state})
        End Sub
    End Class
End Namespace
