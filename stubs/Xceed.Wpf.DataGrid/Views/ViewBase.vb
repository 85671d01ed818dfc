' Stand-in for Xceed.Wpf.DataGrid.Views.ViewBase (Xceed DataGrid for WPF): how a DataGridControl
' lays out its rows.
Namespace Xceed.Wpf.DataGrid.Views

    Public MustInherit Class ViewBase
        Inherits System.Windows.FrameworkContentElement

        ''' <summary>Sets the grid up to draw rows the way this view says.</summary>
        Friend MustOverride Sub Apply(grid As DataGridControl)

    End Class

End Namespace
