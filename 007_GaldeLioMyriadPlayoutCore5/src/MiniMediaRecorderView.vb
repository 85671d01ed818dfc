''' <summary>
''' A recorder in the mini players view: its name and state, laid out like the mini player views
''' </summary>
Public Class MiniMediaRecorderView
    Inherits MediaPlayerViewBase

    Public Sub New()
        Dim caption As New TextBlock With {.TextTrimming = TextTrimming.CharacterEllipsis, .Margin = New Thickness(2)}
        caption.SetBinding(TextBlock.TextProperty, New Binding(NameOf(MediaRecorderViewModel.MediaRecorder)))
        Content = New Border With {.BorderThickness = New Thickness(1), .BorderBrush = Brushes.Gray, .Child = caption}
    End Sub
End Class
