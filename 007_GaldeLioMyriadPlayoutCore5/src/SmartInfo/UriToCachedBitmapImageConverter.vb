Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media.Imaging

Namespace SmartInfo
''' <summary>
''' Turns an image's location (a file path or URI) into a BitmapImage read once and kept: the
''' file is read whole when converted, so it stays free, and later conversions of the same
''' location share the image. An empty location gives Nothing.
''' </summary>
Public Class UriToCachedBitmapImageConverter
    Implements IValueConverter

    Private Shared ReadOnly _Images As New Dictionary(Of String, BitmapImage)(StringComparer.OrdinalIgnoreCase)

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim location As String = If(TryCast(value, Uri)?.OriginalString, TryCast(value, String))
        If String.IsNullOrWhiteSpace(location) Then Return Nothing
        SyncLock _Images
            Dim image As BitmapImage = Nothing
            If _Images.TryGetValue(location, image) Then Return image
            image = New BitmapImage
            image.BeginInit()
            image.CacheOption = BitmapCacheOption.OnLoad
            image.UriSource = New Uri(location, UriKind.RelativeOrAbsolute)
            image.EndInit()
            If image.CanFreeze Then image.Freeze()
            _Images(location) = image
            Return image
        End SyncLock
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function

End Class
End Namespace
