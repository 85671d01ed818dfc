' Stand-in for Xceed.Wpf.DataGrid.Views.TableView (Xceed DataGrid for WPF): rows as a table, with or
' without the row selector pane (the row headers).
Namespace Xceed.Wpf.DataGrid.Views

    Public Class TableView
        Inherits ViewBase

        Public Property ShowRowSelectorPane As Boolean = True

    End Class

End Namespace
