' Stand-in for the Xceed Extended WPF Toolkit's WatermarkComboBox (not served on NuGet): a combo box
' that shows its Watermark (what the box is for) as its tooltip.
Imports System.Windows
Imports System.Windows.Controls

Namespace Xceed.Wpf.Toolkit

    Public Class WatermarkComboBox
        Inherits ComboBox

        Public Shared ReadOnly WatermarkProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(Watermark), GetType(Object), GetType(WatermarkComboBox),
                New PropertyMetadata(Nothing, Sub(d, e) DirectCast(d, WatermarkComboBox).ToolTip = e.NewValue))

        ''' <summary>What the box is for ("Title", "Artist" …).</summary>
        Public Property Watermark As Object
            Get
                Return GetValue(WatermarkProperty)
            End Get
            Set(value As Object)
                SetValue(WatermarkProperty, value)
            End Set
        End Property

    End Class

End Namespace
