Namespace Connections.Responses

    Public Class IntegerResult
        Inherits ResultBase

        Public Sub New()
        End Sub

        Public Sub New(result As Integer)
            Me.Result = result
        End Sub

        ''' <summary>
        ''' Keeps the result beside the fail message with no exception, so FailOrExceptionMessage
        ''' gives this message when it is not empty.
        ''' </summary>
        Public Sub New(result As Integer, failMessage As String)
            MyBase.New(failMessage, Nothing)
            Me.Result = result
        End Sub

        Public Property Result As Integer

    End Class

End Namespace
