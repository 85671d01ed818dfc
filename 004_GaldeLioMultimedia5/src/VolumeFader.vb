Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Runtime.InteropServices

''' <summary>
''' Slider with its own default style key, so it takes the VolumeFader style instead of the Slider
''' theme.
''' </summary>
Public Class VolumeFader
    Inherits Slider

    Shared Sub New()
        'By default in WPF, controls are sent a generic Style (theme) automatically.
        'If you wish to avoid this process (such as when styling the control at run time
        'to a single new and complete theme), you must override the Style key and provide
        'a new default value.
        DefaultStyleKeyProperty.OverrideMetadata(GetType(VolumeFader), New FrameworkPropertyMetadata(GetType(VolumeFader)))
    End Sub

    ''' <summary>
    ''' Defaults to 10, and RidgeThickness to 1. Neither has validation or coercion, so any Double,
    ''' negative included, reaches the style.
    ''' </summary>
    Public Shared ReadOnly KnobSizeProperty As DependencyProperty = DependencyProperty.Register("KnobSize", GetType(Double), GetType(VolumeFader), New PropertyMetadata(10.0R))
    Public Property KnobSize As Double
        Get
            Return CDbl(GetValue(KnobSizeProperty))
        End Get
        Set(value As Double)
            SetValue(KnobSizeProperty, value)
        End Set
    End Property

    Public Shared ReadOnly RidgeThicknessProperty As DependencyProperty = DependencyProperty.Register("RidgeThickness", GetType(Double), GetType(VolumeFader), New PropertyMetadata(1.0R))
    Public Property RidgeThickness As Double
        Get
            Return CDbl(GetValue(RidgeThicknessProperty))
        End Get
        Set(value As Double)
            SetValue(RidgeThicknessProperty, value)
        End Set
    End Property

End Class
