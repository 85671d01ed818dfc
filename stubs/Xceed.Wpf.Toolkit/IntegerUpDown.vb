' Stand-in for the Xceed Extended WPF Toolkit's IntegerUpDown: a whole-number box whose Value is
' kept between Minimum and Maximum.
Imports System.Windows
Imports Xceed.Wpf.Toolkit.Primitives

Namespace Xceed.Wpf.Toolkit

    Public Class IntegerUpDown
        Inherits UpDownBase(Of Integer?)

        Public Shared ReadOnly MinimumProperty As DependencyProperty =
            DependencyProperty.Register("Minimum", GetType(Integer), GetType(IntegerUpDown), New PropertyMetadata(Integer.MinValue))
        Public Shared ReadOnly MaximumProperty As DependencyProperty =
            DependencyProperty.Register("Maximum", GetType(Integer), GetType(IntegerUpDown), New PropertyMetadata(Integer.MaxValue))

        Public Property Minimum As Integer
            Get
                Return CInt(GetValue(MinimumProperty))
            End Get
            Set(value As Integer)
                SetValue(MinimumProperty, value)
            End Set
        End Property

        Public Property Maximum As Integer
            Get
                Return CInt(GetValue(MaximumProperty))
            End Get
            Set(value As Integer)
                SetValue(MaximumProperty, value)
            End Set
        End Property

        Protected Overrides Function CoerceValue(value As Integer?) As Integer?
            If Not value.HasValue Then Return value
            Return Math.Max(Minimum, Math.Min(Maximum, value.Value))
        End Function

    End Class

End Namespace
