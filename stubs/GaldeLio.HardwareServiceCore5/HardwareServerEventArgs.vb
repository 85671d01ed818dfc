' Stand-in for GaldeLio.HardwareServiceCore5.HardwareServerEventArgs (hardware server client).
Namespace GaldeLio.HardwareServiceCore5
    Public Class HardwareServerEventArgs
        Inherits EventArgs
        Public Property DeviceReference As Integer
        Public Property Message As String
    End Class
End Namespace
