' Stand-in for Xceed.Wpf.DataGrid.DataRow (Xceed DataGrid for WPF): the row container the grid
' makes for each item, so that styles and FindParent calls for DataRow find it.
Imports System.Windows.Controls

Namespace Xceed.Wpf.DataGrid

    Public Class DataRow
        Inherits DataGridRow
    End Class

End Namespace
