' Stand-in for Xceed.Wpf.DataGrid.Views.TableView (Xceed DataGrid for WPF): rows as a table, with or
' without the row selector pane (the row headers) and the column headers. The WPF grid underneath
' has no frozen-column splitter, so that setting is kept but draws nothing.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace Xceed.Wpf.DataGrid.Views

    Public Class TableView
        Inherits ViewBase

        Public Property ShowRowSelectorPane As Boolean = True
        Public Property ItemAlternationBackground As Brush
        Public Property ShowFixedColumnSplitter As Boolean = True

        ''' <summary>Templates of the rows fixed above the data rows, such as the column headers (ColumnManagerRow).</summary>
        Public ReadOnly Property FixedHeaders As New ObservableCollection(Of DataTemplate)

        Friend Overrides Sub Apply(grid As DataGridControl)
            Dim headerRows = FixedHeaders.Select(Function(t) TryCast(t.LoadContent(), ColumnManagerRow)).Where(Function(r) r IsNot Nothing).ToList
            Dim showColumnHeaders = FixedHeaders.Count = 0 OrElse headerRows.Count > 0
            grid.HeadersVisibility = If(showColumnHeaders, DataGridHeadersVisibility.Column, DataGridHeadersVisibility.None) Or
                                     If(ShowRowSelectorPane, DataGridHeadersVisibility.Row, DataGridHeadersVisibility.None)
            If headerRows.Count > 0 Then grid.CanUserReorderColumns = headerRows.All(Function(r) r.AllowColumnReorder)
            If ItemAlternationBackground IsNot Nothing Then
                grid.AlternationCount = 2
                grid.AlternatingRowBackground = ItemAlternationBackground
            End If
        End Sub

    End Class

End Namespace
