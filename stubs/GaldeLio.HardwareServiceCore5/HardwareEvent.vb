' Stand-in for GaldeLio.HardwareServiceCore5.HardwareEvent (hardware server client): a line of a
' device changed state.
Namespace GaldeLio.HardwareServiceCore5
    Public Class HardwareEvent
        Inherits EventArgs
        Public Property DeviceReference As Integer
        Public Property LineIndex As Short
        Public Property State As HardwareLineStateEnum
    End Class
End Namespace
