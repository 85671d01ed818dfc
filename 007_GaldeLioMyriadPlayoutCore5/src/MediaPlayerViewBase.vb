Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' Base of the player views: the view's player (its MediaPlayerViewModel data context) and the
''' progress controls the view names, which are kept up to date with the player's position while
''' the view is loaded
''' </summary>
Public Class MediaPlayerViewBase
    Inherits UserControl

    Public Shared ReadOnly AlwaysShowTransportControlsProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(AlwaysShowTransportControls), GetType(Boolean), GetType(MediaPlayerViewBase), New PropertyMetadata(False))

    ''' <summary>
    ''' The play and stop buttons stay shown (clicking the view then does not play or pause)
    ''' </summary>
    Public Property AlwaysShowTransportControls As Boolean
        Get
            Return CBool(GetValue(AlwaysShowTransportControlsProperty))
        End Get
        Set(value As Boolean)
            SetValue(AlwaysShowTransportControlsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly OrientationProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(Orientation), GetType(Orientation), GetType(MediaPlayerViewBase), New PropertyMetadata(Orientation.Horizontal))
    Public Shared ReadOnly KnobSizeProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(KnobSize), GetType(Double), GetType(MediaPlayerViewBase), New PropertyMetadata(25.0))
    Public Shared ReadOnly RidgeThicknessProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(RidgeThickness), GetType(Double), GetType(MediaPlayerViewBase), New PropertyMetadata(1.0))
    Public Shared ReadOnly RequestJumpToMediaItemProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(RequestJumpToMediaItem), GetType(ICommand), GetType(MediaPlayerViewBase), New PropertyMetadata(Nothing))

    ''' <summary>How the view lays out its fader and buttons</summary>
    Public Property Orientation As Orientation
        Get
            Return CType(GetValue(OrientationProperty), Orientation)
        End Get
        Set(value As Orientation)
            SetValue(OrientationProperty, value)
        End Set
    End Property

    ''' <summary>The size of the fader knob</summary>
    Public Property KnobSize As Double
        Get
            Return CDbl(GetValue(KnobSizeProperty))
        End Get
        Set(value As Double)
            SetValue(KnobSizeProperty, value)
        End Set
    End Property

    ''' <summary>The thickness of the fader ridge</summary>
    Public Property RidgeThickness As Double
        Get
            Return CDbl(GetValue(RidgeThicknessProperty))
        End Get
        Set(value As Double)
            SetValue(RidgeThicknessProperty, value)
        End Set
    End Property

    ''' <summary>Asks the host to show the player's media item in the media views</summary>
    Public Property RequestJumpToMediaItem As ICommand
        Get
            Return CType(GetValue(RequestJumpToMediaItemProperty), ICommand)
        End Get
        Set(value As ICommand)
            SetValue(RequestJumpToMediaItemProperty, value)
        End Set
    End Property

    ''' <summary>Shows how far the current section (intro, main, extro) has played</summary>
    Public Property CurrentSectionControl As RangeBase
    ''' <summary>Shows how far the whole item has played</summary>
    Public Property OverallProgressControl As RangeBase
    ''' <summary>The waveform of the item</summary>
    Public Property WaveformControl As FrameworkElement

    Public ReadOnly Property MediaPlayerViewModel As MediaPlayerViewModel
        Get
            Return TryCast(DataContext, MediaPlayerViewModel)
        End Get
    End Property

    ''' <summary>The view's player (Nothing without one)</summary>
    Public ReadOnly Property MediaPlayer As MediaPlayerBase
        Get
            Return MediaPlayerViewModel?.MediaPlayer
        End Get
    End Property

    Private _Scrubbing As Boolean

    ''' <summary>
    ''' A press on the current-section progress (or one the view hands on) starts moving the
    ''' player's position: while the button is held, the position follows the pointer across the
    ''' view, whose width stands for the item's play range.
    ''' </summary>
    Protected Sub CurrentSectionControl_MouseDown(sender As Object, e As MouseButtonEventArgs)
        If MediaPlayer?.State Is Nothing OrElse Not MediaPlayer.State.HasContent Then Return
        _Scrubbing = CaptureMouse()
        SeekToPointer(e)
    End Sub

    Protected Sub CurrentSectionControl_MouseMove(sender As Object, e As MouseEventArgs)
        If _Scrubbing Then SeekToPointer(e)
    End Sub

    Protected Sub CurrentSectionControl_MouseUp(sender As Object, e As MouseButtonEventArgs)
        If Not _Scrubbing Then Return
        _Scrubbing = False
        ReleaseMouseCapture()
    End Sub

    Private Async Sub SeekToPointer(e As MouseEventArgs)
        Dim player As MediaPlayerBase = MediaPlayer
        If player Is Nothing OrElse ActualWidth <= 0 Then Return
        Dim percent As Double = Math.Max(0, Math.Min(100, 100 * e.GetPosition(Me).X / ActualWidth))
        Await player.SeekPercentAsync(percent, MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User)
    End Sub

    Private ReadOnly _PositionTimer As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(250)}

    Public Sub New()
        AddHandler _PositionTimer.Tick, AddressOf PositionTimer_Tick
        AddHandler Loaded, Sub() _PositionTimer.Start()
        AddHandler Unloaded, Sub() _PositionTimer.Stop()
    End Sub

    Private Sub PositionTimer_Tick(sender As Object, e As EventArgs)
        Dim state As MediaPlayerState = MediaPlayerViewModel?.MediaPlayer?.State
        Dim played As TimeSpan = If(state Is Nothing, TimeSpan.Zero, state.PlayedTimeActual)
        Dim remaining As TimeSpan = If(state Is Nothing, TimeSpan.Zero, state.RemainingTimeToExtro)
        Dim total As Double = (played + remaining).TotalSeconds
        Dim percent As Double = If(total <= 0, 0, 100 * played.TotalSeconds / total)
        If OverallProgressControl IsNot Nothing Then OverallProgressControl.Value = OverallProgressControl.Minimum + (OverallProgressControl.Maximum - OverallProgressControl.Minimum) * percent / 100
        If CurrentSectionControl IsNot Nothing AndAlso state IsNot Nothing Then
            CurrentSectionControl.Value = CurrentSectionControl.Minimum + (CurrentSectionControl.Maximum - CurrentSectionControl.Minimum) * state.SectionPercentPlayed / 100
        End If
    End Sub
End Class
