' Provides bindable model objects: a set of clock assignments for a station, and the root node of
' a filter tree. Both classes raise PropertyChanged through a NotifyPropertyChanged helper, and
' their setters call it only when the new value differs from the stored one. ClockAssignmentSet
' marks itself edited whenever its item collection changes, and it finds the item for a given hour
' after passing that hour through a Storage conversion. FilterTreeRoot creates its item list
' lazily and clears it depth-first by asking each child to clear itself before emptying the list.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports GaldeLio.MyriadDatabaseCore5.Schedule

Public Class ClockAssignmentSet
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _SetReference As Integer
    Private _StationId As Integer
    Private _SetName As String
    Private _IsDefault As Boolean
    Private _IsEdited As Boolean

    ''' <summary>
    ''' Setters pass their property name as a string literal, so renaming a property also means
    ''' updating the string passed here.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#Region "Models Props"
    Public Property SetReference As Integer
        Get
            Return _SetReference
        End Get
        Set(value As Integer)
            If Not _SetReference.Equals(value) Then
                _SetReference = value
                NotifyPropertyChanged("SetReference")
            End If
        End Set
    End Property

    Public Property StationId As Integer
        Get
            Return _StationId
        End Get
        Set(value As Integer)
            If Not _StationId.Equals(value) Then
                _StationId = value
                NotifyPropertyChanged("StationId")
            End If
        End Set
    End Property

    Public Property SetName As String
        Get
            Return _SetName
        End Get
        Set(value As String)
            ' While the field is still Nothing, the assignment and the event always happen, even
            ' if value is also Nothing; this check also keeps Equals from being called on Nothing.
            If _SetName Is Nothing OrElse Not _SetName.Equals(value) Then
                _SetName = value
                NotifyPropertyChanged("SetName")
            End If
        End Set
    End Property

    Public Property IsDefault As Boolean
        Get
            Return _IsDefault
        End Get
        Set(value As Boolean)
            If Not _IsDefault.Equals(value) Then
                _IsDefault = value
                NotifyPropertyChanged("IsDefault")
            End If
        End Set
    End Property

    Public Property IsEdited As Boolean
        Get
            Return _IsEdited
        End Get
        Set(value As Boolean)
            If Not _IsEdited.Equals(value) Then
                _IsEdited = value
                NotifyPropertyChanged("IsEdited")
            End If
        End Set
    End Property

    ''' <summary>
    ''' WithEvents ties this collection to the CollectionChanged handler below. The field is created
    ''' once and exposed read-only, so the handler stays attached.
    ''' </summary>
    Private WithEvents _ClockAssignmentItems As ObservableCollection(Of ClockAssignmentItem) = New ObservableCollection(Of ClockAssignmentItem)
    Public ReadOnly Property ClockAssignmentItems As ObservableCollection(Of ClockAssignmentItem)
        Get
            Return _ClockAssignmentItems
        End Get
    End Property

    ''' <summary>
    ''' Any add, remove, move, replace or reset sets IsEdited to True, while changes to the scalar
    ''' properties or inside an item do not. Because the setter checks equality, IsEdited raises
    ''' PropertyChanged only on the first change until something sets it back to False.
    ''' </summary>
    Private Sub _ClockAssignmentItems_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) _
    Handles _ClockAssignmentItems.CollectionChanged
        IsEdited = True
    End Sub

    ''' <summary>
    ''' The hour is first passed through Storage's conversion and then compared with each item's
    ''' HourDateTimeUtc. The first match is returned, and if nothing matches the result is the
    ''' type's default.
    ''' </summary>
    Public Function GetHourAssignment(hourDateTime As Date) As ClockAssignmentItem
        hourDateTime = Storage.ConvertHourDateTimeToDefaultBaseHourDateTime(hourDateTime)

        Return ClockAssignmentItems.Where(Function(a) a.HourDateTimeUtc = hourDateTime).FirstOrDefault()
    End Function

#End Region
End Class

#Region "FilterCriteria" '11.17.2020 add filtering & search tree
Public Class FilterTreeRoot
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _Caption As String = "All Items"
    Private _Items As ObservableCollection(Of FilterItemBase)

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Property Caption As String
        Get
            Return _Caption
        End Get
        Set(value As String)
            If _Caption Is Nothing OrElse Not _Caption.Equals(value) Then
                _Caption = value
                NotifyPropertyChanged("Caption")
            End If
        End Set
    End Property

    Public Property Items As ObservableCollection(Of FilterItemBase)
        Get
            ' The list is created on first read, so callers get an empty list instead of Nothing.
            If _Items Is Nothing Then _Items = New ObservableCollection(Of FilterItemBase)
            Return _Items
        End Get
        Set(value As ObservableCollection(Of FilterItemBase))
            ' Equals here compares references. Assigning Nothing stores Nothing, and the next read
            ' of the getter replaces it with a new empty list.
            If _Items Is Nothing OrElse Not _Items.Equals(value) Then
                _Items = value
                NotifyPropertyChanged("Items")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Clearing goes depth-first: each non-Nothing child clears its own items before this list is
    ''' emptied.
    ''' </summary>
    Public Sub ClearItems()
        If Items IsNot Nothing Then
            For Each item In Items
                If item IsNot Nothing Then item.ClearItems()
            Next
            If Items IsNot Nothing Then Items.Clear()
        End If
    End Sub
End Class
#End Region
