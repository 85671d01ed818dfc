' Stand-in for GaldeLio.HardwareServiceCore5.ClientLineSubscription (hardware server client): a
' client's request to be told when one line of a device changes.
Namespace GaldeLio.HardwareServiceCore5
    Public Class ClientLineSubscription
        Public Property DeviceReference As Integer
        Public Property LineIndex As Short
    End Class
End Namespace
