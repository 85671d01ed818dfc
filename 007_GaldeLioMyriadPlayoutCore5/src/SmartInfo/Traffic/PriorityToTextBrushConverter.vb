' Picks the text colour to draw over a priority-coloured background in WPF bindings. Essential,
' which the sibling converters paint red, gets white, and every other priority name gets black.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows

Namespace SmartInfo.Traffic
Public Class PriorityToTextBrushConverter
    Implements IValueConverter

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
        ' Unlike the background converters, Other and Information also reach the Black branch
        ' here. Only null, undefined values and names outside PriorityEnum yield UnsetValue.
        If [Enum].TryParse(enumValue.ToString, priority) Then
            If priority = TrafficIncident.PriorityEnum.Essential Then
                result = Windows.Media.Brushes.White
            Else
                result = Windows.Media.Brushes.Black
            End If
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
