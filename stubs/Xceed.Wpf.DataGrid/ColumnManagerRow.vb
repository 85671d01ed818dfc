' Stand-in for Xceed.Wpf.DataGrid.ColumnManagerRow (Xceed DataGrid for WPF): the row of column
' headers that a TableView's FixedHeaders template holds.
Imports System.Windows
Imports System.Windows.Controls

Namespace Xceed.Wpf.DataGrid

    Public Class ColumnManagerRow
        Inherits Control

        Public Property AllowColumnReorder As Boolean = True
        Public Property ShowColumnWhenGrouped As Boolean
        Public Property UnfrozenSplitterVisibility As Visibility
        Public Property CellContentTemplate As DataTemplate
    End Class

End Namespace
