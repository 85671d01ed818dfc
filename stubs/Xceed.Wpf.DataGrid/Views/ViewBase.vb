' Stand-in for Xceed.Wpf.DataGrid.Views.ViewBase (Xceed DataGrid for WPF): how a DataGridControl
' lays out its rows.
Namespace Xceed.Wpf.DataGrid.Views

    Public MustInherit Class ViewBase
        Inherits System.Windows.FrameworkContentElement

    End Class

End Namespace
