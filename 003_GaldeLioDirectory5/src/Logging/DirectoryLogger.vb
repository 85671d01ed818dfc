Imports GaldeLio.Common5

Namespace Logging

    ''' <summary>
    ''' Writes a method's trace lines to the debug log under the method's name.
    ''' </summary>
    Friend Class DirectoryLogger

        Public Sub EnterMethod(methodName As String)
            ___BRDebug.EnterMethod2(DebugMode.Normal, "", methodName)
        End Sub

        Public Sub ExitMethod(methodName As String, Optional message As String = "")
            ___BRDebug.ExitMethod2(DebugMode.Normal, message, methodName)
        End Sub

        ''' <summary>Logs the error and shows it to the user.</summary>
        Public Sub ReportError(action As String, ex As Exception)
            ___BRDebug.ReportError(action, ex, False)
        End Sub

    End Class

End Namespace
