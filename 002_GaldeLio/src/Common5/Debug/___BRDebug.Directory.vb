Imports System.Runtime.CompilerServices

Namespace Common5
Partial Public Module ___BRDebug

    ''' <summary>Enters the calling method at the Normal debug level.</summary>
    Public Sub EnterMethod2(<CallerMemberName> Optional method As String = "", <CallerFilePath> Optional file As String = "", <CallerLineNumber> Optional line As Integer = 0)
        EnterMethod2(DebugMode.Normal, "", method, file, line)
    End Sub

    ''' <summary>Leaves the calling method at the Normal debug level.</summary>
    Public Sub ExitMethod2(<CallerMemberName> Optional method As String = "", <CallerFilePath> Optional file As String = "", <CallerLineNumber> Optional line As Integer = 0)
        ExitMethod2(DebugMode.Normal, "", method, file, line)
    End Sub

    ''' <summary>Writes an error line to the debug output.</summary>
    Public Sub DebugError(text As String)
        Append($"ERROR: {text}", DebugMode.Normal, DebugIndent.None)
    End Sub

End Module
End Namespace
