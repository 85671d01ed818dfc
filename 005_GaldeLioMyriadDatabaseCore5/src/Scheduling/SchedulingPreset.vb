Namespace Scheduling

    ''' <summary>A named set of schedule log settings, kept as the station setting "SchedulingPreset.[name]".</summary>
    Public Class SchedulingPreset
        Public Property PresetName As String
        Public Property Settings As ScheduleLogSettings

        Public Overrides Function ToString() As String
            Return PresetName
        End Function
    End Class

End Namespace
