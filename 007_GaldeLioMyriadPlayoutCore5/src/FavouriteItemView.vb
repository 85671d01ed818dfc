''' <summary>
''' One favourite as a button-like tile: it shows its view model (a FavouriteItemViewModel) as the
''' item's title on the item's colours, and reports mouse clicks to the view holding it
''' </summary>
Public Class FavouriteItemView
    Inherits ContentControl

    ''' <summary>
    ''' Changing the view model puts it into Content, so the face template binds to it, and passes
    ''' the current ShowItemTypeColors on to it.
    ''' </summary>
    Public Shared ReadOnly ViewModelProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(ViewModel), GetType(FavouriteItemViewModel), GetType(FavouriteItemView), New PropertyMetadata(Nothing, AddressOf OnViewModelChanged))
    Public Shared ReadOnly StationIdProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(StationId), GetType(Integer), GetType(FavouriteItemView), New PropertyMetadata(0))
    Public Shared ReadOnly AttributesStationIdProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(AttributesStationId), GetType(Integer), GetType(FavouriteItemView), New PropertyMetadata(0))
    ''' <summary>
    ''' Defaults to True. The face's TextBlock finds this through a RelativeSource lookup for the
    ''' enclosing FavouriteItemView, so False collapses only the title and the background colour
    ''' still shows.
    ''' </summary>
    Public Shared ReadOnly ShowTitleProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(ShowTitle), GetType(Boolean), GetType(FavouriteItemView), New PropertyMetadata(True))
    ''' <summary>
    ''' Defaults to True. It is copied into the view model's UseItemTypeColors both when it changes
    ''' and when a new view model arrives, so the two properties can be set in either order.
    ''' </summary>
    Public Shared ReadOnly ShowItemTypeColorsProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(ShowItemTypeColors), GetType(Boolean), GetType(FavouriteItemView), New PropertyMetadata(True, AddressOf OnShowItemTypeColorsChanged))

    ''' <summary>
    ''' The tile's face, its own so that a data template for the view model around it (the quick
    ''' play's, which makes these tiles) is not used again inside it
    ''' </summary>
    Private Shared ReadOnly FaceTemplate As DataTemplate = CType(Markup.XamlReader.Parse(
        "<DataTemplate xmlns='http://schemas.microsoft.com/winfx/2006/xaml/presentation' xmlns:l='clr-namespace:GaldeLio.MyriadPlayoutCore5;assembly=GaldeLio.MyriadPlayoutCore5'>" &
        "<Border><Border.Background><SolidColorBrush Color='{Binding BackColor}'/></Border.Background>" &
        "<TextBlock Text='{Binding ItemTitle}' TextWrapping='Wrap' TextTrimming='CharacterEllipsis' TextAlignment='Center' VerticalAlignment='Center'>" &
        "<TextBlock.Foreground><SolidColorBrush Color='{Binding TextColor}'/></TextBlock.Foreground>" &
        "<TextBlock.Visibility><Binding Path='ShowTitle' RelativeSource='{RelativeSource AncestorType=l:FavouriteItemView}'><Binding.Converter><BooleanToVisibilityConverter/></Binding.Converter></Binding></TextBlock.Visibility>" &
        "</TextBlock></Border></DataTemplate>"), DataTemplate)

    ''' <summary>
    ''' All instances share the one parsed template. Setting it here as a local value means a
    ''' ContentTemplate from a style does not replace it.
    ''' </summary>
    Public Sub New()
        ContentTemplate = FaceTemplate
    End Sub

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

    ''' <summary>
    ''' Content follows e.NewValue, so clearing the view model leaves the tile empty. A newly
    ''' assigned view model takes the view's current setting, which is True unless the view was set
    ''' otherwise.
    ''' </summary>
    Private Shared Sub OnViewModelChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim view = DirectCast(d, FavouriteItemView)
        view.Content = e.NewValue
        If view.ViewModel IsNot Nothing Then view.ViewModel.UseItemTypeColors = view.ShowItemTypeColors
    End Sub

    ''' <summary>
    ''' Only the view model held now is updated; one that was replaced keeps the last value it was
    ''' given. Here CBool(e.NewValue) is the same as ShowItemTypeColors.
    ''' </summary>
    Private Shared Sub OnShowItemTypeColorsChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim view = DirectCast(d, FavouriteItemView)
        If view.ViewModel IsNot Nothing Then view.ViewModel.UseItemTypeColors = CBool(e.NewValue)
    End Sub
End Class
