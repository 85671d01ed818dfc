Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media
Imports GaldeLio.MyriadMediaEngineCore5

Namespace Global.GaldeLio.MyriadDatabaseCore5.Converters

    ''' <summary>
    ''' A favourite button's background from its FavouriteItemViewModel: a selected favourite (one
    ''' playing on its player) is highlighted, a filled one is plain, an empty one shows through.
    ''' </summary>
    Public Class FavouriteSelectedToBackgroundConverter : Implements IValueConverter

        Public Shared ReadOnly SelectedBrush As Brush = Brushes.DarkOrange
        Public Shared ReadOnly FilledBrush As Brush = Brushes.WhiteSmoke

        ''' <summary>True when the value is True, or a favourite whose item is playing on its player.</summary>
        Public Shared Function IsSelected(value As Object) As Boolean
            If TypeOf value Is Boolean Then Return CBool(value)
            Dim favourite = TryCast(value, FavouriteItemViewModel)
            Dim status = favourite?.MediaPlayer?.State?.Status
            Return favourite?.MediaId > 0 AndAlso status.HasValue AndAlso status.Value >= MediaPlayerState.StatusEnum.Playing
        End Function

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If IsSelected(value) Then Return SelectedBrush
            Dim favourite = TryCast(value, FavouriteItemViewModel)
            Return If(favourite?.MediaId > 0, FilledBrush, Brushes.Transparent)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function

    End Class

End Namespace
