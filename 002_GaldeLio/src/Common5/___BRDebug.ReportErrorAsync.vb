Namespace Common5
Partial Public Module ___BRDebug

    ''' <summary>
    ''' ReportError on the thread pool, for a caller that must not wait while the user reads the
    ''' message (the playout engine's timing pass).
    ''' </summary>
    Public Function ReportErrorAsync(message As String, Optional ex As Exception = Nothing, Optional silentMode As Boolean = False) As Task(Of String)
        Return Task.Run(Function() ReportError(message, ex, silentMode))
    End Function

End Module
End Namespace
