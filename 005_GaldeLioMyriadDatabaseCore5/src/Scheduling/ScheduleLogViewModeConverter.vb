Imports System.Globalization
Imports System.Windows.Data
Imports GaldeLio.Common5

Namespace Scheduling
    ''' <summary>
    ''' Shows a schedule log view mode (any enum) as its Description caption, e.g. "Schedule
    ''' Adverts Only", and turns a caption back into the mode.
    ''' </summary>
    Public Class ScheduleLogViewModeConverter
        Implements IValueConverter

        Public Shared ReadOnly Property Instance As New ScheduleLogViewModeConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Dim mode = TryCast(value, [Enum])
            Return If(mode Is Nothing, If(value?.ToString, ""), EnumFunctions.GetEnumDescription(mode))
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            If targetType Is Nothing OrElse Not targetType.IsEnum Then Return Binding.DoNothing
            For Each mode As [Enum] In [Enum].GetValues(targetType)
                If EnumFunctions.GetEnumDescription(mode) = CStr(value) Then Return mode
            Next
            Return Binding.DoNothing
        End Function
    End Class
End Namespace
