' Turns a bound collection of ArtistInfo into display text for a WPF binding, passing the
' formatting to MediaItem.GetArtistNames.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class ArtistsToStringConverter
  Implements IValueConverter

  Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

    If TypeOf value Is ObservableCollection(Of ArtistInfo) Then
      Return MediaItem.GetArtistNames(CType(value, ObservableCollection(Of ArtistInfo)))
    End If
    ' Any other value, Nothing included, yields UnsetValue, so WPF falls back to the binding's
    ' FallbackValue or the property default.
    Return DependencyProperty.UnsetValue

  End Function

  Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

    Throw New NotImplementedException()

  End Function
End Class
