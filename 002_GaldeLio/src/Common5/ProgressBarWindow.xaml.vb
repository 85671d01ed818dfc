Imports System.Windows

Namespace Common5
''' <summary>
''' Shows the progress of a job (a ProgressClass): its current action and, when the job shows
''' them, every action with its own progress and outcome. Cancel asks the job to stop; the job's
''' owner closes the window when the job is done.
''' </summary>
Public Class ProgressBarWindow

    ''' <summary>The job shown.</summary>
    Public ReadOnly Property Progress As ProgressClass

    ''' <summary>Shows a new job, which the caller fills in through Progress.</summary>
    Public Sub New()
        Me.New(New ProgressClass)
    End Sub

    Public Sub New(progress As ProgressClass)
        InitializeComponent()
        Me.Progress = progress
        DataContext = progress
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        Progress.Cancel = True
        CancelButton.IsEnabled = False
    End Sub

End Class
End Namespace
