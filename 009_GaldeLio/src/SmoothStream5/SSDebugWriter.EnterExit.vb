Imports System.Runtime.CompilerServices

Namespace SmoothStream5
  Partial Friend Class SSDebugWriter
    ''' <summary>EnterMethod2 at the Normal mode.</summary>
    Public Sub EnterMethod(Optional appendMessage As String = "",
                           <CallerMemberName> Optional memberName As String = Nothing,
                           <CallerFilePath> Optional sourcefilePath As String = Nothing,
                           <CallerLineNumber> Optional sourceLineNumber As Integer = 0)
      ' The compiler fills the caller's member name, file and line into these optional parameters
      ' at each call site. They are passed on explicitly, so EnterMethod2 gets the caller's
      ' details rather than this wrapper's.
      EnterMethod2(DebugMode.Normal, appendMessage, memberName, sourcefilePath, sourceLineNumber)
    End Sub

    ''' <summary>ExitMethod2 at the Normal mode.</summary>
    Public Sub ExitMethod(Optional appendMessage As String = "",
                          <CallerMemberName> Optional memberName As String = Nothing,
                          <CallerFilePath> Optional sourcefilePath As String = Nothing,
                          <CallerLineNumber> Optional sourceLineNumber As Integer = 0)
      ' This forwards like EnterMethod, fixed at Normal mode, so an exit line carries the caller's
      ' member name, file and line.
      ExitMethod2(DebugMode.Normal, appendMessage, memberName, sourcefilePath, sourceLineNumber)
    End Sub
  End Class
End Namespace
