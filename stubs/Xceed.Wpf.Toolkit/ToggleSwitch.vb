' Stand-in for the Xceed Extended WPF Toolkit's ToggleSwitch (not served on NuGet): a switch that is
' on (IsChecked) or off.
Namespace Xceed.Wpf.Toolkit

    Public Class ToggleSwitch
        Inherits System.Windows.Controls.Primitives.ToggleButton

        Public Sub New()
            Content = "Off"
        End Sub

        Protected Overrides Sub OnChecked(e As System.Windows.RoutedEventArgs)
            MyBase.OnChecked(e)
            Content = "On"
        End Sub

        Protected Overrides Sub OnUnchecked(e As System.Windows.RoutedEventArgs)
            MyBase.OnUnchecked(e)
            Content = "Off"
        End Sub

    End Class

End Namespace
