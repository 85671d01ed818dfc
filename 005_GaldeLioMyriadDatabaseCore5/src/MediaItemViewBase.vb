Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' Base for the media item views. It holds the display settings that the derived XAML binds to and
''' passes the colour flags on to the ViewModel.
''' </summary>
Public Class MediaItemViewBase
    Inherits UserControl
    Implements INotifyPropertyChanged

#Region "Event declarations"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#End Region

#Region "Public Dependency Properties"


    ''' <summary>
    ''' Gets or sets the item view model 
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly ViewModelProperty As DependencyProperty = DependencyProperty.Register(
    "ViewModel",
    GetType(MediaItemViewModel),
    GetType(MediaItemViewBase),
    New PropertyMetadata(Nothing, AddressOf ViewModelPropertyChanged))

    ''' <summary>
    ''' Gets or sets the item view model 
    ''' </summary>
    ''' <returns></returns>
    Public Property ViewModel As MediaItemViewModel
        Get
            ' GetValue returns Object, so this relies on an implicit conversion to
            ' MediaItemViewModel. The default is Nothing.
            Return GetValue(ViewModelProperty)
        End Get
        Set(ByVal value As MediaItemViewModel)
            SetValue(ViewModelProperty, value)
        End Set
    End Property

    ''' <summary>
    '''Currency symbol dependency property for the ViewModel
    ''' </summary>
    Public Shared ReadOnly CurrencySymbolProperty As DependencyProperty = DependencyProperty.Register(
        "CurrencySymbol",
        GetType(CurrencyEnum),
        GetType(MediaItemViewBase),
        New PropertyMetadata(CurrencyEnum.Dollar))

    ''' <summary>
    ''' Gets or sets the currency symbol being displayed 
    ''' </summary>
    ''' <returns></returns>
    Public Property CurrencySymbol As CurrencyEnum
        Get
            ' Defaults to CurrencyEnum.Dollar when no value has been set.
            Return GetValue(CurrencySymbolProperty)
        End Get
        Set(ByVal value As CurrencyEnum)
            ' SetValue is skipped when the value is unchanged, so assigning the value that is
            ' already in effect does not create a local value. Bindings and styles call SetValue
            ' directly and never pass through this check.
            If Not CurrencySymbol.Equals(value) Then
                SetValue(CurrencySymbolProperty, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Shows or hides an item's selection
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly ShowSelectionProperty As DependencyProperty = DependencyProperty.Register(
        "ShowSelection",
        GetType(Boolean),
        GetType(MediaItemViewBase),
        New PropertyMetadata(True))

    ''' <summary>
    ''' Shows or hides an item's selection
    ''' </summary>
    ''' <returns></returns>
    Public Property ShowSelection As Boolean
        Get
            ' Defaults to True, so selection is shown unless a caller turns it off.
            Return GetValue(ShowSelectionProperty)
        End Get
        Set(value As Boolean)
            SetValue(ShowSelectionProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Shows either category colors
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly UseCategoryColorsProperty As DependencyProperty = DependencyProperty.Register(
        "UseCategoryColors",
        GetType(Boolean),
        GetType(MediaItemViewBase),
        New PropertyMetadata(True, AddressOf UseColorsPropertyChanged))

    ''' <summary>
    ''' Shows either category colors
    ''' </summary>
    ''' <returns></returns>
    Public Property UseCategoryColors As Boolean
        Get
            Return GetValue(UseCategoryColorsProperty)
        End Get
        Set(value As Boolean)
            SetValue(UseCategoryColorsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Shows or hides the item type background color when the item type changes
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly UseItemTypeColorsProperty As DependencyProperty = DependencyProperty.Register(
        "UseItemTypeColors",
        GetType(Boolean),
        GetType(MediaItemViewBase),
        New PropertyMetadata(True, AddressOf UseColorsPropertyChanged))

    ''' <summary>
    ''' Shows or hides the item type background color when the item type changes
    ''' </summary>
    ''' <returns></returns>
    Public Property UseItemTypeColors As Boolean
        Get
            Return GetValue(UseItemTypeColorsProperty)
        End Get
        Set(value As Boolean)
            SetValue(UseItemTypeColorsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Shared change callback for UseCategoryColors and UseItemTypeColors. It copies the new value
    ''' into the current ViewModel. If ViewModel is Nothing, the change is dropped here; the flags
    ''' are pushed to a ViewModel when it is assigned later.
    ''' </summary>
    Private Shared Sub UseColorsPropertyChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim senderAsView As MediaItemViewBase = TryCast(sender, MediaItemViewBase)
        'Are we responsible for this event?
        If ((Not senderAsView Is Nothing AndAlso (Not senderAsView.ViewModel Is Nothing))) Then
            ' Compares by reference against the registered properties, which tells the callback
            ' which flag changed.
            If e.Property Is UseItemTypeColorsProperty Then
                ' e.NewValue is Object and is converted to Boolean on assignment.
                senderAsView.ViewModel.UseItemTypeColors = e.NewValue
            ElseIf e.Property Is UseCategoryColorsProperty Then
                senderAsView.ViewModel.UseCategoryColors = e.NewValue
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies the current colour flags into a newly assigned ViewModel.
    ''' </summary>
    Private Shared Sub ViewModelPropertyChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim senderAsView As MediaItemViewBase = TryCast(sender, MediaItemViewBase)
        Dim newViewModel As MediaItemViewModel = TryCast(e.NewValue, MediaItemViewModel)
        If senderAsView IsNot Nothing AndAlso newViewModel IsNot Nothing Then
            newViewModel.UseItemTypeColors = senderAsView.UseItemTypeColors
            newViewModel.UseCategoryColors = senderAsView.UseCategoryColors
        End If
    End Sub

    ''' <summary>
    ''' Indicates that the default view with a flatter appearance should be used by default
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly UseFlatterAppearanceProperty As DependencyProperty = DependencyProperty.Register(
        "UseFlatterAppearance",
        GetType(Boolean),
        GetType(MediaItemViewBase),
        New PropertyMetadata(True))

    ''' <summary>
    ''' Indicates that the default view with a flatter appearance should be used by default
    ''' </summary>
    ''' <returns></returns>
    Public Property UseFlatterAppearance As Boolean
        Get
            ' Defaults to True.
            Return GetValue(UseFlatterAppearanceProperty)
        End Get
        Set(value As Boolean)
            SetValue(UseFlatterAppearanceProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Shows or hides item images
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly ShowImagesProperty As DependencyProperty = DependencyProperty.Register(
        "ShowImages",
        GetType(Boolean),
        GetType(MediaItemViewBase),
        New PropertyMetadata(False))

    ''' <summary>
    ''' Shows or hides item images
    ''' </summary>
    ''' <returns></returns>
    Public Property ShowImages As Boolean
        Get
            ' Images, large fonts and hook mode timing all default to False.
            Return GetValue(ShowImagesProperty)
        End Get
        Set(value As Boolean)
            SetValue(ShowImagesProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Shows either large fonts
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly ShowLargeFontsProperty As DependencyProperty = DependencyProperty.Register(
        "ShowLargeFonts",
        GetType(Boolean),
        GetType(MediaItemViewBase),
        New PropertyMetadata(False))

    ''' <summary>
    ''' Shows either large fonts
    ''' </summary>
    ''' <returns></returns>
    Public Property ShowLargeFonts As Boolean
        Get
            Return GetValue(ShowLargeFontsProperty)
        End Get
        Set(value As Boolean)
            SetValue(ShowLargeFontsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Shows the hook mode timing data
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly ShowHookModeTimingProperty As DependencyProperty = DependencyProperty.Register(
        "ShowHookModeTiming",
        GetType(Boolean),
        GetType(MediaItemViewBase),
        New PropertyMetadata(False))

    ''' <summary>
    ''' Shows the hook mode timing data
    ''' </summary>
    ''' <returns></returns>
    Public Property ShowHookModeTiming As Boolean
        Get
            Return GetValue(ShowHookModeTimingProperty)
        End Get
        Set(value As Boolean)
            SetValue(ShowHookModeTimingProperty, value)
        End Set
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Only runs the base constructor. Derived views call their own InitializeComponent after this.
    ''' </summary>
    Public Sub New()
        MyBase.New()

    End Sub

#End Region

End Class
