Namespace Connections.Responses

    ''' <summary>
    ''' A yes/no call result with a message: what the call made (e.g. a new file's name) when it
    ''' succeeded, why it failed otherwise.
    ''' </summary>
    Public Class SimpleResult
        Inherits ResultBase

        Public Sub New()
        End Sub

        Public Sub New(result As Boolean, message As String)
            Me.Result = result
            Me.Message = message
            If Not result Then FailMessage = message
        End Sub

        Public Sub New(ex As Exception)
            MyBase.New(ex)
            Message = ex?.Message
        End Sub

        Public Property Result As Boolean

        Public Property Message As String

    End Class

End Namespace
