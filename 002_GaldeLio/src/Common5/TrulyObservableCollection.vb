Imports System.Windows
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel


Namespace Common5
    ''' <summary>
    ''' Collection class that handles changes to items within the collection.  The basic 
    ''' <see cref="ObservableCollection(Of T)"/> only provides notifications when an item is added 
    ''' or removed from the list.  There's no support for when the properties of an item change.  
    ''' With this class, the collection changed event is raised when either an item is added or 
    ''' removed from the collection or a property on one of the items is changed.
    ''' </summary>
    ''' <typeparam name="T">Must implement the INotifyPropertyChanged type.</typeparam>
    ''' <remarks>The <see cref="ObservableCollection(Of T)"/> class provides a toolkit for working with collections of objects that implement the 
    ''' INotifyPropertyChanged interface.  This class allows one to subscribe to events in a collection, and have them notified when any two-way database binding/list control changes/updates its values.
    ''' 
    ''' Instead, using this FullyObservableVollection code instead, will ensure that changes in values of the objects (of type T) in the Full observable collection (not just 
    ''' adding/removing objects from the collection itself) will also trigger the INotifyPropertyChanged.CollectionChanged event to fire - so that two-way update binding databases/list 
    ''' controls can be notified of the change, and update/reflect the change in the UI as well.
    ''' </remarks>
    Public NotInheritable Class TrulyObservableCollection(Of T As INotifyPropertyChanged)
        Inherits ObservableCollection(Of T)

#Region "Public Events"

        ''' <summary>
        ''' Raised first, on whatever thread raised the item's PropertyChanged, before the Replace
        ''' notification is sent.
        ''' </summary>
        Public Event ItemPropertyChangedEvent As ItemPropertyChangedEventEventHandler
        Public Delegate Sub ItemPropertyChangedEventEventHandler(sender As Object, e As PropertyChangedEventArgs)

        ''' <summary>
        ''' Only ItemPropertyChanged raises this type, so a CollectionChanged handler can tell a
        ''' property refresh from a real replacement by testing the args type.
        ''' </summary>
        Public Class NotifyCollectionItemPropertyChangedEventArgs
            Inherits NotifyCollectionChangedEventArgs

            Public Sub New(action As NotifyCollectionChangedAction, newItem As Object, oldItem As Object, index As Integer)
                MyBase.New(action, newItem, oldItem, index)
            End Sub

        End Class

#End Region

#Region "Constructor"

        Public Sub New()
            MyBase.New()
            ' Listening to its own CollectionChanged hooks items however they arrive: Add, Insert,
            ' the indexer or the constructor.
            AddHandler CollectionChanged, AddressOf FullObservableCollectionCollectionChanged

        End Sub

        Public Sub New(pItems As IEnumerable(Of T))
            ' Me.New must come first so the handler is attached before MyBase.Add raises
            ' CollectionChanged for each item.
            Me.New()
            ' Nothing yields an empty collection.
            If pItems IsNot Nothing Then
                For Each item As T In pItems
                    MyBase.Add(item)
                Next
            End If
        End Sub

#End Region

#Region "Public Methods"

#End Region

#Region "Private Methods"

        Protected Overrides Sub ClearItems()
            ' The Reset notification carries no old items, so unhook them here.
            CheckReentrancy()
            For Each item As Object In Me.Items
                If item IsNot Nothing Then
                    RemoveHandler DirectCast(item, INotifyPropertyChanged).PropertyChanged, AddressOf ItemPropertyChanged
                End If
            Next
            MyBase.ClearItems()
        End Sub

        Private Sub FullObservableCollectionCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)

            If e.NewItems IsNot Nothing Then
                For Each item As Object In e.NewItems
                    ' Nothing items can be stored; they are skipped because they raise no
                    ' PropertyChanged.
                    If item IsNot Nothing Then
                        AddHandler DirectCast(item, INotifyPropertyChanged).PropertyChanged, AddressOf ItemPropertyChanged
                    End If
                Next
            End If
            If e.OldItems IsNot Nothing Then
                For Each item As Object In e.OldItems
                    If item IsNot Nothing Then
                        ' For the refresh Replace raised below, the new and old item are the same
                        ' object, so the add above and this remove cancel out and leave exactly
                        ' one subscription.
                        RemoveHandler DirectCast(item, INotifyPropertyChanged).PropertyChanged, AddressOf ItemPropertyChanged
                    End If
                Next
            End If
        End Sub

        Private Sub ItemPropertyChanged(sender As Object, e As PropertyChangedEventArgs)

            RaiseEvent ItemPropertyChangedEvent(sender, e)

            'Modify the original code to 'refresh' the collection when an item property changes
            Try
                ' The refresh uses the first index of the item. Any exception here or from a
                ' CollectionChanged handler is swallowed, so it never reaches the item's property
                ' setter.
                Dim args As New NotifyCollectionItemPropertyChangedEventArgs(NotifyCollectionChangedAction.Replace, sender, sender, MyBase.IndexOf(DirectCast(sender, T)))

                ' Without a WPF Application, for example in tests, the event is raised on the
                ' caller's thread.
                If Application.Current Is Nothing Then
                    Me.OnCollectionChanged(args)
                Else
                    ' Invoke is synchronous: a background thread waits until the UI thread has
                    ' raised the event, and on the UI thread it runs directly.
                    Application.Current.Dispatcher.Invoke(Sub() Me.OnCollectionChanged(args))
                End If
            Catch ex As Exception

            End Try
        End Sub

#End Region

    End Class

End Namespace
