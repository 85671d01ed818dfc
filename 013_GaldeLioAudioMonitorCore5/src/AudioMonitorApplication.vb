Imports System.IO

''' <summary>
''' A program started when silence begins or ends, e.g. to switch to a standby source. An empty
''' path starts nothing.
''' </summary>
Public Class AudioMonitorApplication

    Public Property Path As String = ""
    Public Property Arguments As String = ""

    ''' <summary>
    ''' Starts the program on the thread pool. Returns False when no program is set or it could not
    ''' be started; the failure is reported (shown unless silentMode).
    ''' </summary>
    Public Async Function ExecuteAsync(silentMode As Boolean) As Task(Of Boolean)
        If String.IsNullOrWhiteSpace(Path) Then Return False
        Try
            Dim startInfo As New ProcessStartInfo(Path, If(Arguments, "")) With {.UseShellExecute = True}
            If File.Exists(Path) Then startInfo.WorkingDirectory = IO.Path.GetDirectoryName(IO.Path.GetFullPath(Path))
            Await Task.Run(Sub() Process.Start(startInfo)?.Dispose())
            ___BRDebug.Append($"Audio monitor started '{Path} {Arguments}'", DebugMode.Normal, DebugIndent.None)
            Return True
        Catch ex As Exception
            ReportError($"starting the silence application '{Path}'", ex, silentMode)
            Return False
        End Try
    End Function

    Friend Function GetXml(name As XName) As XElement
        Return New XElement(name, New XAttribute("path", If(Path, "")), New XAttribute("arguments", If(Arguments, "")))
    End Function

    Friend Shared Function FromXml(x As XElement) As AudioMonitorApplication
        Return New AudioMonitorApplication With {.Path = If(x?.@path, ""), .Arguments = If(x?.@arguments, "")}
    End Function

End Class
