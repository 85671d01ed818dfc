Imports System.IO
Imports System.Runtime.CompilerServices

''' <summary>
''' Debug log. While debugging is on (the /DEBUG command line), each line is written with its time
''' and indent to %LOCALAPPDATA%\GaldeLio\Logs\[program][custom part].log.
''' </summary>
Friend Module ___BRDebug

    Private _Mode As DebugMode = DebugMode.Off
    Private _Indent As Integer
    Private _LogFile As String = ""
    Private ReadOnly _Lock As New Object

    ''' <summary>Sets the debug mode; any mode other than Off (and AdHocDisable) turns logging on.</summary>
    Friend Sub InitDebug(Optional ByVal CustomFilePart As String = "", Optional ByVal Args As String() = Nothing, Optional ByVal Mode As DebugMode = DebugMode.Normal)

        Dim LogFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "GaldeLio", "Logs")

        _LogFile = Path.Combine(LogFolder, My.Application.Info.AssemblyName & CustomFilePart & ".log")
        _Mode = Mode
        _Indent = 0

        If Mode <> DebugMode.Off Then
            Directory.CreateDirectory(LogFolder)
            Append("Debug started" & If(Args Is Nothing, "", ", arguments : " & String.Join(" ", Args)))
        End If

    End Sub

    ''' <summary>Writes a line at the current indent; Indent indents the lines after it, Outdent this one and those after it.</summary>
    Friend Sub Append(ByVal Text As String, Optional ByVal Mode As DebugMode = DebugMode.Normal, Optional ByVal Indent As DebugIndent = DebugIndent.None)

        ' Lines of Maximum detail are written only in Maximum mode.
        If _Mode = DebugMode.Off OrElse _Mode = DebugMode.AdHocDisable OrElse Mode = DebugMode.Off Then Exit Sub
        If Mode > DebugMode.Normal AndAlso _Mode < Mode Then Exit Sub

        SyncLock _Lock
            If Indent = DebugIndent.Outdent Then _Indent = Math.Max(0, _Indent - 1)
            If Indent = DebugIndent.ResetIndent Then _Indent = 0

            Try
                File.AppendAllText(_LogFile, Now.ToString("yyyy-MM-dd HH:mm:ss.fff ") & New String(" "c, _Indent * 2) & Text & Environment.NewLine)
            Catch ex As IOException
                ' A log that cannot be written is not worth stopping the program for.
            End Try

            If Indent = DebugIndent.Indent Then _Indent += 1
        End SyncLock

    End Sub

    Friend Sub EnterMethod(Optional ByVal Text As String = "", <CallerMemberName> Optional ByVal Method As String = "")
        Append("Start " & Method & If(String.IsNullOrEmpty(Text), "", " : " & Text), DebugMode.Normal, DebugIndent.Indent)
    End Sub

    Friend Sub ExitMethod(Optional ByVal Text As String = "", <CallerMemberName> Optional ByVal Method As String = "")
        Append("Finish " & Method & If(String.IsNullOrEmpty(Text), "", " : " & Text), DebugMode.Normal, DebugIndent.Outdent)
    End Sub

    ''' <summary>Logs an error, shows it unless Silent, and returns its text.</summary>
    Friend Function ReportError(ByVal Description As String, ByVal ex As Exception, ByVal Silent As Boolean) As String

        ReportError = "There was an error " & Description & vbCrLf & ex.Message
        Append(ReportError)

        If Not Silent Then
            MsgBox(ReportError, MsgBoxStyle.Exclamation, My.Application.Info.Title)
        End If

    End Function

End Module

''' <summary>The debug log, as the forms call it.</summary>
Friend NotInheritable Class BRDebug

    Friend Shared Sub Append(ByVal Text As String, Optional ByVal Mode As DebugMode = DebugMode.Normal, Optional ByVal Indent As DebugIndent = DebugIndent.None)
        ___BRDebug.Append(Text, Mode, Indent)
    End Sub

End Class
