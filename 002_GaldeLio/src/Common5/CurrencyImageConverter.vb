Imports System.Windows
Imports System.Windows.Media.Imaging

Namespace Common5
    ''' <summary>
    ''' One-way converter from a currency enum value to a BitmapImage application resource.
    ''' </summary>
    Public Class CurrencyImageConverter : Implements System.Windows.Data.IValueConverter
        ''' <summary>
        ''' Converts a COIN value to an Image, IF you build PNG files with the right name and resource entry.
        ''' Expects one COIN value. Uses default zOom of 32.
        ''' </summary>
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            If TypeOf value Is [Enum] Then
                Try


                    'Allow for a default zoom
                    Dim ImageZoom As Integer = 32
                    ' A numeric parameter other than 16, 32 or 64 falls back to 32, so "48" gives
                    ' 32.
                    Dim ParsedZoom As Integer
                    If Not (parameter Is Nothing) AndAlso Int32.TryParse(parameter.ToString(), ParsedZoom) Then
                        ImageZoom = ParsedZoom
                        'Zoom is restricted to a set of values
                        Select Case ImageZoom
                            Case 16, 32, 64
                            Case Else
                                ImageZoom = 32
                        End Select
                    End If
                    'If imageZoom = 16 then show the 16 pixel bmp, etc.


                    'Set the image link, ImageZoom will be 16,32, or 64.
                    Dim CoinValue As CurrencyEnum = DirectCast(value, CurrencyEnum)
                    ' The resource key is the member name, the size, then "Image": a member named
                    ' Name at size 64 looks up Name64Image.
                    Dim zoomString As String = String.Format("{0}{1}Image", CoinValue.ToString, ToInvariantString(ImageZoom))
                    ' A missing key makes FindResource throw. The catch then returns UnsetValue,
                    ' so the binding uses its FallbackValue.
                    Return DirectCast(Application.Current.FindResource(zoomString), BitmapImage)

                Catch ex As Exception

                    'Set default to nothing
                    Return DependencyProperty.UnsetValue

                End Try
            Else
                ' Nothing and non-enum values get no image.
                Return DependencyProperty.UnsetValue
            End If
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function

    End Class
End Namespace
