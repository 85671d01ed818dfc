Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Runtime.Serialization
Imports GaldeLio.MyriadDatabaseCore5.Media

Namespace Media
''' <summary>
''' A class to keep track of a single day of the week's kicks and shuffles for a single item type and attribute number on a particular radio station.
''' </summary>
Public Class DeckShiftPerDaySettings
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' The day of the week. Use 1 to 7 for Monday - Sunday, respectively.
    ''' </summary>
    ''' <returns>Returns this day's day of the week. Use 1 to 7 for Monday - Sunday, respectively.</returns>
    Public Property DayOfWeek As Integer
    ''' <summary>
    ''' Returns with the English day of the week's name.
    ''' </summary>
    ''' <returns>Returns with the English day of the week's name.</returns>
    Public ReadOnly Property DayOfWeekCaption As String
        Get
            ' Maps 1 to 7 onto Monday to Sunday and wraps larger values, so 8 gives Monday again.
            ' Mod keeps the sign, so 0 or a negative value gives an argument outside 1 to 7, which
            ' WeekdayName rejects.
            Return WeekdayName((DayOfWeek - 1) Mod 7 + 1, False, FirstDayOfWeek.Monday)
        End Get
    End Property
    ''' <summary>
    ''' An integer collection. Contains up to 24 items, one item for each hour of the day.
    ''' Each integer value represents the number of file downs to shuffle for each day.
    ''' </summary>
    ''' <returns>Returns with an array of integers that governs the number of files to kick shuffle for each hour of the day.</returns>
    Public Property ItemCount As ObservableCollection(Of Integer)
        Get
            Return _ItemCount
        End Get
        Set(value As ObservableCollection(Of Integer))
            ' Equals is reference equality here, so only a different collection raises ItemCount.
            ' Editing one hour in place is reported by the collection's own change events instead.
            If _ItemCount Is Nothing OrElse Not _ItemCount.Equals(value) Then
                _ItemCount = value
                NotifyPropertyChanged("ItemCount")
            End If
        End Set
    End Property
    Private _ItemCount As ObservableCollection(Of Integer)

    Public Sub New()
        ' Starts with 24 zero hours so the grid bindings ItemCount[0] to ItemCount[23] always
        ' resolve.
        If ItemCount Is Nothing OrElse ItemCount.Count < 24 Then
            Dim Values As List(Of Integer) = New List(Of Integer)
            For i As Integer = 0 To 23
                Values.Add(0)
            Next
            ItemCount = New ObservableCollection(Of Integer)(Values)
        End If
    End Sub

    <OnDeserializing>
    Friend Sub OnDeserializingMethod(context As StreamingContext)
        ' The collection may not exist yet during deserialization, hence the null-conditional.
        ItemCount?.Clear()
    End Sub

    <OnDeserialized>
    Friend Sub OnDeserializedMethod(context As StreamingContext)
    End Sub
End Class
End Namespace
