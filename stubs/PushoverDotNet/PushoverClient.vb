' Stand-in for PushoverDotNet's PushoverClient (PushoverDotNet is not served on NuGet): posts a
' message to a Pushover-style messages API. The API's base address is the appSettings entry
' "PushoverApiBaseAddress" of the program's config file (default https://api.pushover.net/1/).
Imports System.Collections.Specialized
Imports System.Configuration
Imports System.Net
Imports System.Text

Namespace PushoverDotNet
    Public Class PushoverClient

        Private ReadOnly _ApplicationKey As String

        Public Sub New(applicationKey As String)
            _ApplicationKey = applicationKey
        End Sub

        Public Shared ReadOnly Property ApiBaseAddress As String
            Get
                Dim configured = ConfigurationManager.AppSettings("PushoverApiBaseAddress")
                Return If(String.IsNullOrWhiteSpace(configured), "https://api.pushover.net/1/", configured.TrimEnd("/"c) & "/")
            End Get
        End Property

        ''' <summary>
        ''' Sends the message; an HTTP error or a reply without status 1 throws.
        ''' </summary>
        Public Sub Push(message As PushoverMessageBase)
            If message Is Nothing Then Throw New ArgumentNullException(NameOf(message))
            Dim values As New NameValueCollection From {
                {"token", _ApplicationKey},
                {"user", message.User},
                {"message", message.Message},
                {"title", message.Title},
                {"priority", CInt(message.Priority).ToString}
            }
            If message.Priority = MessagePriority.Emergency Then
                values.Add("retry", message.Retry.ToString)
                values.Add("expire", message.Expiration.ToString)
            End If
            Dim reply As String
            Try
                Using client As New WebClient()
                    reply = Encoding.UTF8.GetString(client.UploadValues(ApiBaseAddress & "messages.json", "POST", values))
                End Using
            Catch ex As WebException When ex.Response IsNot Nothing
                Using reader As New IO.StreamReader(ex.Response.GetResponseStream())
                    Throw New InvalidOperationException($"Pushover refused the message: {reader.ReadToEnd()}", ex)
                End Using
            End Try
            If Not Text.RegularExpressions.Regex.IsMatch(reply, """status""\s*:\s*1\b") Then
                Throw New InvalidOperationException($"Pushover refused the message: {reply}")
            End If
        End Sub

    End Class
End Namespace
