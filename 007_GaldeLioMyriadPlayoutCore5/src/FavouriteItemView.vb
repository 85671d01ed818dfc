''' <summary>
''' One favourite as a button-like tile: it shows its view model (a FavouriteItemViewModel, drawn
''' by that type's data template) and reports mouse clicks to the view holding it
''' </summary>
Public Class FavouriteItemView
    Inherits ContentControl

    Public Shared ReadOnly ViewModelProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(ViewModel), GetType(FavouriteItemViewModel), GetType(FavouriteItemView), New PropertyMetadata(Nothing, AddressOf OnViewModelChanged))
    Public Shared ReadOnly StationIdProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(StationId), GetType(Integer), GetType(FavouriteItemView), New PropertyMetadata(0))
    Public Shared ReadOnly AttributesStationIdProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(AttributesStationId), GetType(Integer), GetType(FavouriteItemView), New PropertyMetadata(0))
    Public Shared ReadOnly ShowTitleProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(ShowTitle), GetType(Boolean), GetType(FavouriteItemView), New PropertyMetadata(True))
    Public Shared ReadOnly ShowItemTypeColorsProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(ShowItemTypeColors), GetType(Boolean), GetType(FavouriteItemView), New PropertyMetadata(True))

    Public Property ViewModel As FavouriteItemViewModel
        Get
            Return CType(GetValue(ViewModelProperty), FavouriteItemViewModel)
        End Get
        Set(value As FavouriteItemViewModel)
            SetValue(ViewModelProperty, value)
        End Set
    End Property

    Public Property StationId As Integer
        Get
            Return CInt(GetValue(StationIdProperty))
        End Get
        Set(value As Integer)
            SetValue(StationIdProperty, value)
        End Set
    End Property

    Public Property AttributesStationId As Integer
        Get
            Return CInt(GetValue(AttributesStationIdProperty))
        End Get
        Set(value As Integer)
            SetValue(AttributesStationIdProperty, value)
        End Set
    End Property

    Public Property ShowTitle As Boolean
        Get
            Return CBool(GetValue(ShowTitleProperty))
        End Get
        Set(value As Boolean)
            SetValue(ShowTitleProperty, value)
        End Set
    End Property

    Public Property ShowItemTypeColors As Boolean
        Get
            Return CBool(GetValue(ShowItemTypeColorsProperty))
        End Get
        Set(value As Boolean)
            SetValue(ShowItemTypeColorsProperty, value)
        End Set
    End Property

    Private Shared Sub OnViewModelChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        DirectCast(d, FavouriteItemView).Content = e.NewValue
    End Sub
End Class
