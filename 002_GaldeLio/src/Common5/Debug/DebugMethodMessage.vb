Imports System.Runtime.CompilerServices

Namespace Common5
''' <summary>
''' One method's run in the debug log: made on entering the method (the entry is written and the
''' lines that follow are indented), and ExitMethod writes the exit with its outcome.
''' </summary>
Public Class DebugMethodMessage

    Private ReadOnly _Method As String
    Private ReadOnly _Mode As Integer
    Private ReadOnly _File As String

    Public Sub New(method As String, mode As Integer, <CallerFilePath> Optional file As String = "", <CallerLineNumber> Optional line As Integer = 0)
        _Method = method
        _Mode = mode
        _File = file
        ___BRDebug.EnterMethod2(mode, "", method, file, line)
    End Sub

    ''' <summary>Writes the exit from the method with its outcome (info).</summary>
    Public Sub ExitMethod(info As String, <CallerLineNumber> Optional line As Integer = 0)
        ___BRDebug.ExitMethod2(_Mode, info, _Method, _File, line)
    End Sub

End Class
End Namespace
