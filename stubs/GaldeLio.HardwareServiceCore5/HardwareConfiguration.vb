' Stand-in for GaldeLio.HardwareServiceCore5.HardwareConfiguration (hardware server client): the
' devices a hardware server answers a query with.
Namespace GaldeLio.HardwareServiceCore5
    Public Class HardwareConfiguration
        Public Property Devices As New List(Of DeviceBase)
    End Class
End Namespace
