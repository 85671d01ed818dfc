' Stand-in for the GaldeLio.Licensing5 licence system (not available): the evaluation monitor a
' design-time evaluation dialog reports on. It only keeps the product's evaluation key name.
Namespace GaldeLio.Licensing5.WPF

    Public Class RegistryEvaluationMonitor

        Public Sub New(evaluationKeyName As String)
            Me.EvaluationKeyName = evaluationKeyName
        End Sub

        Public ReadOnly Property EvaluationKeyName As String

    End Class

End Namespace
