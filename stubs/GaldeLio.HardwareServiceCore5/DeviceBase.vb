' Stand-in for GaldeLio.HardwareServiceCore5.DeviceBase and DeviceIdentity (hardware server
' client): a device the hardware server offers, with its lines.
Namespace GaldeLio.HardwareServiceCore5
    Public Class DeviceIdentity
        Public Property LongName As String
        Public Property ShortName As String
    End Class

    Public Class DeviceBase
        Public Property DeviceReference As Integer
        Public Property Description As String
        Public Property Availability As Boolean = True
        Public Property Identity As New DeviceIdentity
        Public Property Lines As New List(Of Line)

        Public Overrides Function ToString() As String
            Return Description
        End Function
    End Class
End Namespace
