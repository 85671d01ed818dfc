' Wraps a StationAttribute with selection state for binding, such as a list of attributes the user
' can tick. Changing IsSelected or SelectedLevel first calls the optional callback passed to the
' constructor and then raises PropertyChanged; setting either property to its current value does
' neither. The callback field is left out of Newtonsoft.Json serialisation, so a deserialised
' instance has no callback until one is assigned.
Imports System.ComponentModel
Imports Newtonsoft.Json
Imports GaldeLio.MyriadCore5

Public Class SelectableStationAttribute
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Property Attribute As StationAttribute

    Public Sub New()

    End Sub

    Public Sub New(ByVal attribute As StationAttribute, isSelectedChanged As OnSelectedChangedDelegate)
        Me.Attribute = attribute
        OnSelectedChangedHandler = isSelectedChanged
    End Sub

    Public Delegate Sub OnSelectedChangedDelegate(ByVal sender As SelectableStationAttribute, ByVal newValue As Boolean)
    ''' <summary>
    ''' The owner's reaction to selection changes; it may be Nothing, in which case only
    ''' PropertyChanged is raised.
    ''' </summary>
    <JsonIgnore> Public OnSelectedChangedHandler As OnSelectedChangedDelegate
    Private _IsSelected As Boolean
    Private _SelectedLevel As Integer

    Public Property IsSelected As Boolean
        Get
            Return _IsSelected
        End Get
        Set(value As Boolean)
            If _IsSelected.Equals(value) = False Then
                _IsSelected = value
                If OnSelectedChangedHandler IsNot Nothing Then
                    ' The new value is already stored, so reading IsSelected inside the callback
                    ' gives the same value as newValue.
                    OnSelectedChangedHandler(Me, Me.IsSelected)
                End If
                NotifyPropertyChanged("IsSelected")
            End If
        End Set
    End Property

    Public Property SelectedLevel As Integer
        Get
            Return _SelectedLevel
        End Get
        Set(value As Integer)
            If _SelectedLevel.Equals(value) = False Then
                _SelectedLevel = value
                If OnSelectedChangedHandler IsNot Nothing Then
                    ' A level change also reports to the callback, passing the current IsSelected
                    ' value rather than the level, and then notifies both IsSelected and
                    ' SelectedLevel.
                    OnSelectedChangedHandler(Me, Me.IsSelected)
                End If
                NotifyPropertyChanged("IsSelected")
                NotifyPropertyChanged("SelectedLevel")
            End If
        End Set
    End Property

End Class
