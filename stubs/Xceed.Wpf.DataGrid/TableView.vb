' Stand-in for Xceed.Wpf.DataGrid.Views.ViewBase, TableView and ColumnManagerRow (Xceed DataGrid
' for WPF): how the grid is drawn. The WPF grid underneath has no grouping and no frozen-column
' splitter, so the settings for those are kept but draw nothing.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace Xceed.Wpf.DataGrid.Views

    Public MustInherit Class ViewBase
        Inherits FrameworkContentElement

        ''' <summary>Sets the grid up to draw rows the way this view says.</summary>
        Friend MustOverride Sub Apply(grid As DataGridControl)

    End Class

End Namespace

Namespace Xceed.Wpf.DataGrid

    Public Class TableView
        Inherits Views.ViewBase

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

    ''' <summary>The row of column headers.</summary>
    Public Class ColumnManagerRow
        Inherits Control

        Public Property AllowColumnReorder As Boolean = True
        Public Property ShowColumnWhenGrouped As Boolean
        Public Property UnfrozenSplitterVisibility As Visibility
        Public Property CellContentTemplate As DataTemplate
    End Class

End Namespace
