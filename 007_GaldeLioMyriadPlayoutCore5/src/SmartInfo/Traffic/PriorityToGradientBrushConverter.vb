' Supplies gradient brushes for traffic incident priorities in WPF bindings, using the same
' colours as the solid-brush converter. The four brushes are built on the first Convert call and
' kept in a Shared dictionary, so every instance and every bound element receives the same brush
' objects. Convert checks and parses the value by enum name like its siblings, then looks the
' brush up. Information returns Nothing, and any other name, an undefined value or null returns
' DependencyProperty.UnsetValue.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows

Namespace SmartInfo.Traffic
Public Class PriorityToGradientBrushConverter
    Implements IValueConverter

    ''' <summary>
    ''' Shared cache filled by CreateBrushes, holding only Essential, Urgent, Important and Routine,
    ''' so indexing it with any other priority would throw KeyNotFoundException.
    ''' </summary>
    Private Shared Brushes As Dictionary(Of TrafficIncident.PriorityEnum, Windows.Media.Brush)
    ''' <summary>
    ''' Each brush runs from the base colour to a lighter tint. For example, Essential goes from
    ''' pure red (255,0,0) to (255,63,63), and Routine from LightGray (211,211,211) to
    ''' (223,223,223).
    ''' </summary>
    Private Shared Sub CreateBrushes()
        Brushes = New Dictionary(Of TrafficIncident.PriorityEnum, System.Windows.Media.Brush)
        For Each priority In {TrafficIncident.PriorityEnum.Essential, TrafficIncident.PriorityEnum.Urgent, TrafficIncident.PriorityEnum.Important, TrafficIncident.PriorityEnum.Routine}
            Dim startColor, endColor As Windows.Media.Color
            Select Case priority
                Case TrafficIncident.PriorityEnum.Essential
                    startColor = Windows.Media.Colors.Red
                    endColor = Windows.Media.Color.FromArgb(255, 255, 63, 63)
                    Exit Select
                Case TrafficIncident.PriorityEnum.Urgent
                    startColor = Windows.Media.Colors.Orange
                    endColor = Windows.Media.Color.FromArgb(255, 255, 175, 0)
                    Exit Select
                Case TrafficIncident.PriorityEnum.Important
                    startColor = Windows.Media.Colors.Yellow
                    endColor = Windows.Media.Color.FromArgb(255, 255, 255, 63)
                    Exit Select
                Case TrafficIncident.PriorityEnum.Routine
                    startColor = Windows.Media.Colors.LightGray
                    endColor = Windows.Media.Color.FromArgb(255, 223, 223, 223)
                    Exit Select
            End Select
            ' The axis starts at the horizontal centre, so with the default Pad spread the left
            ' half is the solid start colour and the blend covers only the right half.
            Dim gradientBrush As New Windows.Media.LinearGradientBrush() With {.StartPoint = New Point(0.5, 0.5), .EndPoint = New Point(1, 0.5)}
            gradientBrush.GradientStops.Add(New Windows.Media.GradientStop(startColor, 0.0))
            gradientBrush.GradientStops.Add(New Windows.Media.GradientStop(endColor, 1.0))
            ' Add throws on a duplicate key, so each priority must appear once in the list above,
            ' and this must run only while Brushes is Nothing.
            Brushes.Add(priority, gradientBrush)
        Next
    End Sub

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If value Is Nothing Then
            Return DependencyProperty.UnsetValue
        End If

        If Not [Enum].IsDefined(value.GetType, value) Then
            Return DependencyProperty.UnsetValue
        End If

        Dim enumValue As Object = [Enum].Parse(value.GetType, value.ToString)

        Dim result As Object
        Dim priority As TrafficIncident.PriorityEnum = TrafficIncident.PriorityEnum.Other

        ' The brushes are built once, on the first conversion, and reused by every later call and
        ' every instance.
        If Brushes Is Nothing Then
            CreateBrushes()
        End If

        If [Enum].TryParse(enumValue.ToString, priority) Then
            Select Case priority
                Case TrafficIncident.PriorityEnum.Essential
                    ' The Select routes only to keys that CreateBrushes adds, so a new case here
                    ' needs a matching entry there.
                    result = Brushes(TrafficIncident.PriorityEnum.Essential)
                    Exit Select
                Case TrafficIncident.PriorityEnum.Urgent
                    result = Brushes(TrafficIncident.PriorityEnum.Urgent)
                    Exit Select
                Case TrafficIncident.PriorityEnum.Important
                    result = Brushes(TrafficIncident.PriorityEnum.Important)
                    Exit Select
                Case TrafficIncident.PriorityEnum.Routine
                    result = Brushes(TrafficIncident.PriorityEnum.Routine)
                    Exit Select
                Case TrafficIncident.PriorityEnum.Information
                    result = Nothing
                    Exit Select
                Case Else
                    result = DependencyProperty.UnsetValue
                    Exit Select
            End Select
        Else
            result = DependencyProperty.UnsetValue
        End If

        Return result
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return DependencyProperty.UnsetValue
    End Function

End Class
End Namespace
