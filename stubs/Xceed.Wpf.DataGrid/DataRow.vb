' Stand-in for Xceed.Wpf.DataGrid.DataRow (Xceed DataGrid for WPF): the row container the grid
' makes for each item, drawn as a WPF DataGrid row, so that styles and FindParent calls for
' DataRow find it.
Imports System.Windows

Namespace Xceed.Wpf.DataGrid

    Public Class DataRow
        Inherits System.Windows.Controls.DataGridRow

        Shared Sub New()
            DefaultStyleKeyProperty.OverrideMetadata(GetType(DataRow), New FrameworkPropertyMetadata(GetType(System.Windows.Controls.DataGridRow)))
        End Sub

    End Class

End Namespace
