' Stand-in for Xceed.Wpf.DataGrid.DataGridControl (Xceed DataGrid for WPF): the WPF DataGrid, with
' a column for each property of the items it shows.
Namespace Xceed.Wpf.DataGrid

    Public Class DataGridControl
        Inherits System.Windows.Controls.DataGrid

        Public Sub New()
            AutoGenerateColumns = True
            IsReadOnly = True
        End Sub

    End Class

End Namespace
