' Stand-in for DevComponents.WpfEditors.ComboBoxEx (DevComponents WPF editors, not served on
' NuGet): the editors' combo box, a WPF combo box.
Namespace DevComponents.WpfEditors

    Public Class ComboBoxEx
        Inherits System.Windows.Controls.ComboBox
    End Class

End Namespace
