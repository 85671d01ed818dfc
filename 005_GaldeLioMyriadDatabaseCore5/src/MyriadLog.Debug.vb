Imports System.Runtime.CompilerServices
Imports GaldeLio.Common5

' The short debug-log calls of the log's methods. Each hands on to ___BRDebug, naming the calling
' method, so they write to the same trace as the rest of the database code.
Partial Public Class MyriadLog

    ''' <summary>The trace level of the _Debug… calls; a method sets it before it enters.</summary>
    Private _DebugMode As DebugMode = DebugMode.Normal

    Private Sub _DebugEnterMethod(info As String, <CallerMemberName> Optional method As String = "", <CallerFilePath> Optional file As String = "", <CallerLineNumber> Optional line As Integer = 0)
        ___BRDebug.EnterMethod2(_DebugMode, info, method, file, line)
    End Sub

    Private Sub _DebugExitMethod(info As String, <CallerMemberName> Optional method As String = "", <CallerFilePath> Optional file As String = "", <CallerLineNumber> Optional line As Integer = 0)
        ___BRDebug.ExitMethod2(_DebugMode, info, method, file, line)
    End Sub

    ''' <summary>Appends a line at the given level, or at the method's _DebugMode.</summary>
    Private Sub _DebugAppend(text As String, Optional mode As DebugMode = DebugMode.Off)
        ___BRDebug.Append(text, If(mode = DebugMode.Off, _DebugMode, mode))
    End Sub

    Private Function _DebugReportError(message As String, ex As Exception, silentMode As Boolean) As String
        Return ___BRDebug.ReportError(message, ex, silentMode)
    End Function

    Private Function _ReportError(message As String, ex As Exception, silentMode As Boolean) As String
        Return ___BRDebug.ReportError(message, ex, silentMode)
    End Function

    ''' <summary>Reports a failure that has a reason rather than an exception.</summary>
    Private Function _ReportError(message As String, reason As String, silentMode As Boolean) As String
        Return ___BRDebug.ReportError(message, reason, silentMode)
    End Function

    ''' <summary>A detail line, named after the calling method.</summary>
    Private Sub _D(text As String, <CallerMemberName> Optional method As String = "")
        ___BRDebug.Append($"{method}: {text}")
    End Sub

    ''' <summary>A progress message of the calling method.</summary>
    Private Sub _DM(Optional text As String = "", <CallerMemberName> Optional method As String = "")
        ___BRDebug.Append($"{method}: {text}")
    End Sub

    ''' <summary>A progress message of the calling method at the given level.</summary>
    Private Sub _DM(mode As Integer, text As String, <CallerMemberName> Optional method As String = "")
        ___BRDebug.Append($"{method}: {text}", mode)
    End Sub

    ''' <summary>Traces the calling method's exit, with its result.</summary>
    Private Sub _DE(info As String, <CallerMemberName> Optional method As String = "", <CallerFilePath> Optional file As String = "", <CallerLineNumber> Optional line As Integer = 0)
        ___BRDebug.ExitMethod2(Common5.DebugMode.Normal, info, method, file, line)
    End Sub

    ''' <summary>A value traced with the type of its owner and the calling method.</summary>
    Private Sub _Debug(owner As Object, value As Object, <CallerMemberName> Optional method As String = "")
        ___BRDebug.Append($"{owner?.GetType.Name}.{method}: {value}")
    End Sub

End Class
