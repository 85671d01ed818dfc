' A WPF splash window that binds a progress message, fades in and out with two named storyboards
' and finally stops its own dispatcher. Members such as SplashInfo, FadeOut and the visibility
' methods run their work through a blocking Dispatcher.Invoke, so other threads can drive the
' window. The storyboard Completed handlers set one-way fade flags, and the Wait methods spin on
' DoEvents until those flags or the logo state change. LoadComplete depends on fading out,
' waiting, then shutting down in that order, whereas Close shuts down without any fade.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

Namespace Common5
Public Class MyriadSplashScreen
    Inherits Window
    Implements INotifyPropertyChanged
    Implements ISplashScreen

#Region " Window Watcher "
    ' Window Watcher
    Private ReadOnly _WindowWatcher As Metrics.WindowWatcher = New Metrics.WindowWatcher(Me)

#End Region

#Region "Implement INotifyPropertyChanged"
    ''' <summary>
    ''' Notified for SplashInfo, ShowTopMost, CurrentAction and the two fade flags. Only
    ''' CurrentAction raises it without checking for a change.
    ''' </summary>
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#End Region

#Region " SplashInfo "
    Private _SplashInfo As New SplashScreen.SplashInfoClass
    Public Property SplashInfo As SplashScreen.SplashInfoClass
        Get
            Return _SplashInfo
        End Get
        Set(value As SplashScreen.SplashInfoClass)
            ' The comparison and assignment execute on the window's dispatcher, and the caller
            ' waits for them. An equal value leaves the field as it is and sends no notification.
            Dispatcher.Invoke(Sub()
                                  If _SplashInfo Is Nothing OrElse Not SplashInfo.Equals(value) Then
                                      _SplashInfo = value
                                      NotifyPropertyChanged("SplashInfo")
                                  End If
                              End Sub)
        End Set
    End Property
#End Region

#Region " TopMost "

    Private _ShowTopMost As Boolean
    Public Property ShowTopMost As Boolean
        Get
            Return _ShowTopMost
        End Get
        Set(value As Boolean)
            If Not _ShowTopMost.Equals(value) Then
                _ShowTopMost = value
                ' Sets the window's Topmost with no marshalling, so callers must already be on the
                ' window's thread.
                Me.Topmost = value
                NotifyPropertyChanged("ShowTopMost")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Once content has rendered, applies the stored flag to Topmost again so the two agree after
    ''' the first render.
    ''' </summary>
    Private Sub MyriadSplashScreen_ContentRendered(sender As Object, e As System.EventArgs) Handles MyBase.ContentRendered
        ' TopMost
        Me.Topmost = Me.ShowTopMost
    End Sub

#End Region

#Region " AP Splash "
    ' Current Action
    Private _CurrentAction As String = "Loading..."
    Public Property CurrentAction As String
        Get
            Return _CurrentAction
        End Get
        Private Set(value As String)
            _CurrentAction = value
            ' The notification fires on every set, even for the same text.
            NotifyPropertyChanged("CurrentAction")

            ' Update the binding so that it is triggered
            Dispatcher.Invoke(Sub()
                                  ' Re-reads the bound value into the TextBlock on the dispatcher,
                                  ' so the display follows even when no distinct change is
                                  ' detected.
                                  CurrentActionTextBlock.GetBindingExpression(TextBlock.TextProperty).UpdateTarget()
                              End Sub)
            Try
                ' Processes pending messages so the text repaints while the caller continues.
                ' Exceptions from DoEvents are discarded.
                System.Windows.Forms.Application.DoEvents()
            Catch ex As Exception

            End Try
        End Set
    End Property

    ''' <summary>
    ''' The only public way to change the text, since the setter is private. For example, passing
    ''' "Connecting" replaces "Loading..." in the bound TextBlock.
    ''' </summary>
    Public Sub SetCurrentAction(ByVal action As String)
        CurrentAction = action
    End Sub

#End Region

