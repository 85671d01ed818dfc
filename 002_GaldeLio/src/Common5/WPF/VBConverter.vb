Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Common5.WPF

    ''' <summary>
    ''' Visibility from a Boolean (and back): True shows, False collapses. The parameter "Invert"
    ''' turns it round; "Hidden" hides instead of collapsing (both may be given, e.g. "Invert,Hidden").
    ''' A non-Boolean value counts as True when it is not Nothing.
    ''' </summary>
    Public Class VBConverter : Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Dim options = If(parameter?.ToString(), "").ToLowerInvariant()
            Dim isTrue As Boolean = If(TypeOf value Is Boolean, CBool(value), value IsNot Nothing)
            If options.Contains("invert") Then isTrue = Not isTrue
            If isTrue Then Return Visibility.Visible
            Return If(options.Contains("hidden"), Visibility.Hidden, Visibility.Collapsed)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Dim options = If(parameter?.ToString(), "").ToLowerInvariant()
            Dim isVisible = TypeOf value Is Visibility AndAlso CType(value, Visibility) = Visibility.Visible
            Return If(options.Contains("invert"), Not isVisible, isVisible)
        End Function

    End Class

End Namespace
