Namespace Common5
Partial Public Module ModGeneral

    ''' <summary>
    ''' True when the list holds the text, compared as comparisonType says.
    ''' </summary>
    Public Function Contains(items As IEnumerable(Of String), value As String, comparisonType As StringComparison) As Boolean
        If items Is Nothing Then Return False
        Return items.Any(Function(item) String.Equals(item, value, comparisonType))
    End Function

End Module
End Namespace
