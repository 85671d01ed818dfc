Imports System.Collections.ObjectModel

''' <summary>
''' The players a players view shows, first to last
''' </summary>
Public Class MediaPlayersViewModel
    Implements IDisposable

    Public ReadOnly Property Players As New ObservableCollection(Of MediaPlayerViewModel)

    ''' <summary>
    ''' Lets the players go, so their views no longer follow them
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each player In Players.ToList()
            player?.Dispose()
        Next
        Players.Clear()
    End Sub
End Class
