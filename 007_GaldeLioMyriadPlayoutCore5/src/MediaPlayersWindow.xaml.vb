' Hosts a MediaPlayersViewControl in its own window. The constructor gives the control the engine
' and starts it, Loaded removes the control boxes once, and Closed stops the tile and detaches the
' engine.
Imports System.ComponentModel
Public Class MediaPlayersWindow
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private _MediaEngine As MediaEngine
    Public Sub New(engine As MediaEngine)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _MediaEngine = engine

        ' The engine must be set before StartTile, because the control skips building view models
        ' when it has no engine.
        MediaPlayersViewControl.MediaEngine = engine
        MediaPlayersViewControl.StartTile()
    End Sub

    Private _BoxesRemoved As Boolean = False

    Private Sub Me_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded
        Me.Language = System.Windows.Markup.XmlLanguage.GetLanguage(Threading.Thread.CurrentThread.CurrentCulture.Name)
        If Not _BoxesRemoved Then
            _BoxesRemoved = True
            HelperWpf.RemoveWindowControlBoxes(Me)
        End If
    End Sub


    Private Sub MediaPlayersWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        MediaPlayersViewControl.StopTile(True)
        ' Clearing the engine detaches the control's configuration-updated handler, so later
        ' updates no longer rebuild anything.
        MediaPlayersViewControl.MediaEngine = Nothing
    End Sub
End Class
