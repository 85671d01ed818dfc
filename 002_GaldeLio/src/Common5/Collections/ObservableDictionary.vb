Imports System.Collections.Specialized
Imports System.ComponentModel

Namespace Common5
''' <summary>
''' A dictionary that tells bound views about its changes (CollectionChanged with the key/value
''' pairs, PropertyChanged for Count, Item[], Keys and Values).
''' </summary>
Public Class ObservableDictionary(Of TKey, TValue)
    Implements IDictionary(Of TKey, TValue), INotifyCollectionChanged, INotifyPropertyChanged

    ''' <summary>
    ''' _Items holds every entry, and each mutating member below changes it before calling
    ''' OnChanged, so a handler that reads the dictionary during an event already sees the new
    ''' state.
    ''' </summary>
    Private ReadOnly _Items As New Dictionary(Of TKey, TValue)

    Public Event CollectionChanged As NotifyCollectionChangedEventHandler Implements INotifyCollectionChanged.CollectionChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Default Public Property Item(key As TKey) As TValue Implements IDictionary(Of TKey, TValue).Item
        Get
            ' A missing key throws KeyNotFoundException, as Dictionary does; TryGetValue is the
            ' non-throwing read.
            Return _Items(key)
        End Get
        Set(value As TValue)
            Dim oldValue As TValue = Nothing
            ' An existing key raises one Replace event carrying both the new and the old pair.
            If _Items.TryGetValue(key, oldValue) Then
                _Items(key) = value
                OnChanged(New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Replace,
                    New KeyValuePair(Of TKey, TValue)(key, value), New KeyValuePair(Of TKey, TValue)(key, oldValue)))
            Else
                ' A new key goes through Add, so listeners get an Add event rather than a Replace.
                Add(key, value)
            End If
        End Set
    End Property

    Public ReadOnly Property Keys As ICollection(Of TKey) Implements IDictionary(Of TKey, TValue).Keys
        Get
            ' This is the live key view of _Items. It changes with the dictionary but raises no
            ' events of its own.
            Return _Items.Keys
        End Get
    End Property

    Public ReadOnly Property Values As ICollection(Of TValue) Implements IDictionary(Of TKey, TValue).Values
        Get
            Return _Items.Values
        End Get
    End Property

    Public ReadOnly Property Count As Integer Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Count
        Get
            Return _Items.Count
        End Get
    End Property

    Public ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of KeyValuePair(Of TKey, TValue)).IsReadOnly
        Get
            Return False
        End Get
    End Property

    Public Sub Add(key As TKey, value As TValue) Implements IDictionary(Of TKey, TValue).Add
        ' Dictionary.Add throws ArgumentException for a duplicate key before OnChanged runs, so a
        ' failed add raises no event.
        _Items.Add(key, value)
        OnChanged(New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, New KeyValuePair(Of TKey, TValue)(key, value)))
    End Sub

    Public Sub Add(item As KeyValuePair(Of TKey, TValue)) Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Add
        Add(item.Key, item.Value)
    End Sub

    ''' <summary>Adds (or replaces) many pairs with a single Reset notification.</summary>
    Public Sub AddRange(items As IEnumerable(Of KeyValuePair(Of TKey, TValue)))
        ' The indexer is used here instead of Add, so a key repeated in items, or one already
        ' present, is overwritten and the last pair wins. For example, (a,1),(a,2) leaves a=2.
        For Each pair In items
            _Items(pair.Key) = pair.Value
        Next
        ' One Reset replaces the per-pair events and is raised even when items was empty.
        OnChanged(New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
    End Sub

    Public Function Remove(key As TKey) As Boolean Implements IDictionary(Of TKey, TValue).Remove
        Dim value As TValue = Nothing
        ' A missing key returns False without raising any event.
        If Not _Items.TryGetValue(key, value) Then Return False
        _Items.Remove(key)
        OnChanged(New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Remove, New KeyValuePair(Of TKey, TValue)(key, value)))
        Return True
    End Function

    Public Function Remove(item As KeyValuePair(Of TKey, TValue)) As Boolean Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Remove
        ' Only a pair whose key and value both match is removed. A key paired with a different
        ' value leaves the entry and returns False.
        Return Contains(item) AndAlso Remove(item.Key)
    End Function

    Public Sub Clear() Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Clear
        _Items.Clear()
        ' Reset is raised even when the dictionary was already empty.
        OnChanged(New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
    End Sub

    Public Function ContainsKey(key As TKey) As Boolean Implements IDictionary(Of TKey, TValue).ContainsKey
        Return _Items.ContainsKey(key)
    End Function

    Public Function TryGetValue(key As TKey, ByRef value As TValue) As Boolean Implements IDictionary(Of TKey, TValue).TryGetValue
        Return _Items.TryGetValue(key, value)
    End Function

    Public Function Contains(item As KeyValuePair(Of TKey, TValue)) As Boolean Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Contains
        ' Dictionary's pair Contains compares the stored value with the default equality comparer,
        ' not only the key.
        Return DirectCast(_Items, ICollection(Of KeyValuePair(Of TKey, TValue))).Contains(item)
    End Function

    Public Sub CopyTo(array() As KeyValuePair(Of TKey, TValue), arrayIndex As Integer) Implements ICollection(Of KeyValuePair(Of TKey, TValue)).CopyTo
        DirectCast(_Items, ICollection(Of KeyValuePair(Of TKey, TValue))).CopyTo(array, arrayIndex)
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of KeyValuePair(Of TKey, TValue)) Implements IEnumerable(Of KeyValuePair(Of TKey, TValue)).GetEnumerator
        Return _Items.GetEnumerator()
    End Function

    ''' <summary>
    ''' The untyped enumerator is private, so it is reachable only through IEnumerable, for example
    ''' by non-generic binding code.
    ''' </summary>
    Private Function GetEnumeratorUntyped() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _Items.GetEnumerator()
    End Function

    Private Sub OnChanged(e As NotifyCollectionChangedEventArgs)
        RaiseEvent CollectionChanged(Me, e)
        ' All four names are announced after every change, including a Replace that leaves Count
        ' the same. "Item[]" is the name WPF binding uses for indexer changes.
        For Each name In {"Count", "Item[]", "Keys", "Values"}
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Next
    End Sub
End Class
End Namespace
