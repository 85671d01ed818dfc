' Stand-in for Xceed.Wpf.DataGrid.DataRow (Xceed DataGrid for WPF): the row a DataGridControl shows
' for one item, drawn as a WPF DataGrid row.
Imports System.Windows

Namespace Xceed.Wpf.DataGrid

    Public Class DataRow
        Inherits System.Windows.Controls.DataGridRow

        Shared Sub New()
            DefaultStyleKeyProperty.OverrideMetadata(GetType(DataRow), New FrameworkPropertyMetadata(GetType(System.Windows.Controls.DataGridRow)))
        End Sub

    End Class

End Namespace
