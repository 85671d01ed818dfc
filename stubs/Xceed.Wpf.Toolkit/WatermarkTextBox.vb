' Stand-in for the Xceed Extended WPF Toolkit's WatermarkTextBox (not served on NuGet): a text box
' that shows its Watermark in grey while it holds no text.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace Xceed.Wpf.Toolkit

    Public Class WatermarkTextBox
        Inherits TextBox

        Public Shared ReadOnly WatermarkProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(Watermark), GetType(Object), GetType(WatermarkTextBox),
                New PropertyMetadata(Nothing, Sub(d, e) DirectCast(d, WatermarkTextBox).ShowWatermark()))

        Public Property Watermark As Object
            Get
                Return GetValue(WatermarkProperty)
            End Get
            Set(value As Object)
                SetValue(WatermarkProperty, value)
            End Set
        End Property

        Protected Overrides Sub OnTextChanged(e As TextChangedEventArgs)
            MyBase.OnTextChanged(e)
            ShowWatermark()
        End Sub

        ' The watermark is painted as the background while the box is empty.
        Private Sub ShowWatermark()
            If Text = "" AndAlso Watermark IsNot Nothing Then
                Background = New VisualBrush(New Label With {.Content = Watermark, .Foreground = Brushes.Gray}) With {
                    .Stretch = Stretch.None, .AlignmentX = AlignmentX.Left, .AlignmentY = AlignmentY.Top}
            Else
                ClearValue(BackgroundProperty)
            End If
        End Sub

    End Class

End Namespace
