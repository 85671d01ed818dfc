Imports System.ComponentModel
Imports System.Runtime.Serialization

''' <summary>
''' A note of a given type attached to a log or media item.
''' </summary>
<DataContract()>
Public Class ItemNote
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Writes the fields directly, so constructing a note raises no PropertyChanged.
    ''' </summary>
    Public Sub New(notes As String, noteType As NoteType.NotesTypeEnum)
        _Notes = notes
        _NoteType = noteType
    End Sub

    ''' <summary>
    ''' The database row of the note, 0 until it is saved.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    Public Property Reference As Integer

    Private _Notes As String
    ''' <summary>
    ''' EmitDefaultValue:=False leaves a Nothing note, like a Reference of 0, out of the serialised
    ''' form.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    Public Property Notes As String
        Get
            Return _Notes
        End Get
        Set(value As String)
            ' While _Notes is Nothing, every assignment notifies, even Nothing again. Otherwise
            ' String.Equals compares ordinally, so a change of case alone counts as a change.
            If _Notes Is Nothing OrElse Not _Notes.Equals(value) Then
                _Notes = value
                NotifyPropertyChanged("Notes")
            End If
        End Set
    End Property

    Private _NoteType As NoteType.NotesTypeEnum
    <DataMember(EmitDefaultValue:=False)>
    Public Property NoteType As NoteType.NotesTypeEnum
        Get
            Return _NoteType
        End Get
        Set(value As NoteType.NotesTypeEnum)
            If Not _NoteType.Equals(value) Then
                _NoteType = value
                NotifyPropertyChanged("NoteType")
            End If
        End Set
    End Property

    Public Overrides Function ToString() As String
        ' A note with no text shows as "" rather than Nothing.
        Return If(_Notes, "")
    End Function

End Class
