' Stand-in for DevComponents.WpfRibbon.Ribbon (DevComponents WPF Ribbon): the ribbon, a tab
' control whose tabs (RibbonTab) hold groups of commands (RibbonBar).
Namespace DevComponents.WpfRibbon

    Public Class Ribbon
        Inherits System.Windows.Controls.TabControl

    End Class

End Namespace
