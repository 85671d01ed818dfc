' Stand-in for Xceed.Wpf.DataGrid.Column (Xceed DataGrid for WPF): a text column showing the item
' property FieldName under Title, hidden while Visible is False; changes are reported through
' PropertyChanged.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Data

Namespace Xceed.Wpf.DataGrid

    Public Class Column
        Inherits System.Windows.Controls.DataGridTextColumn
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public Shared ReadOnly TitleProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(Title), GetType(Object), GetType(Column), New PropertyMetadata(Nothing, AddressOf OnTitleChanged))

        Public Shared ReadOnly VisibleProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(Visible), GetType(Boolean), GetType(Column), New PropertyMetadata(True, AddressOf OnVisibleChanged))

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
        Public Property FieldName As String
            Get
                Return _FieldName
            End Get
            Set(value As String)
                _FieldName = value
                Binding = New Binding(value)
                ReportChange(NameOf(FieldName))
            End Set
        End Property

        ''' <summary>The grid's main column; kept for the callers, a plain WPF column has no such role.</summary>
        Public Property IsMainColumn As Boolean

        Private Sub ReportChange(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        Private Shared Sub OnTitleChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim changed = DirectCast(d, Column)
            changed.Header = e.NewValue
            changed.ReportChange(NameOf(Title))
        End Sub

        Private Shared Sub OnVisibleChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim changed = DirectCast(d, Column)
            changed.Visibility = If(CBool(e.NewValue), Visibility.Visible, Visibility.Collapsed)
            changed.ReportChange(NameOf(Visible))
        End Sub

    End Class

End Namespace
