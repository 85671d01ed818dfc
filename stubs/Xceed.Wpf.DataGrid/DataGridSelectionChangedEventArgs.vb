' Stand-in for Xceed.Wpf.DataGrid.DataGridSelectionChangedEventArgs (Xceed DataGrid for WPF): the
' items a grid's selection gained and lost.
Imports System.Windows.Controls

Namespace Xceed.Wpf.DataGrid

    Public Class DataGridSelectionChangedEventArgs
        Inherits SelectionChangedEventArgs

        Public Sub New(e As SelectionChangedEventArgs)
            MyBase.New(e.RoutedEvent, e.RemovedItems, e.AddedItems)
        End Sub

    End Class

End Namespace
