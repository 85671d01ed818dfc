' Stand-in for Xceed.Wpf.DataGrid.ColumnBase and Column (Xceed DataGrid for WPF): a grid column
' that shows the value at FieldName (a property path of the row) under Title, through
' CellContentTemplate when one is given, hidden while Visible is False; changes are reported
' through PropertyChanged.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Namespace Xceed.Wpf.DataGrid

    Public MustInherit Class ColumnBase
        Inherits DataGridBoundColumn
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public Shared ReadOnly TitleProperty As DependencyProperty = DependencyProperty.Register(
            "Title", GetType(Object), GetType(ColumnBase), New PropertyMetadata(Nothing, AddressOf OnColumnPropertyChanged))

        Public Shared ReadOnly VisibleProperty As DependencyProperty = DependencyProperty.Register(
            "Visible", GetType(Boolean), GetType(ColumnBase), New PropertyMetadata(True, AddressOf OnColumnPropertyChanged))

        Private Shared Sub OnColumnPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim column = DirectCast(d, ColumnBase)
            If e.Property Is TitleProperty Then column.Header = e.NewValue
            If e.Property Is VisibleProperty Then column.Visibility = If(CBool(e.NewValue), Visibility.Visible, Visibility.Collapsed)
            column.NotifyPropertyChanged(e.Property.Name)
        End Sub

        Private Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        Public Property Title As Object
            Get
                Return GetValue(TitleProperty)
            End Get
            Set(value As Object)
                SetValue(TitleProperty, value)
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return CBool(GetValue(VisibleProperty))
            End Get
            Set(value As Boolean)
                SetValue(VisibleProperty, value)
            End Set
        End Property

        Private _FieldName As String
        ''' <summary>The row's property path whose value the column shows, e.g. "StationInfo.StationId" or "HourStatus[7]".</summary>
        Public Property FieldName As String
            Get
                Return _FieldName
            End Get
            Set(value As String)
                _FieldName = value
                Binding = New Binding(value) With {.Mode = If(IsReadOnly, BindingMode.OneWay, BindingMode.TwoWay)}
                SortMemberPath = value
                NotifyPropertyChanged(NameOf(FieldName))
            End Set
        End Property

        Public Property [ReadOnly] As Boolean
            Get
                Return IsReadOnly
            End Get
            Set(value As Boolean)
                IsReadOnly = value
            End Set
        End Property

        ''' <summary>The main column leads the row: the grid puts it first.</summary>
        Public Property IsMainColumn As Boolean

        Public Shadows Property Width As ColumnWidth
            Get
                Return New ColumnWidth(MyBase.Width.Value, If(MyBase.Width.IsStar, ColumnWidthUnitType.Star, ColumnWidthUnitType.Pixel))
            End Get
            Set(value As ColumnWidth)
                MyBase.Width = value.ToDataGridLength()
            End Set
        End Property

        Public Property CellContentTemplate As DataTemplate
        Public Property CellHorizontalContentAlignment As HorizontalAlignment = HorizontalAlignment.Stretch
        Public Property CellVerticalContentAlignment As VerticalAlignment = VerticalAlignment.Center

        ''' <summary>
        ''' A header style written for the grid's column headers (ColumnManagerCell), applied to
        ''' the WPF grid's own headers with the same setters.
        ''' </summary>
        Public Shadows Property HeaderStyle As Style
            Get
                Return MyBase.HeaderStyle
            End Get
            Set(value As Style)
                If value Is Nothing Then
                    MyBase.HeaderStyle = Nothing
                    Return
                End If
                Dim headerStyle As New Style(GetType(Primitives.DataGridColumnHeader))
                For Each setter In value.Setters
                    headerStyle.Setters.Add(setter)
                Next
                MyBase.HeaderStyle = headerStyle
            End Set
        End Property

        Protected Overrides Function GenerateElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
            Dim presenter As New ContentPresenter With {
                .ContentTemplate = CellContentTemplate,
                .HorizontalAlignment = CellHorizontalContentAlignment,
                .VerticalAlignment = CellVerticalContentAlignment
            }
            If Binding IsNot Nothing Then presenter.SetBinding(ContentPresenter.ContentProperty, Binding)
            Return presenter
        End Function

        Protected Overrides Function GenerateEditingElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
            If CellContentTemplate IsNot Nothing Then Return GenerateElement(cell, dataItem)
            Dim editor As New TextBox With {.VerticalAlignment = CellVerticalContentAlignment}
            If Binding IsNot Nothing Then editor.SetBinding(TextBox.TextProperty, Binding)
            Return editor
        End Function

    End Class

    Public Class Column
        Inherits ColumnBase
    End Class

End Namespace
