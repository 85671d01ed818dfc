' Converts a bound path string to its file name without folder or extension, so
' "C:\Music\song.mp3" becomes "song". Anything that is not a string, and every conversion back,
' yields UnsetValue so the binding falls back to its default.
Imports System.Globalization
Imports System.IO
Imports System.Windows
Imports System.Windows.Data

Namespace SmoothStream5
Public Class FilenameValueConverter
  Implements IValueConverter

  Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
    Implements IValueConverter.Convert
    If TypeOf value Is String Then Return Path.GetFileNameWithoutExtension(DirectCast(value, String))
    Return DependencyProperty.UnsetValue
  End Function

  Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) _
    As Object Implements IValueConverter.ConvertBack
    Return DependencyProperty.UnsetValue
  End Function
End Class
End Namespace
