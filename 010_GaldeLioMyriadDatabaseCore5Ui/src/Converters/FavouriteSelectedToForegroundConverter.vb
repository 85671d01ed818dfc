Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media

Namespace Global.GaldeLio.MyriadDatabaseCore5.Converters

    ''' <summary>
    ''' A favourite button's text colour: white on a selected (playing) favourite's highlight, black
    ''' otherwise.
    ''' </summary>
    Public Class FavouriteSelectedToForegroundConverter : Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' This shares IsSelected with the background converter. White text therefore comes
            ' only with the DarkOrange highlight, and filled and empty buttons both get black.
            Return If(FavouriteSelectedToBackgroundConverter.IsSelected(value), Brushes.White, Brushes.Black)
        End Function

        ''' <summary>
        ''' Colours only flow to the view, so a two-way binding on this converter fails here.
        ''' </summary>
        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function

    End Class

End Namespace
