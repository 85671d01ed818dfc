Imports System.Runtime.Serialization

''' <summary>
''' Node in a category tree: each instance owns its child nodes in Categories and keeps them ordered
''' by Description whenever the list is replaced or changed. Every property except IsExpanded is a
''' DataMember, so expansion state is not serialized.
''' </summary>
<DataContract()>
<DebuggerDisplay("Ref:{Reference}, Name:'{Description}'")>
Public Class Category

    Implements System.ComponentModel.INotifyPropertyChanged
    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
    End Sub

    Private _IsExpanded As Boolean
    Property IsExpanded As Boolean
        Get
            Return _IsExpanded
        End Get
        Set(value As Boolean)
            ' Each setter in this class raises PropertyChanged only when the stored value actually
            ' changes, so assigning the same value again causes no binding refresh.
            If Not _IsExpanded.Equals(value) Then
                _IsExpanded = value
                NotifyPropertyChanged("IsExpanded")
            End If
        End Set
    End Property

    Private _IndentLevel As Integer
    <DataMember()>
    Property IndentLevel As Integer
        Get
            Return _IndentLevel
        End Get
        Set(value As Integer)
            If Not _IndentLevel.Equals(value) Then
                _IndentLevel = value
                NotifyPropertyChanged("IndentLevel")
            End If
        End Set
    End Property

    ''' <summary>
    ''' WithEvents ties _Categories_CollectionChanged to whichever collection this field holds, so
    ''' assigning a new collection through the setter moves the handler from the old instance to the
    ''' new one.
    ''' </summary>
    Private WithEvents _Categories As New ObjectModel.ObservableCollection(Of Category)
    <DataMember()>
    Property Categories As ObjectModel.ObservableCollection(Of Category)
        Get
            Return _Categories
        End Get
        Set(value As ObjectModel.ObservableCollection(Of Category))
            ' ObservableCollection does not override Equals, so this is a reference check and
            ' reassigning the same instance does nothing. The Is Nothing test lets the first
            ' assignment through when the field is empty, as after data-contract deserialization,
            ' which skips field initializers.
            If _Categories Is Nothing OrElse Not _Categories.Equals(value) Then
                _Categories = value
                ' A newly assigned collection is reordered in place at once, so callers may hand
                ' over children in any order.
                SortCategories()
                NotifyPropertyChanged("Categories")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Walks the tree depth-first, parent before children. For a root with children A (holding A1)
    ''' and B, the result is root, A, A1, B.
    ''' </summary>
    Function GetSelfAndChildren() As List(Of Category)
        Dim retVal As New List(Of Category)
        retVal.Add(Me)
        For Each child In Categories
            Dim childCategories = child.GetSelfAndChildren
            If childCategories IsNot Nothing Then retVal.AddRange(childCategories)
        Next
        Return retVal
    End Function

    Private _Reference As Integer
    <DataMember()>
    Property Reference As Integer
        Get
            Return _Reference
        End Get
        Set(value As Integer)
            If Not _Reference.Equals(value) Then
                _Reference = value
                NotifyPropertyChanged("Reference")
            End If
        End Set
    End Property

    Private _ParentReference As Integer
    <DataMember()>
    Property ParentReference As Integer
        Get
            Return _ParentReference
        End Get
        Set(value As Integer)
            If Not _ParentReference.Equals(value) Then
                _ParentReference = value
                NotifyPropertyChanged("ParentReference")
            End If
        End Set
    End Property

    Private _SortKey As Integer
    <DataMember()>
    Property SortKey As Integer
        Get
            Return _SortKey
        End Get
        Set(value As Integer)
            If Not _SortKey.Equals(value) Then
                _SortKey = value
                NotifyPropertyChanged("SortKey")
            End If
        End Set
    End Property

    Private _Description As String
    <DataMember()>
    Property Description As String
        Get
            Return _Description
        End Get
        Set(value As String)
            ' When the stored value is Nothing, even assigning Nothing again raises a
            ' notification.
            If _Description Is Nothing OrElse Not _Description.Equals(value) Then
                _Description = value
                NotifyPropertyChanged("Description")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set for the duration of SortCategories so that the Move calls it makes do not re-enter the
    ''' CollectionChanged handler and trigger another sort.
    ''' </summary>
    Private _IsSorting As Boolean

    Private Sub SortCategories()
        If Categories IsNot Nothing Then

            Dim sortedCategories = Me.Categories.ToList
            ' Children are ordered by Description only; SortKey is stored but not consulted here.
            ' String.Compare is culture-sensitive and places Nothing before any text.
            sortedCategories.Sort(Function(a, b) String.Compare(a.Description, b.Description))
            _IsSorting = True
            Try
                For i = 0 To sortedCategories.Count - 1
                    Dim j = i
                    ' Selection-style reorder using Move, so bound views see moves rather than a
                    ' reset. For C, A, B sorted to A, B, C: i=0 finds A at j=1 and moves it to 0,
                    ' giving A, C, B; i=1 finds B at j=2, giving A, B, C; i=2 needs no move.
                    While Not ReferenceEquals(_Categories(j), sortedCategories(i))
                        j += 1
                    End While
                    If j <> i Then _Categories.Move(j, i)
                Next
            Finally
                ' Reset in Finally so a failed sort cannot leave change handling switched off.
                _IsSorting = False
            End Try

        End If
    End Sub

    Private Sub _Categories_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles _Categories.CollectionChanged
        ' Ignores the moves raised by SortCategories itself.
        If _IsSorting Then Return
        Dim context = Threading.SynchronizationContext.Current
        If context IsNot Nothing Then
            ' Posting defers the sort until the current change notification has finished, so the
            ' collection is not reordered while its CollectionChanged handlers are still running.
            context.Post(Sub(state) SortCategories(), Nothing)
        Else
            SortCategories()
        End If
        ' Raised after every outside add, remove or replace, even though the collection instance
        ' is unchanged, so bindings on Categories refresh.
        NotifyPropertyChanged("Categories")
    End Sub
End Class
