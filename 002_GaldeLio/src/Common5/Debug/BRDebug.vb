Imports System.Runtime.CompilerServices

Namespace Common5
''' <summary>
''' The shorter name under which several parts call ___BRDebug; every member hands on to it, so
''' both names write to the same trace and log file. A class, not a module, so that
''' unqualified calls still mean ___BRDebug.
''' </summary>
Public NotInheritable Class BRDebug

    ''' <summary>
    ''' The mode is set first, then args can still raise it: mode Normal with "/debugmax" ends at
    ''' Maximum, and the log file opens only if the result is not Off.
    ''' </summary>
    Public Shared Sub InitDebug(customFilePart As String, args As IEnumerable(Of String), mode As Integer)
        ___BRDebug.InitDebug(customFilePart, args, mode)
    End Sub

    Public Shared Sub Append(text As String, Optional mode As Integer = Common5.DebugMode.Normal, Optional indent As Integer = DebugIndent.None)
        ___BRDebug.Append(text, mode, indent)
    End Sub

    ''' <summary>
    ''' The caller attributes are filled in at the call to this wrapper and passed on explicitly, so
    ''' the log names the calling method rather than this class.
    ''' </summary>
    Public Shared Sub EnterMethod(Optional info As String = "", <CallerMemberName> Optional method As String = "", <CallerFilePath> Optional file As String = "", <CallerLineNumber> Optional line As Integer = 0)
        ___BRDebug.EnterMethod2(Common5.DebugMode.Normal, info, method, file, line)
    End Sub

    Public Shared Sub EnterMethod2(Optional mode As Integer = Common5.DebugMode.Normal, Optional info As String = "", <CallerMemberName> Optional method As String = "", <CallerFilePath> Optional file As String = "", <CallerLineNumber> Optional line As Integer = 0)
        ___BRDebug.EnterMethod2(mode, info, method, file, line)
    End Sub

    ''' <summary>
    ''' Outdents before writing and never below zero; an exit must use the same mode as its entry,
    ''' or a skipped line leaves the indent off by one.
    ''' </summary>
    Public Shared Sub ExitMethod(Optional info As String = "", <CallerMemberName> Optional method As String = "", <CallerFilePath> Optional file As String = "", <CallerLineNumber> Optional line As Integer = 0)
        ___BRDebug.ExitMethod2(Common5.DebugMode.Normal, info, method, file, line)
    End Sub

    Public Shared Sub ExitMethod2(Optional mode As Integer = Common5.DebugMode.Normal, Optional info As String = "", <CallerMemberName> Optional method As String = "", <CallerFilePath> Optional file As String = "", <CallerLineNumber> Optional line As Integer = 0)
        ___BRDebug.ExitMethod2(mode, info, method, file, line)
    End Sub

    ''' <summary>
    ''' Always traces the error; message "saving" with an exception "Disk full" gives "An error
    ''' occurred while saving: Disk full", shown in a message box unless silentMode.
    ''' </summary>
    Public Shared Function ReportError(message As String, Optional ex As Exception = Nothing, Optional silentMode As Boolean = False) As String
        Return ___BRDebug.ReportError(message, ex, silentMode)
    End Function

End Class
End Namespace
