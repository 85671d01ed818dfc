' Stand-in for GaldeLio.HardwareServiceCore5.Line (hardware server client): one line of a device.
Namespace GaldeLio.HardwareServiceCore5
    Public Class Line
        ''' <summary>1-based index of the line on its device.</summary>
        Public Property LineIndex As Short
        Public Property LineType As HardwareLineTypeEnum
        Public Property Description As String

        ''' <summary>The text a line picker shows, e.g. "3: Fader 3 start".</summary>
        Public ReadOnly Property DisplayIndex As String
            Get
                Return $"{LineIndex}: {Description}"
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return DisplayIndex
        End Function
    End Class
End Namespace
