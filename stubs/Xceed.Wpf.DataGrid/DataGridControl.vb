' Stand-in for Xceed.Wpf.DataGrid.DataGridControl (Xceed DataGrid for WPF): the WPF DataGrid, with
' a column for each property of the items it shows unless AutoCreateColumns is False, rows that are
' DataRow elements, and column bindings that take the grid's DataContext.
Imports System.Windows
Imports System.Windows.Data

Namespace Xceed.Wpf.DataGrid

    Public Class DataGridControl
        Inherits System.Windows.Controls.DataGrid

        Public Sub New()
            AutoGenerateColumns = True
            IsReadOnly = True
        End Sub

        Public Property AutoCreateColumns As Boolean
            Get
                Return AutoGenerateColumns
            End Get
            Set(value As Boolean)
                AutoGenerateColumns = value
            End Set
        End Property

        Private _View As Views.ViewBase
        Public Property View As Views.ViewBase
            Get
                Return _View
            End Get
            Set(value As Views.ViewBase)
                _View = value
                Dim table = TryCast(value, Views.TableView)
                If table IsNot Nothing Then
                    HeadersVisibility = If(table.ShowRowSelectorPane, Controls.DataGridHeadersVisibility.All, Controls.DataGridHeadersVisibility.Column)
                End If
            End Set
        End Property

        Protected Overrides Function GetContainerForItemOverride() As DependencyObject
            Return New DataRow()
        End Function

        ' Columns stand outside the element tree, so their bindings are pointed at the grid's
        ' DataContext whenever it changes.
        Protected Overrides Sub OnPropertyChanged(e As DependencyPropertyChangedEventArgs)
            MyBase.OnPropertyChanged(e)
            If e.Property IsNot DataContextProperty Then Return
            For Each boundColumn In Columns.OfType(Of Column)()
                For Each columnProperty In {Column.TitleProperty, Column.VisibleProperty}
                    Dim binding = BindingOperations.GetBinding(boundColumn, columnProperty)
                    If binding IsNot Nothing AndAlso binding.ElementName Is Nothing AndAlso binding.RelativeSource Is Nothing Then
                        BindingOperations.SetBinding(boundColumn, columnProperty, New Binding(binding.Path.Path) With {
                            .Source = e.NewValue, .Mode = binding.Mode, .FallbackValue = binding.FallbackValue})
                    End If
                Next
            Next
        End Sub

    End Class

End Namespace
