Imports System.Runtime.CompilerServices

Namespace Common5
Partial Public Module ___BRDebug

    ''' <summary>Writes an error line to the debug output.</summary>
    Public Sub DebugError(text As String)
        Append($"ERROR: {text}", DebugMode.Normal, DebugIndent.None)
    End Sub

End Module
End Namespace
