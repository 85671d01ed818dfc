Imports GaldeLio.Common5

' The debug stream the media writer traces through: its calls name the method first (the writer
' keeps it in a constant) and hand on to ___BRDebug.
Partial Public Class MyriadMedia

    Private ReadOnly _DebugStream As New MethodDebugStream

    Private NotInheritable Class MethodDebugStream

        Public Sub EnterMethod(methodName As String, info As String)
            ___BRDebug.EnterMethod2(Common5.DebugMode.Normal, info, methodName)
        End Sub

        Public Sub ExitMethod(methodName As String, info As String)
            ___BRDebug.ExitMethod2(Common5.DebugMode.Normal, info, methodName)
        End Sub

        Public Sub Append(text As String)
            ___BRDebug.Append(text)
        End Sub

        Public Function ReportError(message As String, ex As Exception, silentMode As Boolean) As String
            Return ___BRDebug.ReportError(message, ex, silentMode)
        End Function

    End Class

End Class
