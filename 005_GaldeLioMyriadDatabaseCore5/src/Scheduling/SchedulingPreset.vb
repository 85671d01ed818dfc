Namespace Scheduling
    ''' <summary>
    ''' Named ScheduleLogView settings for a station, kept as the station setting
    ''' "SchedulingPreset.{Name}" (JSON); "(Default)" is loaded when the view starts.
    ''' </summary>
    Public Class SchedulingPreset
        Public Property Name As String
        Public Property Settings As ScheduleLogSettings

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class
End Namespace
