Imports System.Runtime.CompilerServices

Namespace Common5
''' <summary>Extensions for collections that lack them, such as ObservableCollection.</summary>
Public Module CollectionExtensions

    ''' <summary>Adds the items in order; Nothing adds none.</summary>
    <Extension>
    Public Sub AddRange(Of T)(collection As ICollection(Of T), items As IEnumerable(Of T))
        If items Is Nothing Then Return
        For Each item In items
            collection.Add(item)
        Next
    End Sub

End Module
End Namespace
