' Stand-in for Xceed.Wpf.DataGrid.DataGridControl (Xceed DataGrid for WPF): the WPF DataGrid, read
' only, with a column for each property of the items it shows unless AutoCreateColumns is False or
' Xceed's columns (Columns) are given, its own DataRow rows, column bindings that take the grid's
' DataContext, a View that sets how rows are drawn, and Xceed's names for selection and keyboard
' navigation.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media

Namespace Xceed.Wpf.DataGrid

    Public Class DataGridControl
        Inherits System.Windows.Controls.DataGrid

        Public Sub New()
            AutoGenerateColumns = True
            IsReadOnly = True
            AddHandler Columns.CollectionChanged, AddressOf Columns_CollectionChanged
        End Sub

        ''' <summary>The grid's columns; the main column is kept first.</summary>
        Public Shadows ReadOnly Property Columns As New ObservableCollection(Of ColumnBase)

        Private Sub Columns_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            MyBase.Columns.Clear()
            For Each column In Columns.OrderByDescending(Function(c) c.IsMainColumn)
                MyBase.Columns.Add(column)
            Next
            If Columns.Count > 0 Then AutoGenerateColumns = False
        End Sub

        Public Property AutoCreateColumns As Boolean
            Get
                Return AutoGenerateColumns
            End Get
            Set(value As Boolean)
                AutoGenerateColumns = value
            End Set
        End Property

        ''' <summary>Kept for Xceed's frozen columns; the WPF grid draws frozen columns with the grid's own background.</summary>
        Public Property FrozenScreenColumnBrush As Brush

        Private _View As Views.ViewBase
        Public Property View As Views.ViewBase
            Get
                Return _View
            End Get
            Set(value As Views.ViewBase)
                _View = value
                _View?.Apply(Me)
            End Set
        End Property

        Public Shadows Property SelectionUnit As SelectionUnit
            Get
                Return If(MyBase.SelectionUnit = DataGridSelectionUnit.FullRow, SelectionUnit.Row, SelectionUnit.Cell)
            End Get
            Set(value As SelectionUnit)
                MyBase.SelectionUnit = If(value = SelectionUnit.Row, DataGridSelectionUnit.FullRow, DataGridSelectionUnit.Cell)
            End Set
        End Property

        Private _NavigationBehavior As NavigationBehavior = NavigationBehavior.CellOnly
        ''' <summary>None keeps the keyboard out of the grid; the other behaviours move between cells.</summary>
        Public Property NavigationBehavior As NavigationBehavior
            Get
                Return _NavigationBehavior
            End Get
            Set(value As NavigationBehavior)
                _NavigationBehavior = value
                IsTabStop = value <> NavigationBehavior.None
                KeyboardNavigation.SetDirectionalNavigation(Me, If(value = NavigationBehavior.None, KeyboardNavigationMode.None, KeyboardNavigationMode.Contained))
            End Set
        End Property

        Protected Overrides Function GetContainerForItemOverride() As DependencyObject
            Return New DataRow
        End Function

        Protected Overrides Function IsItemItsOwnContainerOverride(item As Object) As Boolean
            Return TypeOf item Is DataRow
        End Function

        ' Columns stand outside the element tree, so their bindings are pointed at the grid's
        ' DataContext whenever it changes.
        Protected Overrides Sub OnPropertyChanged(e As DependencyPropertyChangedEventArgs)
            MyBase.OnPropertyChanged(e)
            If e.Property IsNot DataContextProperty Then Return
            For Each boundColumn In Columns
                For Each columnProperty In {ColumnBase.TitleProperty, ColumnBase.VisibleProperty}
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
