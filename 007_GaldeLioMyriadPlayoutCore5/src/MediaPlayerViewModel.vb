Imports System.ComponentModel
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' One player as a player view shows it, with the database its items' details come from
''' </summary>
Public Class MediaPlayerViewModel
    Implements INotifyPropertyChanged, IDisposable

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private _MediaPlayer As MediaPlayerBase
    Public Property MediaPlayer As MediaPlayerBase
        Get
            Return _MediaPlayer
        End Get
        Set(value As MediaPlayerBase)
            ' Only a different reference, Nothing included, raises PropertyChanged; assigning the
            ' same player again leaves bound views undisturbed.
            If _MediaPlayer IsNot value Then
                _MediaPlayer = value
                NotifyPropertyChanged(NameOf(MediaPlayer))
            End If
        End Set
    End Property

    ''' <summary>
    ''' It has no change notification, so a view that reads it once does not see a later
    ''' replacement.
    ''' </summary>
    Public Property MyriadDatabase As MyriadDatabaseBase

    Public Sub New(player As MediaPlayerBase, database As MyriadDatabaseBase)
        MediaPlayer = player
        MyriadDatabase = database
    End Sub

    ''' <summary>
    ''' Dispose only drops references. Setting MediaPlayer to Nothing raises PropertyChanged, and
    ''' MediaPlayerViewBase reads the player through this DataContext on every timer tick, so its
    ''' progress controls fall back to zero. Nothing here stops or closes the player.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        MediaPlayer = Nothing
        MyriadDatabase = Nothing
    End Sub
End Class
