''' <summary>
''' Compact player view. Once initialized, it gives its base class the section-progress and waveform
''' controls. It then routes right-button presses, releases and right-held moves anywhere in the
''' view to the base class's current-section mouse handlers. Marking each event handled in the
''' preview phase keeps child controls from also handling it.
''' </summary>
Public Class MiniMediaPlayerView

  Private Sub Me_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
    MyBase.CurrentSectionControl = currentSectionProgress
    WaveformControl = WaveformDisplayControl
  End Sub

  Private Sub ThisMiniPlayerView_PreviewMouseRightButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles ThisMiniPlayerView.PreviewMouseRightButtonDown
    e.Handled = True
    CurrentSectionControl_MouseDown(sender, e)
  End Sub

  Private Sub ThisMiniPlayerView_PreviewMouseRightButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles ThisMiniPlayerView.PreviewMouseRightButtonUp
    e.Handled = True
    CurrentSectionControl_MouseUp(sender, e)
  End Sub

  Private Sub ThisMiniPlayerView_PreviewMouseMove(sender As Object, e As Input.MouseEventArgs) Handles ThisMiniPlayerView.PreviewMouseMove
    If e.RightButton = Input.MouseButtonState.Pressed Then
      e.Handled = True
      CurrentSectionControl_MouseMove(sender, e)
    End If
  End Sub

End Class
