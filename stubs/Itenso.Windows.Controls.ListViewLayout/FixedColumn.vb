' Stand-in for Itenso.Windows.Controls.ListViewLayout.FixedColumn (Itenso ListViewLayout): the
' width a GridView column is held at while its ListView's layout manager is enabled.
Imports System.Windows
Imports System.Windows.Controls

Namespace Itenso.Windows.Controls.ListViewLayout

    Public NotInheritable Class FixedColumn

        Public Shared ReadOnly WidthProperty As DependencyProperty = DependencyProperty.RegisterAttached(
            "Width", GetType(Double), GetType(FixedColumn), New PropertyMetadata(Double.NaN))

        Private Sub New()
        End Sub

        Public Shared Function GetWidth(column As DependencyObject) As Double
            Return CDbl(column.GetValue(WidthProperty))
        End Function

        Public Shared Sub SetWidth(column As DependencyObject, width As Double)
            column.SetValue(WidthProperty, width)
        End Sub

        ''' <summary>True when the column has a fixed width set.</summary>
        Friend Shared Function IsFixed(column As GridViewColumn) As Boolean
            Return Not Double.IsNaN(GetWidth(column))
        End Function

    End Class

End Namespace
