Imports System.Net
Imports System.Threading

Namespace Common5
''' <summary>
''' Web helpers for the playout parts' internet lookups (Wikipedia pages, search suggestions and
''' feeds).
''' </summary>
Partial Public Class WebUtilitiesShared

    ''' <summary>
    ''' Downloads url as text (in the encoding the server names, UTF-8 otherwise). Returns "" when
    ''' the address is blank, the request fails or ct is cancelled, so callers test for "" alone.
    ''' </summary>
    Public Shared Async Function GetURLContentsAsStringAsync(url As String, ct As CancellationToken) As Task(Of String)
        If String.IsNullOrWhiteSpace(url) OrElse ct.IsCancellationRequested Then Return ""
        Using client As New WebClient With {.Encoding = Text.Encoding.UTF8}
            Using ct.Register(AddressOf client.CancelAsync)
                Try
                    Return If(Await client.DownloadStringTaskAsync(New Uri(url)), "")
                Catch ex As Exception
                    ___BRDebug.Append($"Reading '{url}' failed: {ex.Message}", DebugMode.Maximum, DebugIndent.None)
                    Return ""
                End Try
            End Using
        End Using
    End Function

End Class
End Namespace
