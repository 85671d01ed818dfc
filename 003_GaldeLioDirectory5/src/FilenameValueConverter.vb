Option Strict On
Option Explicit On
Option Infer On

Imports System.Globalization
Imports System.IO
Imports System.Windows
Imports System.Windows.Data

Public Class FilenameValueConverter
    Implements IValueConverter
 
    Function Convert(ByVal value As Object, _
                     ByVal targetType As Type, _
                     ByVal parameter As Object, _
                     ByVal culture As CultureInfo) _
                 As Object Implements IValueConverter.Convert

        If TypeOf value Is String Then
            ' Return the filename from the given path.
            Return Path.GetFileNameWithoutExtension(CStr(value))
        Else
            ' Return DependencyProperty.UnsetValue;
            ' Don't return null, or you'll overwrite
            ' any default value provided in the XAML.
            Return DependencyProperty.UnsetValue
        End If
    End Function

    Function ConvertBack(ByVal value As Object, _
                         ByVal targetType As Type, _
                         ByVal parameter As Object, _
                         ByVal culture As CultureInfo) _
                  As Object Implements IValueConverter.ConvertBack

        Return DependencyProperty.UnsetValue
    End Function
End Class ' FilenameValueConverter
