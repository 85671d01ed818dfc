' WPF converter that passes a bound enum value through as MyriadItemTypes, returning Empty when
' that cast throws.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class MyriadItemTypeConverter
  Implements IValueConverter

  Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
    If TypeOf value Is System.Enum Then
      Try
        Return DirectCast(value, MyriadItemTypes)
      Catch ex As Exception
        Return MyriadItemTypes.Empty
      End Try
    End If
    ' Non-enum values, Nothing included, give UnsetValue, and ConvertBack throws, so bindings
    ' using this converter must be one-way.
    Return DependencyProperty.UnsetValue
  End Function

  Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    Throw New NotImplementedException()
  End Function
End Class
