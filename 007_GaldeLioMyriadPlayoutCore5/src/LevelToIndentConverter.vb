' Turns a nesting level bound from WPF into a left-only margin of 20 units per level; for example,
' level 2 gives Thickness(40, 0, 0, 0). It works one way only, since ConvertBack returns
' UnsetValue.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class LevelToIndentConverter :  Implements IValueConverter

    Const INDENT = 20

    Private Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Return New Thickness(CInt(value) * INDENT, 0, 0, 0)
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return DependencyProperty.UnsetValue
    End Function

End Class
