Namespace Connections.Responses

    ''' <summary>
    ''' A call result carrying a value of type T. On failure Result is Nothing unless the caller
    ''' hands back a partial value with its message or exception.
    ''' </summary>
    Public Class ObjectResult(Of T)
        Inherits ResultBase

        Public Sub New()
        End Sub

        Public Sub New(result As T)
            Me.Result = result
        End Sub

        Public Sub New(ex As Exception)
            MyBase.New(ex)
        End Sub

        Public Sub New(failMessage As String, ex As Exception)
            MyBase.New(failMessage, ex)
        End Sub

        Public Sub New(result As T, failMessage As String)
            MyBase.New(failMessage, Nothing)
            Me.Result = result
        End Sub

        Public Sub New(result As T, ex As Exception)
            MyBase.New(ex)
            Me.Result = result
        End Sub

        Public Property Result As T

    End Class

End Namespace
