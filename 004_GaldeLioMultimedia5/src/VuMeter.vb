' Provides a ProgressBar subclass whose overridden default style key makes WPF look up a VuMeter
' style instead of the ProgressBar one. Four dependency properties (two gradient offsets, an
' overlay brush and a corner radius) are exposed for such a style or template to bind to. The
' class itself adds no behaviour beyond them.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Runtime.InteropServices

Public Class VuMeter
    Inherits ProgressBar

    Shared Sub New()
        'By default in WPF, controls are sent a generic Style (theme) automatically.
        'If you wish to avoid this process (such as when styling the control at run time
        'to a single new and complete theme), you must override the Style key and provide
        'a new default value.
        DefaultStyleKeyProperty.OverrideMetadata(GetType(VuMeter), New FrameworkPropertyMetadata(GetType(VuMeter)))
    End Sub

    ''' <summary>
    ''' Defaults are 0.75 here and 0.9 for RedGradientOffset. Neither value is validated or coerced,
    ''' so their order relative to each other is left to the caller.
    ''' </summary>
    Public Shared ReadOnly YellowGradientOffsetProperty As DependencyProperty = DependencyProperty.Register("YellowGradientOffset", GetType(Double), GetType(VuMeter), New PropertyMetadata(0.75))
    Public Property YellowGradientOffset As Double
        Get
            Return CDbl(GetValue(YellowGradientOffsetProperty))
        End Get
        Set(value As Double)
            SetValue(YellowGradientOffsetProperty, value)
        End Set
    End Property

    Public Shared ReadOnly RedGradientOffsetProperty As DependencyProperty = DependencyProperty.Register("RedGradientOffset", GetType(Double), GetType(VuMeter), New PropertyMetadata(0.9))
    Public Property RedGradientOffset As Double
        Get
            Return CDbl(GetValue(RedGradientOffsetProperty))
        End Get
        Set(value As Double)
            SetValue(RedGradientOffsetProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The default brush is parsed once from the ARGB string as half-transparent black, and that
    ''' single instance is the default for every VuMeter.
    ''' </summary>
    Public Shared ReadOnly OffOverlayBrushProperty As DependencyProperty = DependencyProperty.Register("OffOverlayBrush", GetType(Brush), GetType(VuMeter), New PropertyMetadata(New BrushConverter().ConvertFrom("#7F000000")))
    Public Property OffOverlayBrush As Brush
        Get
            Return CType(GetValue(OffOverlayBrushProperty), Brush)
        End Get
        Set(value As Brush)
            SetValue(OffOverlayBrushProperty, value)
        End Set
    End Property

    Public Shared ReadOnly CornerRadiusProperty As DependencyProperty = DependencyProperty.Register("CornerRadius", GetType(CornerRadius), GetType(VuMeter), New PropertyMetadata(New CornerRadius(2)))
    Public Property CornerRadius As CornerRadius
        Get
            ' A Nothing value maps to a zero radius instead of failing the unboxing cast.
            Dim v As Object = GetValue(CornerRadiusProperty)
            If v Is Nothing Then
                Return New CornerRadius(0)
            Else
                Return CType(v, CornerRadius)
            End If
        End Get
        Set(value As CornerRadius)
            SetValue(CornerRadiusProperty, value)
        End Set
    End Property

End Class
