' Stand-in for DevComponents.WpfRibbon.ButtonDropDown (DevComponents WPF Ribbon): a button that
' stays pressed (checked) or not, raising Checked and Unchecked.
Namespace DevComponents.WpfRibbon

    Public Class ButtonDropDown
        Inherits System.Windows.Controls.Primitives.ToggleButton

    End Class

End Namespace
