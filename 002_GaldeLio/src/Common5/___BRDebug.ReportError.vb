Namespace Common5
Partial Public Module ___BRDebug
    ''' <summary>
    ''' ReportError for a failure described by a text or a value rather than an exception, such as a
    ''' returned error code (used by the audio parts). An exception argument still goes to the
    ''' exception overload, being more specific than Object.
    ''' </summary>
    Public Function ReportError(message As String, detail As Object, Optional silentMode As Boolean = False) As String
        Return ReportError(Nothing, message, detail, silentMode)
    End Function
End Module
End Namespace
