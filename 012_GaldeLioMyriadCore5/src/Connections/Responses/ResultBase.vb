Namespace Connections.Responses

    ''' <summary>
    ''' Common part of every call result handed between the Myriad modules (and sent as JSON over
    ''' SignalR): why a call failed, as a message, an exception, or both. A result with neither
    ''' reads as a success of the call itself; derived results add the value that was asked for.
    ''' </summary>
    Public Class ResultBase

        Public Sub New()
        End Sub

        Public Sub New(ex As Exception)
            Me.Exception = ex
        End Sub

        Public Sub New(failMessage As String, ex As Exception)
            Me.FailMessage = failMessage
            Me.Exception = ex
        End Sub

        ''' <summary>
        ''' The caller's own text telling why the call failed.
        ''' </summary>
        Public Property FailMessage As String

        Public Property Exception As Exception

        ''' <summary>
        ''' The exception's message, or Nothing when no exception was caught.
        ''' </summary>
        Public ReadOnly Property ExceptionMessage As String
            Get
                Return Exception?.Message
            End Get
        End Property

        ''' <summary>
        ''' The fail message when there is one, else the exception's message, else "". Callers test
        ''' it with &gt; "" to decide whether there is something to show.
        ''' </summary>
        Public Function FailOrExceptionMessage() As String
            If FailMessage > "" Then Return FailMessage
            Return If(ExceptionMessage, "")
        End Function

        Public Overrides Function ToString() As String
            Dim message As String = FailOrExceptionMessage()
            Return If(message > "", $"{Me.GetType.Name}: {message}", Me.GetType.Name)
        End Function

    End Class

End Namespace
