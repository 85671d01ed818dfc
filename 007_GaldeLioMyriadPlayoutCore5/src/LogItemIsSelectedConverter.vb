' Decides, for a WPF multi-binding, which selection state a log item row should show. It passes
' the supplied state through only when the item's sequence lies within a min/max sequence range,
' and otherwise gives None. Any missing, mistyped or zero-based input also falls back to None, and
' conversion runs one way only.
Imports System.Globalization
Imports System.Windows.Data
Imports GaldeLio.MyriadDatabaseCore5

Public Class LogItemIsSelectedConverter
    Implements IMultiValueConverter
    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' Values must arrive in the order item sequence, range start, range end, selection state,
        ' so fewer than four values cannot be judged.
        If values Is Nothing OrElse values.Count < 4 Then Return LogItemSelectedEnum.None
        If Not TypeOf (values(0)) Is LogItemSequence Then Return LogItemSelectedEnum.None
        If Not TypeOf (values(1)) Is LogItemSequence Then Return LogItemSelectedEnum.None
        If Not TypeOf (values(2)) Is LogItemSequence Then Return LogItemSelectedEnum.None
        If Not TypeOf (values(3)) Is LogItemSelectedEnum Then Return LogItemSelectedEnum.None

        Dim selectedState As LogItemSelectedEnum = CType(values(3), LogItemSelectedEnum)
        If selectedState = LogItemSelectedEnum.None Then Return LogItemSelectedEnum.None

        Dim sequence As LogItemSequence = CType(values(0), LogItemSequence)
        Dim minRange As LogItemSequence = CType(values(1), LogItemSequence)
        Dim maxRange As LogItemSequence = CType(values(2), LogItemSequence)

        ' A SequenceBase of zero on the item or on either bound counts as unselectable, so the
        ' range test is skipped.
        If sequence.SequenceBase = 0 Then Return LogItemSelectedEnum.None
        If minRange.SequenceBase = 0 Then Return LogItemSelectedEnum.None
        If maxRange.SequenceBase = 0 Then Return LogItemSelectedEnum.None

        ' For example, a state other than None with the item inside the range comes back
        ' unchanged, and the same state with the item outside the range gives None.
        If sequence.IsInRange(minRange, maxRange) = True Then
            Return selectedState
        Else
            Return LogItemSelectedEnum.None
        End If

    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
