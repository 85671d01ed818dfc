Imports System.Globalization
Imports System.Windows.Data

Namespace Global.GaldeLio.MyriadDatabaseCore5.Converters

    ''' <summary>
    ''' A favourite's length as text: minutes and seconds ("3:25"), hours first from an hour up
    ''' ("1:02:05"); "" for an empty favourite or one without a length.
    ''' </summary>
    Public Class FavouriteItemToDurationStringConverter : Implements IValueConverter

        Public Shared Function FormatLength(length As TimeSpan) As String
            If length <= TimeSpan.Zero Then Return ""
            Return TrimmedTime(length, If(length.TotalHours >= 1, TrimTimeParts.HoursMinsSecs, TrimTimeParts.MinsSecs))
        End Function

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Dim item = TryCast(value, FavouriteItemViewModel)?.MediaItem
            If item Is Nothing OrElse Not item.HasLength Then Return ""
            Return FormatLength(item.TotalLength)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function

    End Class

End Namespace
