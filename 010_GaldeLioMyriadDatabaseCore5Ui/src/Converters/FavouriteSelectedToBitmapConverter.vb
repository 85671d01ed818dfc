Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

Namespace Global.GaldeLio.MyriadDatabaseCore5.Converters

    ''' <summary>
    ''' The mark a selected (playing) favourite button shows: a play triangle; Nothing for the others.
    ''' </summary>
    Public Class FavouriteSelectedToBitmapConverter : Implements IValueConverter

        ''' <summary>
        ''' The image is built once and shared by every converter instance and every button that
        ''' shows it.
        ''' </summary>
        Private Shared ReadOnly _PlayingImage As ImageSource = MakePlayingImage()

        Private Shared Function MakePlayingImage() As ImageSource
            ' The path makes a right-pointing triangle 10 wide and 12 tall. It runs from the
            ' top-left corner to the middle of the right edge (10,6), down to the bottom-left,
            ' then closes.
            Dim triangle As Geometry = Geometry.Parse("M 0,0 L 10,6 L 0,12 Z")
            Dim image As New DrawingImage(New GeometryDrawing(Brushes.White, New Pen(Brushes.Black, 1), triangle))
            ' Freezing makes the shared image read-only, so it can be used from any thread.
            image.Freeze()
            Return image
        End Function

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' This uses the background converter's test, so the mark appears exactly when the
            ' button is highlighted: for a Boolean True, or a favourite whose item is playing.
            Return If(FavouriteSelectedToBackgroundConverter.IsSelected(value), _PlayingImage, Nothing)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function

    End Class

End Namespace
