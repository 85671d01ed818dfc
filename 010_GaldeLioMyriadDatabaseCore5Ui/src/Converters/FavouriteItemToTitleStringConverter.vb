Imports System.Globalization
Imports System.Windows.Data

Namespace Global.GaldeLio.MyriadDatabaseCore5.Converters

    ''' <summary>
    ''' A favourite button's caption: its item's title, or its number for an empty button ("12").
    ''' </summary>
    Public Class FavouriteItemToTitleStringConverter : Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' Anything that is not a FavouriteItemViewModel, including Nothing, gets an empty
            ' caption.
            Dim favourite = TryCast(value, FavouriteItemViewModel)
            If favourite Is Nothing Then Return ""
            ' A MediaId above zero marks a filled button, which shows its item's title. An id of
            ' zero or less falls through to the button's number: FavouriteIndex 12 gives "12".
            If favourite.MediaId > 0 Then Return favourite.ItemTitle
            ' The number is formatted with the binding's culture.
            Return favourite.FavouriteIndex.ToString(culture)
        End Function

        ''' <summary>
        ''' Captions only flow one way, so a two-way binding on this converter fails here.
        ''' </summary>
        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function

    End Class

End Namespace
