''' <summary>
''' Ensures a directory exists and reports success as a Boolean, tracing entry and exit through
''' EnterMethod and ExitMethod. One trailing backslash is trimmed first. So "C:\Data\" is checked as
''' "C:\Data", and a bare "\" becomes empty and returns False. An existing directory returns True
''' and is left as it is; otherwise IO.Directory.CreateDirectory builds it. Any exception in either
''' step goes to ReportError, honouring silentMode, and returns False.
''' </summary>
Public Class SharedMethods

  Public Shared Function CreateDirectory(directory As String, Optional silentMode As Boolean = False) As Boolean
    EnterMethod($"Directory='{directory}',SilentMode={silentMode.ToString}")

    If directory.EndsWith("\") Then directory = directory.Substring(0, directory.Length - 1)

    If directory = "" Then
      ExitMethod("No Directory specified (post removal of any trailing \)")
      Return False
    End If

    'Does this exist or do we need to create it
    Try
      If IO.Directory.Exists(directory) Then
        ExitMethod("Directory already exists")
        Return True
      End If
    Catch ex As Exception
      ReportError($"checking to see if the folder '{directory}' exists", ex, silentMode)
      ExitMethod()
      Return False
    End Try

    Try
      'Create the folder
      Append("Need to create folder")

      Dim directoryInfo = IO.Directory.CreateDirectory(directory)
      If directoryInfo Is Nothing Then
        ExitMethod("Really not sure what happened then, somehow a nothing was returned from CreateDirectory")
        Return False
      End If

      ExitMethod("Success")
      Return True
    Catch ex As Exception
      ReportError($"checking to see if the folder '{directory}' exists", ex, silentMode)
      ExitMethod()
      Return False
    End Try
  End Function
End Class
