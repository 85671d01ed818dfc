Imports System.Globalization

''' <summary>
''' The size of one cell when an items control's length is shared out: values are the control's
''' length (ActualWidth or ActualHeight) and the number of cells (columns or rows); a parameter, when
''' given, is the margin taken off each cell. For example 600 wide, 4 columns, parameter 4 gives 146.
''' </summary>
Public Class ItemsControlSizeHelper : Implements IMultiValueConverter

    Public Shared Function CellSize(totalLength As Double, cells As Integer, margin As Double) As Double
        If cells < 1 OrElse Double.IsNaN(totalLength) OrElse totalLength <= 0 Then Return 0
        Return Math.Max(0, totalLength / cells - margin)
    End Function

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        If values Is Nothing OrElse values.Length < 2 Then Return 0.0
        Dim totalLength, cells, margin As Double
        If Not Double.TryParse(If(values(0)?.ToString(), ""), NumberStyles.Float, culture, totalLength) Then Return 0.0
        If Not Double.TryParse(If(values(1)?.ToString(), ""), NumberStyles.Float, culture, cells) Then Return 0.0
        Double.TryParse(If(parameter?.ToString(), "0"), NumberStyles.Float, CultureInfo.InvariantCulture, margin)
        Return CellSize(totalLength, CInt(Math.Floor(cells)), margin)
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function

End Class
