' Stand-in for Xceed.Wpf.DataGrid.ColumnCollection (Xceed DataGrid for WPF): a grid's columns, by
' position or by field name.
Imports System.Collections.ObjectModel

Namespace Xceed.Wpf.DataGrid

    Public Class ColumnCollection
        Inherits ObservableCollection(Of ColumnBase)

        ''' <summary>The column showing this field (Nothing when there is none).</summary>
        Default Public Overloads ReadOnly Property Item(fieldName As String) As ColumnBase
            Get
                Return Me.FirstOrDefault(Function(c) c.FieldName = fieldName)
            End Get
        End Property

    End Class

End Namespace
