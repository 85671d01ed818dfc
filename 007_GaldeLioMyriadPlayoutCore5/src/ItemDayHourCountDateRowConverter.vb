' WPF value converter that returns True only when the bound value is an ItemDayHourCount whose
' ScheduledDate equals DateTime.MinValue.
Imports System.Globalization
Imports System.Windows.Data
Imports GaldeLio.MyriadDatabaseCore5

Public Class ItemDayHourCountDateRowConverter 
	Implements IValueConverter
		Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
            If TypeOf value Is ItemDayHourCount Then
                ' Any real date gives False.
                Return CType(value, ItemDayHourCount).ScheduledDate = DateTime.MinValue
            End If
            ' Null or any other type also yields False instead of throwing.
            Return False
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) _
		 As Object Implements IValueConverter.ConvertBack
            ' DoNothing leaves the source value unchanged, so this binding only works one way.
            Return Binding.DoNothing
		End Function
End Class
