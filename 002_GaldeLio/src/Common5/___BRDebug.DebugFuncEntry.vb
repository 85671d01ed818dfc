Imports System.Runtime.CompilerServices

Namespace Common5
Partial Public Module ___BRDebug

    ''' <summary>EnterMethod2 at normal level for the calling method.</summary>
    Public Sub DebugEnterMethod(Optional info As String = "", <CallerMemberName> Optional method As String = "")
        EnterMethod2(DebugMode.Normal, info, method)
    End Sub

    ''' <summary>ExitMethod2 at normal level for the calling method.</summary>
    Public Sub DebugExitMethod(Optional info As String = "", <CallerMemberName> Optional method As String = "")
        ExitMethod2(DebugMode.Normal, info, method)
    End Sub

    Public Sub DebugAppend(text As String)
        Append(text)
    End Sub

    ''' <summary>ExitMethod2 at normal level for a method named by the caller.</summary>
    Public Sub MethodReturn(info As String, methodName As String)
        ExitMethod2(DebugMode.Normal, info, methodName)
    End Sub

End Module

''' <summary>
''' Traces the entry to the method that creates it, and its exit (with a result text) through
''' ExitFunction; errors are reported as ___BRDebug.ReportError does.
''' </summary>
Public Class DebugFuncEntry
    Private ReadOnly _Method As String

    Public Sub New(<CallerMemberName> Optional method As String = "")
        _Method = method
        EnterMethod2(DebugMode.Normal, "", method)
    End Sub

    Public Sub ExitFunction(Optional info As String = "")
        ExitMethod2(DebugMode.Normal, info, _Method)
    End Sub

    Public Function ReportError(message As String, Optional ex As Exception = Nothing, Optional silentMode As Boolean = False) As String
        Return ___BRDebug.ReportError(message, ex, silentMode)
    End Function
End Class

End Namespace