#Region "Fade In"

    ''' <summary>
    ''' Kept private, so outside code has to pass an initial SplashInfo through the Friend
    ''' constructor.
    ''' </summary>
    Private Sub New()
        InitializeComponent()
    End Sub

    Friend Sub New(ByVal info As SplashScreen.SplashInfoClass)
        InitializeComponent()
        ___BRDebug.InitDebug(Nothing)
        ___BRDebug.EnterMethod2(DebugMode.Normal, "", ".ctor", "D:\Developer\Repos\Common5\Common5\Common5\Splash\MyriadSplashScreen.xaml.vb", 115)
        ' Uses the setter, so the value is assigned on the dispatcher only when it differs from
        ' the default instance.
        Me.SplashInfo = info
        ___BRDebug.ExitMethod2(DebugMode.Normal, "", ".ctor", "D:\Developer\Repos\Common5\Common5\Common5\Splash\MyriadSplashScreen.xaml.vb", 119)
    End Sub

    ''' <summary>
    ''' Applies the current thread's culture name as the window Language, which bindings here use
    ''' for formatting.
    ''' </summary>
    Private Sub MyriadSplashScreen_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded

        ' Language
        Me.Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)

    End Sub

    ' FadeInCompleted
    Private _FadeInCompleted As Boolean
    Public Property FadeInCompleted As Boolean
        Get
            Return _FadeInCompleted
        End Get
        Private Set(value As Boolean)
            If Not _FadeInCompleted.Equals(value) Then
                _FadeInCompleted = value
                NotifyPropertyChanged("FadeInCompleted")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Without a Handles clause, this fires only when hooked to the fade-in storyboard's Completed
    ''' event. Nothing else sets FadeInCompleted.
    ''' </summary>
    Private Sub FadeInStoryboard_Completed(sender As Object, e As System.EventArgs)
        FadeInCompleted = True
    End Sub

    ''' <summary>
    ''' Spins with DoEvents until FadeInCompleted is True, and never returns if the fade-in never
    ''' completes.
    ''' </summary>
    Public Sub WaitForFadeInToComplete()

        While Not _FadeInCompleted
            Try
                System.Windows.Forms.Application.DoEvents()
            Catch ex As Exception

            End Try
        End While

    End Sub
#End Region

#Region "Fade Out"

    Public Sub FadeOut()

        'stop the fade in storyboard
        Dispatcher.Invoke(Sub()
                              Dim sb As Media.Animation.Storyboard = CType(Me.FindResource("FadeInStoryboard"), Media.Animation.Storyboard)
                              Try
                                  ' Ignores any exception from stopping the fade-in so that the
                                  ' fade-out begins regardless. A missing resource name makes
                                  ' FindResource throw.
                                  sb.Stop(Me)
                              Catch ex As Exception

                              End Try
                              sb = CType(Me.FindResource("FadeOutStoryboard"), Media.Animation.Storyboard)
                              ' Starts the fade-out as controllable on this window. Its Completed
                              ' handler sets the flag that the wait methods check.
                              sb.Begin(Me, True)
                          End Sub)

    End Sub

    ' FadeOutCompleted
    Private _FadeOutCompleted As Boolean
    Public Property FadeOutCompleted As Boolean
        Get
            Return _FadeOutCompleted
        End Get
        Private Set(value As Boolean)
            If Not _FadeOutCompleted.Equals(value) Then
                _FadeOutCompleted = value
                NotifyPropertyChanged("FadeOutCompleted")
            End If
        End Set
    End Property

    Private Sub FadeOutStoryboard_Completed(sender As Object, e As System.EventArgs)
        ' Runs only when attached to the fade-out's Completed event. The flag is never cleared, so
        ' any wait after the first fade-out returns immediately.
        FadeOutCompleted = True
    End Sub

    Public Sub WaitForFadeOutToComplete()

        While Not _FadeOutCompleted
            Try
                System.Windows.Forms.Application.DoEvents()
            Catch ex As Exception

            End Try
        End While

    End Sub
#End Region

#Region "BR Logo"

    Public Sub FinishLogo()
        BrLogoControl.FinishLogo()
    End Sub

    Public Sub WaitForFinishLogoToComplete()

        ' Loops with DoEvents while the logo control reports FinishStoryboardRunning, and returns
        ' immediately if it is already False.
        While BrLogoControl.FinishStoryboardRunning
            Try
                System.Windows.Forms.Application.DoEvents()
            Catch ex As Exception

            End Try
        End While

    End Sub

#End Region

    Public Sub LoadComplete() Implements ISplashScreen.LoadComplete

        'make sure the fade completes before shutting down

        FadeOut()
        ' Stopping the dispatcher before this wait ends would cut the fade-out short.
        WaitForFadeOutToComplete()


        ' Stops the owning dispatcher's message loop. Invoke-based members cannot run their work
        ' afterwards.
        Dispatcher.InvokeShutdown()


    End Sub

    ''' <summary>
    ''' Shadows the base Close, so callers using this type or ISplashScreen get an immediate
    ''' shutdown with no fade. Callers holding a Window reference still get Window.Close.
    ''' </summary>
    Public Shadows Sub Close() Implements ISplashScreen.Close
        Dispatcher.InvokeShutdown()
    End Sub

    Public Sub MakeInvisible() Implements ISplashScreen.MakeInvisible
        Dispatcher.Invoke(Sub()
                              ' Dispatched so that any thread can hide the window; MakeVisible
                              ' shows it again.
                              Me.Visibility = Visibility.Hidden
                          End Sub)

    End Sub

    Public Sub MakeVisible() Implements ISplashScreen.MakeVisible
        Dispatcher.Invoke(Sub()
                              Me.Visibility = Visibility.Visible
                          End Sub)
    End Sub

End Class
End Namespace
