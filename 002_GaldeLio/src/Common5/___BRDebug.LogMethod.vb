Imports System.Runtime.CompilerServices

Namespace Common5
Partial Public Module ___BRDebug
    ''' <summary>
    ''' Traces the entry of the calling method at the Normal mode (the media engine's hub calls).
    ''' </summary>
    Public Sub LogMethod(<CallerMemberName> Optional method As String = "", <CallerFilePath> Optional file As String = "", <CallerLineNumber> Optional line As Integer = 0)
        EnterMethod2(DebugMode.Normal, "", method, file, line)
    End Sub

    ''' <summary>
    ''' Traces the exit of the calling method at the Normal mode, with what it ends with.
    ''' </summary>
    Public Sub LogMethodExit(Optional info As String = "", <CallerMemberName> Optional method As String = "", <CallerFilePath> Optional file As String = "", <CallerLineNumber> Optional line As Integer = 0)
        ExitMethod2(DebugMode.Normal, info, method, file, line)
    End Sub

    ''' <summary>
    ''' A trace line naming the calling method.
    ''' </summary>
    Public Sub tracelog(<CallerMemberName> Optional method As String = "")
        Append(method, DebugMode.Normal, DebugIndent.None)
    End Sub

    ''' <summary>
    ''' A trace line of the text, with {0}, {1} … filled from args.
    ''' </summary>
    Public Sub tracelog(format As String, ParamArray args As Object())
        Append(If(args Is Nothing OrElse args.Length = 0, format, String.Format(format, args)), DebugMode.Normal, DebugIndent.None)
    End Sub

End Module

''' <summary>
''' The error report under the name the recorder calls it by.
''' </summary>
Public Module brLog
    Public Function Report(message As String, detail As Object, Optional silentMode As Boolean = False) As String
        Return ___BRDebug.ReportError(message, detail, silentMode)
    End Function
End Module
End Namespace
