' Hands the view's named progress, slider and waveform controls to the inherited properties on
' initialization, and turns a left click on the catcher border into play/pause.
Imports GaldeLio.MyriadMediaEngineCore5
Public Class MediaPlayerView
	Inherits MediaPlayerViewBase


	Private Sub Me_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
		Me.CurrentSectionControl = Me.currentSectionProgress
		Me.OverallProgressControl = Me.overallProgressSlider
		Me.WaveformControl = Me.WaveformDisplayControl
	End Sub

	Private Sub Button_Click(sender As Object, e As RoutedEventArgs)

	End Sub

	Private Async Sub ClickCatcherBorder_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles ClickCatcherBorder.MouseLeftButtonDown
		If MediaPlayerViewModel Is Nothing Then Exit Sub
		If MediaPlayerViewModel.MediaPlayer Is Nothing Then Exit Sub
		' Clicks are left alone when transport controls stay visible or nothing is loaded;
		' otherwise the toggle is reported as a user action.
		If Me.AlwaysShowTransportControls Then Exit Sub
		With MediaPlayerViewModel.MediaPlayer
			If Not .State.HasContent Then Exit Sub
			Await .PlayPauseAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User)
			e.Handled = True
		End With
	End Sub
End Class
