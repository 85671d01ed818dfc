Imports System.ComponentModel

Namespace Stations

    ''' <summary>
    ''' What a station's views did last, for the other tiles to start from: the log item last
    ''' selected in its log view.
    ''' </summary>
    Public Class StationRecentInformation
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public Sub New(stationId As Integer)
            Me.StationId = stationId
        End Sub

        Public ReadOnly Property StationId As Integer

        ''' <summary>The log item last selected in the station's log view, or Nothing.</summary>
        Public ReadOnly Property LastLogViewSelectedItem As LogItem

        ''' <summary>Notes the log view's selection (Nothing when it has none).</summary>
        Public Sub SetLastLogViewSelectedItem(item As LogItem)
            _LastLogViewSelectedItem = item
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(LastLogViewSelectedItem)))
        End Sub

    End Class

End Namespace
