Namespace Connections.Responses

    ''' <summary>
    ''' The result of a call that gives back nothing but whether, and why, it failed.
    ''' </summary>
    Public Class VoidResult
        Inherits ResultBase
    End Class

End Namespace
