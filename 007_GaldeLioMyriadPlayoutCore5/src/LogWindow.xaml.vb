' Code behind a WPF log display window: on load it sets the window's language from the thread's
' current culture and builds its title, Escape closes it, and after closing it gives focus back to
' its owner window.
Imports System.ComponentModel
Imports System.Windows

Imports GaldeLio.Common5.Metrics
Imports GaldeLio.Common5.WPF
Imports GaldeLio.MyriadCore5

Public Class LogWindow :  Implements INotifyPropertyChanged

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) _
                    Implements INotifyPropertyChanged.PropertyChanged

    Private _WindowWatcher As New WindowWatcher(Me)

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private Sub Me_Loaded(sender As Object, e As RoutedEventArgs) _
                        Handles Me.Loaded

        EnterMethod()

        ' Without this, WPF bindings format dates and numbers as en-US rather than in the user's
        ' culture.
        Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)

        Dim windowTitle = "Log Display Window"

        ' LogView is read here without a null check, so it must be set by the time the window
        ' loads. A negative StationId leaves the title without a station name.
        If LogView.StationId >= 0 Then
            ' If Log or StationInfo is missing, the null checks yield empty text and the title
            ' ends in " ()".
            windowTitle &= $" ({LogView?.Log?.StationInfo?.StationName})"
        End If

        Me.Title = windowTitle
        ExitMethod()
    End Sub


    ''' <summary>
    ''' Close the window if the ESCAPE key is pressed.
    ''' </summary>
    Private Sub Me_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) _
         Handles Me.KeyDown
        Select Case e.Key
            Case System.Windows.Input.Key.Escape
                Me.Close()
                ' Marking the key handled stops it from being routed any further once the window
                ' has closed.
                e.Handled = True

        End Select
    End Sub


    ''' <summary>
    ''' If the window has a parent set the focus back to that parent
    ''' </summary>
    Private Sub Me_Closed(sender As Object, e As EventArgs) _
                    Handles Me.Closed
        If Owner IsNot Nothing Then Owner?.Focus()
    End Sub

End Class
