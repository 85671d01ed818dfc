Imports System.IO
Imports System.Runtime.CompilerServices

Namespace Common5
''' <summary>
''' Tracing and error reporting shared by every part. Lines go to System.Diagnostics.Trace and,
''' once InitDebug has turned debugging on, to a log file under the local application data folder
''' (GaldeLio\Debug\[application][-customFilePart].log). Method entries indent the lines that
''' follow them until the matching exit.
''' </summary>
Public Module ___BRDebug

    Private ReadOnly _Lock As New Object
    Private _Writer As StreamWriter
    Private _FilePart As String
    Private _IndentLevel As Integer

    ''' <summary>The level of output written; Off writes only error reports to Trace.</summary>
    Public Property DebugMode As DebugMode = Common5.DebugMode.Off

    ''' <summary>True when debugging is on, so callers can skip building costly messages.</summary>
    Public ReadOnly Property DebugEnabled As Boolean
        Get
            Return DebugMode <> Common5.DebugMode.Off
        End Get
    End Property

    ''' <summary>
    ''' Starts debugging. A "/debug" argument turns on Normal output and "/debugmax" Maximum.
    ''' While debugging is on, the log file for customFilePart is created afresh (an earlier file
    ''' of that name is overwritten); calling again with the same part keeps the open file.
    ''' </summary>
    Public Sub InitDebug(Optional customFilePart As String = Nothing, Optional args As IEnumerable(Of String) = Nothing)
        If args IsNot Nothing Then
            For Each arg In args
                If String.Equals(arg, "/debugmax", StringComparison.OrdinalIgnoreCase) Then
                    DebugMode = Common5.DebugMode.Maximum
                ElseIf String.Equals(arg, "/debug", StringComparison.OrdinalIgnoreCase) AndAlso DebugMode < Common5.DebugMode.Normal Then
                    DebugMode = Common5.DebugMode.Normal
                End If
            Next
        End If
        If Not DebugEnabled Then Return
        customFilePart = If(customFilePart, "")
        SyncLock _Lock
            If _Writer IsNot Nothing AndAlso (customFilePart = "" OrElse customFilePart = _FilePart) Then Return
            _Writer?.Dispose()
            _Writer = Nothing
            Try
                Dim folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "GaldeLio", "Debug")
                Directory.CreateDirectory(folder)
                Dim name = Process.GetCurrentProcess().ProcessName & If(customFilePart > "", "-" & customFilePart, "") & ".log"
                _Writer = New StreamWriter(New FileStream(Path.Combine(folder, name), FileMode.Create, FileAccess.Write, FileShare.ReadWrite)) With {.AutoFlush = True}
                _FilePart = customFilePart
                _IndentLevel = 0
            Catch ex As Exception
                Trace.WriteLine("Debug file could not be created: " & ex.Message)
            End Try
        End SyncLock
    End Sub

    ''' <summary>Starts debugging at the given mode (see the other overload).</summary>
    Public Sub InitDebug(customFilePart As String, args As IEnumerable(Of String), mode As Integer)
        DebugMode = CType(mode, DebugMode)
        InitDebug(customFilePart, args)
    End Sub

    ''' <summary>
    ''' Writes one line (the text of value) when mode is within the current DebugMode. Modes and
    ''' indents are taken as numbers, so the DebugMode and DebugIndent enums that some parts keep
    ''' for themselves (with the same values) can be passed as well.
    ''' </summary>
    Public Sub Append(text As String, Optional mode As Integer = Common5.DebugMode.Normal, Optional indent As Integer = DebugIndent.None)
        If Not DebugEnabled OrElse mode > DebugMode Then Return
        WriteLine(text, indent)
    End Sub

    Public Sub Append(Of T)(value As T, Optional mode As Integer = Common5.DebugMode.Normal, Optional indent As Integer = DebugIndent.None)
        Append(Convert.ToString(value), mode, indent)
    End Sub

    Public Sub Append(mode As Integer, text As String)
        Append(text, mode, DebugIndent.None)
    End Sub

    Public Sub Append2(mode As Integer, text As String)
        Append(text, mode, DebugIndent.None)
    End Sub

    ''' <summary>Writes an exception with its stack trace.</summary>
    Public Sub AppendException(mode As Integer, ex As Exception)
        If ex IsNot Nothing Then Append("Exception: " & ex.ToString(), mode, DebugIndent.None)
    End Sub

    Public Sub AppendException(ex As Exception)
        AppendException(Common5.DebugMode.Normal, ex)
    End Sub

    Public Sub AppendException2(ex As Exception)
        AppendException(Common5.DebugMode.Normal, ex)
    End Sub

    ''' <summary>Writes the entry to the calling method and indents the lines that follow.</summary>
    Public Sub EnterMethod(Optional info As String = "", <CallerMemberName> Optional method As String = "", <CallerFilePath> Optional file As String = "", <CallerLineNumber> Optional line As Integer = 0)
        EnterMethod2(Common5.DebugMode.Normal, info, method, file, line)
    End Sub

    Public Sub EnterMethod(mode As Integer, Optional info As String = "", <CallerMemberName> Optional method As String = "", <CallerFilePath> Optional file As String = "", <CallerLineNumber> Optional line As Integer = 0)
        EnterMethod2(mode, info, method, file, line)
    End Sub

    Public Sub EnterMethod2(Optional mode As Integer = Common5.DebugMode.Normal, Optional info As String = "", <CallerMemberName> Optional method As String = "", <CallerFilePath> Optional file As String = "", <CallerLineNumber> Optional line As Integer = 0)
        If Not DebugEnabled OrElse mode > DebugMode Then Return
        WriteLine($"Enter {MethodName(method, file)}({info}) line {line}", DebugIndent.Indent)
    End Sub

    ''' <summary>Outdents and writes the exit from the calling method.</summary>
    Public Sub ExitMethod(Optional info As String = "", <CallerMemberName> Optional method As String = "", <CallerFilePath> Optional file As String = "", <CallerLineNumber> Optional line As Integer = 0)
        ExitMethod2(Common5.DebugMode.Normal, info, method, file, line)
    End Sub

    Public Sub ExitMethod(mode As Integer, Optional info As String = "", <CallerMemberName> Optional method As String = "", <CallerFilePath> Optional file As String = "", <CallerLineNumber> Optional line As Integer = 0)
        ExitMethod2(mode, info, method, file, line)
    End Sub

    Public Sub ExitMethod2(Optional mode As Integer = Common5.DebugMode.Normal, Optional info As String = "", <CallerMemberName> Optional method As String = "", <CallerFilePath> Optional file As String = "", <CallerLineNumber> Optional line As Integer = 0)
        If Not DebugEnabled OrElse mode > DebugMode Then Return
        WriteLine($"Exit {MethodName(method, file)}: {info} line {line}", DebugIndent.Outdent)
    End Sub

    ''' <summary>
    ''' Records an error that happened while doing what message describes ("opening the file …"),
    ''' and shows it to the user unless silentMode is set. Returns the text of the report.
    ''' </summary>
    Public Function ReportError(message As String, Optional ex As Exception = Nothing, Optional silentMode As Boolean = False) As String
        Return ReportError(Nothing, message, ex, silentMode, False)
    End Function

    ''' <summary>As ReportError, with the message box owned by owner (a Window) or, when topMost is set, kept above all windows.</summary>
    Public Function ReportError(owner As Object, message As String, ex As Exception, silentMode As Boolean, Optional topMost As Boolean = False) As String
        Dim text = "An error occurred while " & message & If(ex Is Nothing, "", ": " & ex.Message)
        Trace.TraceError(text)
        If DebugEnabled Then WriteLine("ERROR " & text & If(ex Is Nothing, "", Environment.NewLine & ex.ToString()), DebugIndent.None)
        If Not silentMode Then ShowErrorMessage(owner, text, topMost)
        Return text
    End Function

    ''' <summary>ReportError with the message box kept above all other windows.</summary>
    Public Function ReportErrorTopMost(message As String, Optional ex As Exception = Nothing, Optional silentMode As Boolean = False) As String
        Return ReportError(Nothing, message, ex, silentMode, True)
    End Function

    ' Kept apart from ReportError so that silent reports never load WPF.
    Private Sub ShowErrorMessage(owner As Object, text As String, topMost As Boolean)
        Dim show = Sub()
                       Dim ownerWindow = TryCast(owner, Window)
                       If ownerWindow IsNot Nothing Then
                           MessageBox.Show(ownerWindow, text, ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Error)
                       ElseIf topMost Then
                           HelperWpf.TopMostMessageBox.Show(text, ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Error)
                       Else
                           MessageBox.Show(text, ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Error)
                       End If
                   End Sub
        Dim dispatcher = Application.Current?.Dispatcher
        If dispatcher Is Nothing OrElse dispatcher.CheckAccess() Then show() Else dispatcher.Invoke(show)
    End Sub

    Private Function MethodName(method As String, file As String) As String
        Return If(String.IsNullOrEmpty(file), method, Path.GetFileNameWithoutExtension(file.Replace("\"c, "/"c).Split("/"c).Last()) & "." & method)
    End Function

    Private Sub WriteLine(text As String, indent As Integer)
        SyncLock _Lock
            If indent = DebugIndent.Outdent Then _IndentLevel = Math.Max(0, _IndentLevel - 1)
            If indent = DebugIndent.ResetIndent Then _IndentLevel = 0
            Dim line = $"{DateTime.Now:HH:mm:ss.fff} [{Threading.Thread.CurrentThread.ManagedThreadId}] {New String(" "c, 2 * _IndentLevel)}{text}"
            Trace.WriteLine(line)
            _Writer?.WriteLine(line)
            If indent = DebugIndent.Indent Then _IndentLevel += 1
        End SyncLock
    End Sub

End Module
End Namespace
