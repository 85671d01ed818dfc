' Stand-in for GaldeLio.HardwareServiceCore5.HardwareLineStateEnum (hardware server client): the
' state of a hardware line. The names the callers use for the same state share its value.
Imports System.ComponentModel

Namespace GaldeLio.HardwareServiceCore5
    Public Enum HardwareLineStateEnum
        <Description("Off")> Off = 0
        Clear = Off
        Open = Off
        TurnOff = Off
        SetState = Off
        <Description("On")> [On] = 1
        [Set] = [On]
        Closed = [On]
        TurnOn = [On]
        Start = [On]
        <Description("Flash")> Flash = 2
        Finish = Flash
        <Description("Pulse")> Pulse = 3
        Pause = Pulse
        [Short] = Pulse
    End Enum
End Namespace
