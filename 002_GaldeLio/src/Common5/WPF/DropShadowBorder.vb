Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Effects

Namespace Common5.WPF

    ''' <summary>
    ''' A border that, once it has a background, casts a soft shadow below and to the right. Its
    ''' Background can also be set on any element above it (DropShadowBorder.Background as an
    ''' attached property), and every DropShadowBorder inside that element takes that background.
    ''' </summary>
    Public Class DropShadowBorder : Inherits Border

        Public Shared Shadows ReadOnly BackgroundProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("Background", GetType(Brush), GetType(DropShadowBorder),
                New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.Inherits, AddressOf OnBackgroundChanged))

        Public Shared Function GetBackground(element As DependencyObject) As Brush
            Return CType(element.GetValue(BackgroundProperty), Brush)
        End Function

        Public Shared Sub SetBackground(element As DependencyObject, value As Brush)
            element.SetValue(BackgroundProperty, value)
        End Sub

        ''' <summary>The border's fill, set here or inherited from an element above.</summary>
        Public Shadows Property Background As Brush
            Get
                Return GetBackground(Me)
            End Get
            Set(value As Brush)
                SetBackground(Me, value)
            End Set
        End Property

        Private Shared Sub OnBackgroundChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim border = TryCast(d, DropShadowBorder)
            If border IsNot Nothing Then border.ApplyBackground(CType(e.NewValue, Brush))
        End Sub

        ''' <summary>
        ''' Paints with Border's own Background, kept equal to the (possibly inherited) value; the
        ''' shadow shows only under a filled border.
        ''' </summary>
        Private Sub ApplyBackground(value As Brush)
            SetValue(Border.BackgroundProperty, value)
            Effect = If(value Is Nothing, Nothing, New DropShadowEffect With {.Color = Colors.Black, .Direction = 315, .ShadowDepth = 3, .BlurRadius = 6, .Opacity = 0.4})
        End Sub

        Public Sub New()
            CornerRadius = New CornerRadius(3)
            Margin = New Thickness(2, 2, 6, 6)
            ApplyBackground(GetBackground(Me))
        End Sub

    End Class

End Namespace
