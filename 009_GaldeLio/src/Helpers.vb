' Exposes a shared Prism command that passes any non-blank string to Process.Start, swallowing
' whatever exception the launch raises.
Imports Prism.Commands

Public Class Helpers

  Public Shared Property OpenUrlCommand As DelegateCommand(Of String) = New DelegateCommand(Of String)(AddressOf ExecuteOpenUrl)

  Public Shared Sub ExecuteOpenUrl(url As String)
    If (Not String.IsNullOrWhiteSpace(url)) Then
      Try
        System.Diagnostics.Process.Start(url)
      Catch e As Exception

      End Try
    End If
  End Sub


End Class
