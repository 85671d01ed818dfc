Imports System.Collections.ObjectModel
Imports System.ComponentModel

''' <summary>
''' The stations a playout program shows, one view each, and the view on screen now. Windows bind
''' to the current station through ThisMyriadStationViewList.CurrentMyriadStationView.
''' </summary>
Public Class MyriadStationViewList
    Inherits ObservableCollection(Of MyriadStationView)

    ''' <summary>The program's station views.</summary>
    Public Shared ReadOnly Property ThisMyriadStationViewList As New MyriadStationViewList

    Private _CurrentMyriadStationView As MyriadStationView
    ''' <summary>The station view on screen, or Nothing before a station is shown.</summary>
    Public Property CurrentMyriadStationView As MyriadStationView
        Get
            Return _CurrentMyriadStationView
        End Get
        Set(value As MyriadStationView)
            If _CurrentMyriadStationView IsNot value Then
                _CurrentMyriadStationView = value
                OnPropertyChanged(New PropertyChangedEventArgs(NameOf(CurrentMyriadStationView)))
            End If
        End Set
    End Property

    ''' <summary>The view of the station, or Nothing when the program does not show it.</summary>
    Public Function FindStation(stationId As Integer) As MyriadStationView
        Return Me.FirstOrDefault(Function(v) v.StationId = stationId)
    End Function

    ''' <summary>
    ''' Puts the station on screen: its view (added when the program did not show it yet) becomes
    ''' the current one, holding the given station details.
    ''' </summary>
    Public Function ShowStation(stationId As Integer, stationInfo As Object) As MyriadStationView
        Dim view As MyriadStationView = FindStation(stationId)
        If view Is Nothing Then
            view = New MyriadStationView(stationId)
            Add(view)
        End If
        If stationInfo IsNot Nothing Then view.StationInfo = stationInfo
        CurrentMyriadStationView = view
        Return view
    End Function

    Protected Overrides Sub RemoveItem(index As Integer)
        Dim removed As MyriadStationView = Me(index)
        MyBase.RemoveItem(index)
        If removed Is _CurrentMyriadStationView Then CurrentMyriadStationView = Me.FirstOrDefault()
    End Sub

End Class

''' <summary>
''' One station a playout program shows: its id and the station details the program holds for it
''' (the database's station information, whose StationId and StationName windows bind to).
''' </summary>
Public Class MyriadStationView
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New(stationId As Integer)
        Me.StationId = stationId
    End Sub

    Public ReadOnly Property StationId As Integer

    Private _StationInfo As Object
    Public Property StationInfo As Object
        Get
            Return _StationInfo
        End Get
        Set(value As Object)
            If _StationInfo IsNot value Then
                _StationInfo = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(StationInfo)))
            End If
        End Set
    End Property

End Class
