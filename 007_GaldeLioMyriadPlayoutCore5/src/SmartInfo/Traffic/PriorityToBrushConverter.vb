' Turns a traffic incident priority into a solid WPF brush for one-way bindings, choosing red,
' orange, yellow or light gray by severity. The bound value is matched to PriorityEnum by its
' member name. Information gives Nothing (no brush), while Other, unknown names and null give
' DependencyProperty.UnsetValue so the binding uses its fallback.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows

Namespace SmartInfo.Traffic
Public Class PriorityToBrushConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If value Is Nothing Then
            Return DependencyProperty.UnsetValue
        End If

        ' A value outside its own enum, such as an integer cast to 99, stops here.
        If Not [Enum].IsDefined(value.GetType, value) Then
            Return DependencyProperty.UnsetValue
        End If

        Dim enumValue As Object = [Enum].Parse(value.GetType, value.ToString)

        Dim result As Object
        Dim priority As TrafficIncident.PriorityEnum = TrafficIncident.PriorityEnum.Other
        ' Parsing by name means Other succeeds here but then reaches Case Else.
        If [Enum].TryParse(enumValue.ToString, priority) Then
            Select Case priority
                Case TrafficIncident.PriorityEnum.Essential
                    result = Windows.Media.Brushes.Red
                    Exit Select
                Case TrafficIncident.PriorityEnum.Urgent
                    result = Windows.Media.Brushes.Orange
                    Exit Select
                Case TrafficIncident.PriorityEnum.Important
                    result = Windows.Media.Brushes.Yellow
                    Exit Select
                Case TrafficIncident.PriorityEnum.Routine
                    result = Windows.Media.Brushes.LightGray
                    Exit Select
                Case TrafficIncident.PriorityEnum.Information
                    ' Nothing, unlike UnsetValue, is applied as a null brush instead of triggering
                    ' the binding's fallback.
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
        ' A brush cannot be mapped back to a priority, so nothing is written to the source.
        Return DependencyProperty.UnsetValue
    End Function

End Class
End Namespace
