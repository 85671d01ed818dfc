' Stand-in for the GaldeLio.Licensing5 licence system (not available): the design-time
' evaluation dialog. It asks whether to go on evaluating the unlicensed product or stop; it
' offers no licence install, since the stand-in has no licences.
Imports System.Windows

Namespace GaldeLio.Licensing5.WPF

    ''' <summary>
    ''' abort, cont and licensekey are other names for Exit, ContinueEvaluation and Install.
    ''' </summary>
    Public Enum EvaluationDialogResult
        [Exit] = 0
        abort = [Exit]
        ContinueEvaluation = 1
        cont = ContinueEvaluation
        Install = 2
        licensekey = Install
    End Enum

    Public Class EvaluationDialog

        Private ReadOnly _Monitor As RegistryEvaluationMonitor
        Private ReadOnly _ProductName As String

        Public Sub New(monitor As RegistryEvaluationMonitor, productName As String)
            _Monitor = monitor
            _ProductName = productName
        End Sub

        Public Function ShowDialog() As EvaluationDialogResult
            Dim answer = MessageBox.Show($"{_ProductName} is not licensed on this machine ({_Monitor?.EvaluationKeyName})." & vbCrLf & vbCrLf &
                                         "Continue evaluating it?", _ProductName, MessageBoxButton.YesNo, MessageBoxImage.Warning)
            Return If(answer = MessageBoxResult.Yes, EvaluationDialogResult.ContinueEvaluation, EvaluationDialogResult.Exit)
        End Function

    End Class

End Namespace
