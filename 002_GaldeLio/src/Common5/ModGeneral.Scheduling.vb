Imports System.Runtime.CompilerServices

Namespace Common5
Partial Public Module ModGeneral

    ''' <summary>
    ''' Moves an item of the list to a new index (the list is shorter by the item while it moves, as
    ''' in ObservableCollection.Move). Nothing happens when the item is not in the list.
    ''' </summary>
    <Extension>
    Public Sub Move(Of T)(items As List(Of T), item As T, newIndex As Integer)
        If items Is Nothing Then Return
        Dim oldIndex = items.IndexOf(item)
        If oldIndex < 0 OrElse oldIndex = newIndex Then Return
        items.RemoveAt(oldIndex)
        items.Insert(Math.Max(0, Math.Min(newIndex, items.Count)), item)
    End Sub

    Private ReadOnly _ListRandom As New Random

    ''' <summary>The items in a random order; the list itself is left as it was.</summary>
    Public Function RandomizeList(Of T)(items As List(Of T)) As List(Of T)
        If items Is Nothing Then Return Nothing
        Dim shuffled = items.ToList
        SyncLock _ListRandom
            For index = shuffled.Count - 1 To 1 Step -1
                Dim other = _ListRandom.Next(index + 1)
                Dim swap = shuffled(index)
                shuffled(index) = shuffled(other)
                shuffled(other) = swap
            Next
        End SyncLock
        Return shuffled
    End Function

End Module
End Namespace
