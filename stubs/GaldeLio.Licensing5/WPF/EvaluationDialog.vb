' Stand-in for the GaldeLio.Licensing5 licence system (not available): the design-time
' evaluation dialog. The stand-in has no licences and no evaluation period, so it only says the
' product is not licensed and always answers Exit: the licence check stays in force.
Imports System.Windows

Namespace GaldeLio.Licensing5.WPF

    ''' <summary>
    ''' abort, cont/Continue and licensekey/Load are other names for Exit, ContinueEvaluation and
    ''' Install.
    ''' </summary>
    Public Enum EvaluationDialogResult
        [Exit] = 0
        abort = [Exit]
        ContinueEvaluation = 1
        cont = ContinueEvaluation
        [Continue] = ContinueEvaluation
        Install = 2
        licensekey = Install
        Load = Install
    End Enum

    Public Class EvaluationDialog

        Private ReadOnly _Monitor As RegistryEvaluationMonitor
        Private ReadOnly _ProductName As String

        Public Sub New(monitor As RegistryEvaluationMonitor, productName As String)
            _Monitor = monitor
            _ProductName = productName
        End Sub

        Public Function ShowDialog() As EvaluationDialogResult
            MessageBox.Show($"{_ProductName} is not licensed on this machine ({_Monitor?.EvaluationKeyName}), and no evaluation is available.",
                            _ProductName, MessageBoxButton.OK, MessageBoxImage.Warning)
            Return EvaluationDialogResult.Exit
        End Function

    End Class

End Namespace
