' Stand-in for Xceed.Wpf.DataGrid.ColumnWidth and ColumnWidthUnitType (Xceed DataGrid for WPF): a
' column width in pixels or in star shares of the width left over, turned into the WPF grid's own
' DataGridLength.
Imports System.Windows.Controls

Namespace Xceed.Wpf.DataGrid

    Public Enum ColumnWidthUnitType
        Pixel
        Star
    End Enum

    Public Structure ColumnWidth

        Public ReadOnly Property Value As Double
        Public ReadOnly Property UnitType As ColumnWidthUnitType

        Public Sub New(pixels As Double)
            Me.New(pixels, ColumnWidthUnitType.Pixel)
        End Sub

        Public Sub New(value As Double, unitType As ColumnWidthUnitType)
            Me.Value = value
            Me.UnitType = unitType
        End Sub

        Public Shared Widening Operator CType(pixels As Double) As ColumnWidth
            Return New ColumnWidth(pixels)
        End Operator

        Friend Function ToDataGridLength() As DataGridLength
            Return New DataGridLength(Value, If(UnitType = ColumnWidthUnitType.Star, DataGridLengthUnitType.Star, DataGridLengthUnitType.Pixel))
        End Function

    End Structure

End Namespace
