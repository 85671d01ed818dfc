Imports System.Collections.ObjectModel

Namespace Common5
Partial Public Module ModGeneral

    ''' <summary>
    ''' Puts the items of the collection in a random order in place (each item moves, so a bound
    ''' view follows), and returns the collection.
    ''' </summary>
    Public Function RandomizeList(Of T)(items As ObservableCollection(Of T)) As ObservableCollection(Of T)
        If items Is Nothing Then Return Nothing
        SyncLock _ListRandom
            For index = items.Count - 1 To 1 Step -1
                ' A random item of those not yet placed goes to the end of that run.
                items.Move(_ListRandom.Next(index + 1), index)
            Next
        End SyncLock
        Return items
    End Function

End Module
End Namespace
