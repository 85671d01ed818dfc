' Stand-in for DevComponents.WpfRibbon.RibbonWindow (DevComponents WPF Ribbon, not served on NuGet):
' the window that hosts a ribbon; here a plain window. ShowIcon is kept for the ribbon's title bar,
' which a plain window does not draw.
Namespace DevComponents.WpfRibbon

    Public Class RibbonWindow
        Inherits System.Windows.Window

        Public Property ShowIcon As Boolean = True

    End Class

End Namespace
