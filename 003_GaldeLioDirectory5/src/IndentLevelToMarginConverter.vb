' Converts a BrComboBoxItem's IndentLevel into a WPF left margin of 15 units per level, so a
' level-2 item is pushed 30 units right.
Imports System.Windows
Imports System.Windows.Data

Public Class IndentLevelToMarginConverter
    Implements IValueConverter

    Const MarginLevel As Integer = 15

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim item = TryCast(value, BrComboBoxItem)
        ' Any value that is not a BrComboBoxItem, including Nothing, gets a zero margin on all
        ' sides.
        If item Is Nothing Then Return New Thickness(0)
        Return New Thickness(item.IndentLevel * MarginLevel, 0, 0, 0)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Returns Nothing, so no value goes back to the source.
        Return Nothing
    End Function
End Class
