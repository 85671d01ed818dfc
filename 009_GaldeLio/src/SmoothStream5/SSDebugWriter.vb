' Writes trace lines for one owning object into the shared ___BRDebug log. Plain lines carry a
' prefix built from the owner's type name and a numeric reference. The prefix is recomputed
' whenever the reference changes, so SetReference is the way to switch it. EnterMethod2 and
' ExitMethod2 log "=>" and "<=" markers using the file and member names supplied by the
' caller-info attributes. They ask the log to indent and outdent, so they are meant to be called
' in pairs. ReportError logs the prompt here before handing it on to ___BRDebug.ReportError.
Imports System.IO
Imports System.Runtime.CompilerServices

Namespace SmoothStream5

  Partial Friend Class SSDebugWriter

    Private _OwnerTypeName As String = ""
    Private _Reference As Integer
    Private _LinePrefix As String = ""

    Private Sub New()
    End Sub

    Public Sub New(owner As Object, reference As Integer)
      If owner IsNot Nothing Then
        _OwnerTypeName = owner.GetType.Name
      End If
      _Reference = reference
      UpdateLinePrefix()
    End Sub

    Public Sub SetReference(value As Integer)
      _Reference = value
      UpdateLinePrefix()
    End Sub

    Private Sub UpdateLinePrefix()
      Dim prefix As String = ""
      If _OwnerTypeName > "" Then prefix &= _OwnerTypeName
      ' Examples: type Player with reference 3 gives "Player(3):", reference 0 gives "Player:",
      ' and no owner with reference 0 gives an empty prefix so lines go out unprefixed.
      If _Reference <> 0 Then prefix &= "(" & ToInvariantString(_Reference) & ")"
      If prefix > "" Then prefix &= ":"
      _LinePrefix = prefix
    End Sub

    Public Sub EnterMethod2(Optional ByRef mode As DebugMode = DebugMode.Normal,
                            Optional appendMessage As String = "",
                            <CallerMemberName> Optional memberName As String = Nothing,
                            <CallerFilePath> Optional sourcefilePath As String = Nothing,
                            <CallerLineNumber> Optional sourceLineNumber As Integer = 0)
      ' Dropped unless the global mode is at least the requested one; the marker leaves out
      ' _LinePrefix and uses the caller's file name without its extension.
      If DebugEnabled AndAlso ___BRDebug.DebugMode >= mode Then
        Dim fileName As String = ""
        If Not String.IsNullOrEmpty(sourcefilePath) Then
          fileName = Path.GetFileNameWithoutExtension(sourcefilePath)
        End If
        Dim msg As String = "=> " & fileName & "." & memberName & " " & appendMessage
        ___BRDebug.Append(msg, mode, DebugIndent.Indent)
      End If
    End Sub

    Public Sub ExitMethod2(Optional mode As DebugMode = DebugMode.Normal,
                           Optional appendMessage As String = "",
                           <CallerMemberName> Optional memberName As String = Nothing,
                           <CallerFilePath> Optional sourcefilePath As String = Nothing,
                           <CallerLineNumber> Optional sourceLineNumber As Integer = 0)
      If DebugEnabled AndAlso ___BRDebug.DebugMode >= mode Then
        Dim fileName As String = ""
        If Not String.IsNullOrEmpty(sourcefilePath) Then
          fileName = Path.GetFileNameWithoutExtension(sourcefilePath)
        End If
        Dim msg As String = "<= " & fileName & "." & memberName & " " & appendMessage
        ___BRDebug.Append(msg, mode, DebugIndent.Outdent)
      End If
    End Sub

    Public Sub Append(info As String)
      Append(DebugMode.Normal, info)
    End Sub

    Public Sub Append(ByRef debugMode As DebugMode, ByRef info As String)
      ' Only DebugEnabled is checked here; the level is passed on to ___BRDebug.Append.
      If DebugEnabled Then
        Dim line As String = _LinePrefix & info
        ___BRDebug.Append(line, debugMode, DebugIndent.None)
      End If
    End Sub

    Public Function ReportError(prompt As String, Optional ex As Exception = Nothing, Optional silentMode As Boolean = False) As String
      ' With no exception an empty message is passed on; either way the result of
      ' ___BRDebug.ReportError is returned.
      If ex IsNot Nothing Then
        Dim message As String = ex.Message
        Append($"ReportError:{prompt},Exception:{message}")
        Return ___BRDebug.ReportError(prompt, message, silentMode)
      Else
        Append($"ReportError:{prompt}")
        Return ___BRDebug.ReportError(prompt, "", silentMode)
      End If
    End Function

  End Class 'SSDebugWriter

End Namespace 'GaldeLio.SmoothStream5
