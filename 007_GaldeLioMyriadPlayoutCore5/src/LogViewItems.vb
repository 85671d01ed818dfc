Imports System.Collections.ObjectModel
Imports GaldeLio.MyriadDatabaseCore5

''' <summary>
''' The rows a log view shows, with the one row that is highlit. The highlit row is kept by its
''' log item's sequence, so it follows the item when the rows are filled again.
''' </summary>
Public Class LogViewItems
    Inherits ObservableCollection(Of QaeLogItemViewModel)

    ''' <summary>
    ''' The highlit row changed (index -1: none)
    ''' </summary>
    Public Event HighlitItemChanged(viewItems As LogViewItems, index As Integer)

    Private _HighlitIndex As Integer = -1
    Private _HighlitSequence As LogItemSequence

    ''' <summary>
    ''' The index of the highlit row, -1 for none. Setting it highlights that row's item.
    ''' </summary>
    Public Property HighlitIndex As Integer
        Get
            Return _HighlitIndex
        End Get
        Set(value As Integer)
            If value < 0 OrElse value >= Count Then value = -1
            Dim item As QaeLogItemViewModel = If(value >= 0, Me(value), Nothing)
            _HighlitSequence = If(item?.LogItem Is Nothing, Nothing, item.LogItem.ItemSequence)
            SetHighlit(value)
        End Set
    End Property

    ''' <summary>
    ''' The highlit row's item, or Nothing
    ''' </summary>
    Public ReadOnly Property HighlitItem As QaeLogItemViewModel
        Get
            If _HighlitIndex < 0 OrElse _HighlitIndex >= Count Then Return Nothing
            Return Me(_HighlitIndex)
        End Get
    End Property

    ''' <summary>
    ''' The sequence of the highlit log item. Setting it highlights the row showing that item, or
    ''' none when no row shows it (the sequence is kept, and highlit once a row shows it).
    ''' </summary>
    Public Property HighlitSequence As LogItemSequence
        Get
            Return _HighlitSequence
        End Get
        Set(value As LogItemSequence)
            _HighlitSequence = value
            SetHighlit(IndexOfItemSequence(value))
        End Set
    End Property

    ''' <summary>
    ''' The index of the row showing the log item with that sequence, or -1
    ''' </summary>
    Public Function IndexOfItemSequence(itemSequence As LogItemSequence) As Integer
        If itemSequence.SequenceBase = 0 AndAlso itemSequence.Reference = 0 Then Return -1
        For index As Integer = 0 To Count - 1
            Dim logItem As LogItem = Me(index)?.LogItem
            If logItem IsNot Nothing AndAlso logItem.ItemSequence.Equals(itemSequence) Then Return index
        Next
        Return -1
    End Function

    ''' <summary>
    ''' The row showing the log item with that reference, or Nothing
    ''' </summary>
    Public Function ItemByReference(reference As Integer) As QaeLogItemViewModel
        Return Me.FirstOrDefault(Function(i) i?.LogItem IsNot Nothing AndAlso i.LogItem.Reference = reference)
    End Function

    ''' <summary>
    ''' Reports the highlit row again (after the rows were filled)
    ''' </summary>
    Public Sub TriggerHighlitItemChanged()
        SetHighlit(IndexOfItemSequence(_HighlitSequence), True)
    End Sub

    Private Sub SetHighlit(index As Integer, Optional alwaysReport As Boolean = False)
        For i As Integer = 0 To Count - 1
            If Me(i) IsNot Nothing Then Me(i).IsHighlit = (i = index)
        Next
        If index <> _HighlitIndex OrElse alwaysReport Then
            _HighlitIndex = index
            RaiseEvent HighlitItemChanged(Me, index)
        End If
    End Sub

End Class
