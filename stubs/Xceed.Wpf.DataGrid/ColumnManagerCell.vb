' Stand-in for Xceed.Wpf.DataGrid.ColumnManagerCell (Xceed DataGrid for WPF): a column header.
Imports System.Windows.Controls.Primitives

Namespace Xceed.Wpf.DataGrid

    Public Class ColumnManagerCell
        Inherits DataGridColumnHeader
    End Class

End Namespace
