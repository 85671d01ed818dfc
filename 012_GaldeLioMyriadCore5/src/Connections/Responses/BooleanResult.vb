Namespace Connections.Responses

    ''' <summary>
    ''' A yes/no call result. A result built from an exception alone is False.
    ''' </summary>
    Public Class BooleanResult
        Inherits ResultBase

        Public Sub New()
        End Sub

        Public Sub New(result As Boolean)
            Me.Result = result
        End Sub

        Public Sub New(result As Boolean, failMessage As String)
            MyBase.New(failMessage, Nothing)
            Me.Result = result
        End Sub

        Public Sub New(result As Boolean, ex As Exception)
            MyBase.New(ex)
            Me.Result = result
        End Sub

        Public Sub New(ex As Exception)
            MyBase.New(ex)
        End Sub

        Public Property Result As Boolean

        ''' <summary>
        ''' A new True result on each read, so a caller that sets its FailMessage changes no other
        ''' caller's result.
        ''' </summary>
        Public Shared ReadOnly Property TrueResult As BooleanResult
            Get
                Return New BooleanResult(True)
            End Get
        End Property

        Public Shared ReadOnly Property FalseResult As BooleanResult
            Get
                Return New BooleanResult(False)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return $"{Result} {FailOrExceptionMessage()}".TrimEnd
        End Function

    End Class

End Namespace
