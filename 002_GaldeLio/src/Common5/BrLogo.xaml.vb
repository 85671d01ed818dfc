' Animates a bar logo with two storyboards stored in the PanelBars resources: a bounce that plays
' on load and from BounceLogo, and a finish that plays from FinishLogo. Both are started through
' the dispatcher at Background priority and begun as controllable, so the bounce can be stopped
' later. FinishStoryboardRunning is set when the finish starts and cleared by the completion
' handler, and it raises PropertyChanged so bindings can react.
Imports System.ComponentModel
Imports System.Windows

Namespace Common5

    ''' \brief Elite sixties style BR logo for Br VU
    Public Class BrLogo
        Implements INotifyPropertyChanged

        Private _FinishStoryboardRunning As Boolean

        ''' \en
        ''' Handles the bounce storyboard for when the synth loads
        ''' \_en
        Public Sub BounceLogo()
            ' Invoke blocks until the lambda has run on the UI thread, queued at Background
            ' priority behind layout and rendering work.
            PanelBars.Dispatcher.Invoke(
                        Windows.Threading.DispatcherPriority.Background,
                        Sub()
                            Dim BounceStoryboard As Media.Animation.Storyboard = PanelBars.FindResource("BounceStoryboard")
                            ' Passing True makes the storyboard controllable for this control,
                            ' which FinishLogo relies on to stop it.
                            BounceStoryboard.Begin(Me, True)
                        End Sub)
        End Sub

        ''' \en
        ''' Handles the finish storyboard for when the synth unloads
        ''' \_en
        Public Sub FinishLogo()
            ' The flag is raised before any animation changes, so listeners see the finish state
            ' even if stopping the bounce fails.
            FinishStoryboardRunning = True
            Dim bounceStoryboard As Media.Animation.Storyboard = PanelBars.FindResource("BounceStoryboard")
            ' Any exception from stopping is discarded, so the finish storyboard still starts.
            Try
                bounceStoryboard.Stop(Me)
            Catch ex As Exception

            End Try
            PanelBars.Dispatcher.Invoke(
                      Windows.Threading.DispatcherPriority.Background,
                      Sub()
                          Dim FinishStoryboard As Media.Animation.Storyboard = PanelBars.FindResource("FinishStoryboard")
                          FinishStoryboard.Begin(Me, True)
                      End Sub)
        End Sub

        Private Sub BrLogo_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded
            'fix bug of logo appearing weird on startup
            barElement1.Height = 0
            barElement2.Height = 0
            barElement3.Height = 0
            barElement4.Height = 0
            barElement5.Height = 0
            barElement6.Height = 0
            barElement7.Height = 0
            ' Every bar is at zero height before the bounce storyboard begins, so the animation
            ' starts from a known state.
            PanelBars.Dispatcher.Invoke(
                                 Windows.Threading.DispatcherPriority.Background,
                                 Sub()
                                     Dim BounceStoryboard As Media.Animation.Storyboard = PanelBars.FindResource("BounceStoryboard")
                                     BounceStoryboard.Begin(Me, True)
                                 End Sub)
        End Sub

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Protected Friend Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        ''' \brief boolean feedback for showing finish logo
        Public Property FinishStoryboardRunning As Boolean
            Get
                Return _FinishStoryboardRunning
            End Get
            Private Set(value As Boolean)
                ' The field is updated and a notification sent only on a real change, so setting
                ' the same value again raises no event.
                If Not _FinishStoryboardRunning.Equals(value) Then
                    _FinishStoryboardRunning = value
                    NotifyPropertyChanged("FinishStoryboardRunning")
                End If
            End Set
        End Property

        Private Sub FinishStoryboard_Completed(sender As Object, e As EventArgs)
            FinishStoryboardRunning = False
        End Sub
    End Class
End Namespace
