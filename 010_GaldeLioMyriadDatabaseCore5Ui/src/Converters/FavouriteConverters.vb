Imports System.Globalization
Imports System.IO
Imports GaldeLio.MyriadMediaEngineCore5

Namespace Global.GaldeLio.MyriadDatabaseCore5.Converters

''' <summary>
''' The favourite set views' converters: each shows one thing of a favourite's (FavouriteItemViewModel)
''' media item, one way only.
''' </summary>
Public MustInherit Class FavouriteConverterBase
    Implements IValueConverter

    Protected MustOverride Function ConvertMedia(item As MediaItem) As Object

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return ConvertMedia(TryCast(value, FavouriteItemViewModel)?.MediaItem)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class

''' <summary>The media item's background colour; transparent for an empty favourite.</summary>
Public Class FavouriteSelectedToBackgroundConverter
    Inherits FavouriteConverterBase
    Protected Overrides Function ConvertMedia(item As MediaItem) As Object
        Return If(item Is Nothing, Brushes.Transparent, New SolidColorBrush(item.EffectiveBackColor))
    End Function
End Class

''' <summary>The media item's text colour; the system text colour for an empty favourite.</summary>
Public Class FavouriteSelectedToForegroundConverter
    Inherits FavouriteConverterBase
    Protected Overrides Function ConvertMedia(item As MediaItem) As Object
        Return If(item Is Nothing, SystemColors.ControlTextBrush, New SolidColorBrush(item.EffectiveTextColor))
    End Function
End Class

''' <summary>The first of the media item's images that is on disk, or Nothing.</summary>
Public Class FavouriteSelectedToBitmapConverter
    Inherits FavouriteConverterBase
    Protected Overrides Function ConvertMedia(item As MediaItem) As Object
        Dim location = item?.ImageLocations?.Select(Function(i) i.Location).FirstOrDefault(Function(l) l > "" AndAlso File.Exists(l))
        Return If(location Is Nothing, Nothing, New BitmapImage(New Uri(location)))
    End Function
End Class

''' <summary>The media item's length as m:ss (h:mm:ss from an hour); empty for an empty favourite.</summary>
Public Class FavouriteItemToDurationStringConverter
    Inherits FavouriteConverterBase
    Protected Overrides Function ConvertMedia(item As MediaItem) As Object
        If item Is Nothing Then Return ""
        Return item.TotalLength.ToString(If(item.TotalLength.TotalHours >= 1, "h\:mm\:ss", "m\:ss"))
    End Function
End Class

''' <summary>The media item's title as it is displayed; empty for an empty favourite.</summary>
Public Class FavouriteItemToTitleStringConverter
    Inherits FavouriteConverterBase
    Protected Overrides Function ConvertMedia(item As MediaItem) As Object
        Return If(item?.SimpleTitle(True), "")
    End Function
End Class

End Namespace
