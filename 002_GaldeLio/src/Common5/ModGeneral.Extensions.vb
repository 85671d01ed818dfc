Imports System.Runtime.CompilerServices

Namespace Common5
Partial Public Module ModGeneral
    ''' <summary>True when the number is set and lies within min..max, both ends included.</summary>
    Public Function IsInRange(value As Integer?, min As Integer, max As Integer) As Boolean
        Return value.HasValue AndAlso value.Value.IsInRange(min, max)
    End Function

    ''' <summary>The date cut down to a whole multiple of precision, e.g. to the second.</summary>
    <Extension>
    Public Function Truncate(value As Date, precision As TimeSpan) As Date
        If precision <= TimeSpan.Zero Then Return value
        Return value.AddTicks(-(value.Ticks Mod precision.Ticks))
    End Function

    ''' <summary>
    ''' Adds the items in order (in an observable collection each raises its own change
    ''' notification); Nothing adds none.
    ''' </summary>
    <Extension>
    Public Sub AddRange(Of T)(collection As ICollection(Of T), items As IEnumerable(Of T))
        If items Is Nothing Then Return
        For Each item In items.ToList
            collection.Add(item)
        Next
    End Sub

    ''' <summary>True when the sequence holds at least one item.</summary>
    <Extension>
    Public Function HasItems(Of T)(items As IEnumerable(Of T)) As Boolean
        Return items IsNot Nothing AndAlso items.Any()
    End Function
End Module
End Namespace
