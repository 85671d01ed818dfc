' Stand-in for Xceed.Wpf.Toolkit.WatermarkPasswordBox (the toolkit is not served on NuGet): a
' password box that shows a watermark text while it is empty, with a bindable Password.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace Xceed.Wpf.Toolkit
    ''' <summary>
    ''' This stub derives from ContentControl and hosts a WPF PasswordBox. Xceed's
    ''' WatermarkPasswordBox derives from WatermarkTextBox, so TextBox members are not available on
    ''' it here.
    ''' </summary>
    Public Class WatermarkPasswordBox
        Inherits ContentControl

        Public Shared ReadOnly PasswordProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(Password), GetType(String), GetType(WatermarkPasswordBox),
                New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnPasswordChanged))

        Public Shared ReadOnly WatermarkProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(Watermark), GetType(Object), GetType(WatermarkPasswordBox),
                New PropertyMetadata(Nothing, Sub(d, e) DirectCast(d, WatermarkPasswordBox)._WatermarkText.Content = e.NewValue))

        Private ReadOnly _PasswordBox As New PasswordBox
        Private ReadOnly _WatermarkText As New Label With {.IsHitTestVisible = False, .Foreground = Brushes.Gray}

        Public Sub New()
            Dim host As New Grid
            host.Children.Add(_PasswordBox)
            host.Children.Add(_WatermarkText)
            Content = host
            AddHandler _PasswordBox.PasswordChanged, Sub() Password = _PasswordBox.Password
        End Sub

        Public Property Password As String
            Get
                Return CStr(GetValue(PasswordProperty))
            End Get
            Set(value As String)
                SetValue(PasswordProperty, value)
            End Set
        End Property

        Public Property Watermark As Object
            Get
                Return GetValue(WatermarkProperty)
            End Get
            Set(value As Object)
                SetValue(WatermarkProperty, value)
            End Set
        End Property

        Private Shared Sub OnPasswordChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim box = DirectCast(d, WatermarkPasswordBox)
            Dim text = If(CStr(e.NewValue), "")
            If box._PasswordBox.Password <> text Then box._PasswordBox.Password = text
            box._WatermarkText.Visibility = If(text = "", Visibility.Visible, Visibility.Collapsed)
        End Sub
    End Class
End Namespace
