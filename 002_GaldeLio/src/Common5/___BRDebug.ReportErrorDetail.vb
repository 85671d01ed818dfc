Namespace Common5
Partial Public Module ___BRDebug
    ''' <summary>
    ''' ReportError with an owner window, for a failure described by a text or a value (such as a
    ''' returned error code) rather than an exception. An exception argument still goes to the
    ''' exception overload, being more specific than Object.
    ''' </summary>
    Public Function ReportError(owner As Object, message As String, detail As Object, silentMode As Boolean, Optional topMost As Boolean = False) As String
        Dim detailText As String = If(detail?.ToString(), "")
        Return ReportError(owner, message & If(detailText = "", "", ": " & detailText), Nothing, silentMode, topMost)
    End Function
End Module
End Namespace
