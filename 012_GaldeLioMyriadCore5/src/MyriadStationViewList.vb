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
