Imports System.Collections.Specialized
Imports System.Runtime.Serialization

''' <summary>
''' The QAE's list of items, the first being the one on air. Changes are made under a lock and
''' reported through ListChanged, and the state changes of every item in the list are passed on
''' through QaeItemStateChangeEvent.
''' </summary>
<DataContract(Name:="qaeItems")>
Public Class QaeItems

    Private ReadOnly _Lock As New Object
    Private _Items As New List(Of QaeBaseItem)

    Public Event ListChanged(ByVal sender As QaeItems, ByVal e As NotifyCollectionChangedEventArgs)
    Public Event QaeItemStateChangeEvent(ByVal sender As QaeBaseItem, ByVal e As QaeBaseItem.StateChangeEventArgs)

    ''' <summary>
    ''' The items, first on air. Enumerate a copy (GetAllItems) where other threads may change
    ''' the list.
    ''' </summary>
    <DataMember(Name:="items")>
    Public Property Items As List(Of QaeBaseItem)
        Get
            Return _Items
        End Get
        Private Set(value As List(Of QaeBaseItem))
            ' Only the deserialiser replaces the list.
            _Items = If(value, New List(Of QaeBaseItem))
        End Set
    End Property

    Public ReadOnly Property List As List(Of QaeBaseItem)
        Get
            Return _Items
        End Get
    End Property

    ''' <summary>
    ''' The items as a remote client holds them (the same list)
    ''' </summary>
    Public ReadOnly Property Cart As List(Of QaeBaseItem)
        Get
            Return _Items
        End Get
    End Property

    Public ReadOnly Property Values As List(Of QaeBaseItem)
        Get
            Return _Items
        End Get
    End Property

    Public ReadOnly Property ItemsCount As Integer
        Get
            SyncLock _Lock
                Return _Items.Count
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' The item at index, or Nothing outside the list
    ''' </summary>
    Public Function GetItem(index As Integer) As QaeBaseItem
        SyncLock _Lock
            If index < 0 OrElse index >= _Items.Count Then Return Nothing
            Return _Items(index)
        End SyncLock
    End Function

    ''' <summary>
    ''' A copy of the list, safe to enumerate
    ''' </summary>
    Public Function GetAllItems() As List(Of QaeBaseItem)
        SyncLock _Lock
            Return _Items.ToList
        End SyncLock
    End Function

    Public Sub AddItem(item As QaeBaseItem)
        Dim index As Integer
        SyncLock _Lock
            index = _Items.Count
            _Items.Add(item)
        End SyncLock
        AddHandler item.StateChangeEvent, AddressOf Item_StateChangeEvent
        RaiseEvent ListChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, item, index))
    End Sub

    Public Sub RemoveItem(item As QaeBaseItem)
        Dim index As Integer
        SyncLock _Lock
            index = _Items.IndexOf(item)
            If index < 0 Then Return
            _Items.RemoveAt(index)
        End SyncLock
        RemoveHandler item.StateChangeEvent, AddressOf Item_StateChangeEvent
        RaiseEvent ListChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Remove, item, index))
    End Sub

    Public Sub ReplaceItemAt(index As Integer, newItem As QaeBaseItem)
        Dim oldItem As QaeBaseItem
        SyncLock _Lock
            oldItem = _Items(index)
            _Items(index) = newItem
        End SyncLock
        RemoveHandler oldItem.StateChangeEvent, AddressOf Item_StateChangeEvent
        AddHandler newItem.StateChangeEvent, AddressOf Item_StateChangeEvent
        RaiseEvent ListChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Replace, newItem, oldItem, index))
    End Sub

    Public Sub MoveItem(oldIndex As Integer, newIndex As Integer)
        Dim item As QaeBaseItem
        SyncLock _Lock
            item = _Items(oldIndex)
            _Items.RemoveAt(oldIndex)
            _Items.Insert(newIndex, item)
        End SyncLock
        RaiseEvent ListChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Move, item, newIndex, oldIndex))
    End Sub

    Public Sub ClearAll()
        Dim oldItems As List(Of QaeBaseItem)
        SyncLock _Lock
            oldItems = _Items.ToList
            _Items.Clear()
        End SyncLock
        For Each item In oldItems
            RemoveHandler item.StateChangeEvent, AddressOf Item_StateChangeEvent
        Next
        RaiseEvent ListChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
    End Sub

    Private Sub Item_StateChangeEvent(sender As QaeBaseItem, e As QaeBaseItem.StateChangeEventArgs)
        RaiseEvent QaeItemStateChangeEvent(sender, e)
    End Sub

End Class
