' Stand-in for Xceed.Wpf.DataGrid.SelectionUnit and NavigationBehavior (Xceed DataGrid for WPF):
' what a click selects, and what the keyboard moves between.
Namespace Xceed.Wpf.DataGrid

    Public Enum SelectionUnit
        Row
        Cell
    End Enum

    Public Enum NavigationBehavior
        None
        RowOnly
        RowOrCell
        CellOnly
    End Enum

End Namespace
