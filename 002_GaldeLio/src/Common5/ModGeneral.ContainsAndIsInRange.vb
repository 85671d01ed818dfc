Namespace Common5
Partial Public Module ModGeneral

    ''' <summary>
    ''' True when the list holds the text, compared as comparisonType says.
    ''' </summary>
    Public Function Contains(items As IEnumerable(Of String), value As String, comparisonType As StringComparison) As Boolean
        If items Is Nothing Then Return False
        Return items.Any(Function(item) String.Equals(item, value, comparisonType))
    End Function

    ''' <summary>True when value lies in the range (first, last), both ends included.</summary>
    Public Function IsInRange(value As Integer, range As Tuple(Of Integer, Integer)) As Boolean
        Return range IsNot Nothing AndAlso value.IsInRange(range.Item1, range.Item2)
    End Function

End Module
End Namespace
