Namespace Connections.Responses

    Public Class StringResult
        Inherits ResultBase

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Sets only Result, leaving FailMessage and Exception Nothing, so FailOrExceptionMessage
        ''' returns "".
        ''' </summary>
        Public Sub New(result As String)
            Me.Result = result
        End Sub

        Public Property Result As String

    End Class

End Namespace
