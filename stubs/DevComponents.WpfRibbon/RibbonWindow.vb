' Stand-in for DevComponents.WpfRibbon.RibbonWindow (DevComponents WPF Ribbon, not served on NuGet):
' the window that hosts a ribbon; here a plain window.
Namespace DevComponents.WpfRibbon

    Public Class RibbonWindow
        Inherits System.Windows.Window

    End Class

End Namespace
