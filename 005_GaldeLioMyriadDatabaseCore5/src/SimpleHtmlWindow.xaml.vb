Imports System.Net

''' <summary>
''' Shows notes, a live read script or a notes file (HTML, or plain text shown as written),
''' read-only.
''' </summary>
Public Class SimpleHtmlWindow

    ''' <summary>The name of the file the text comes from, shown above it; empty shows none.</summary>
    Public Property FileTitle As String
        Get
            Return FileTitleText.Text
        End Get
        Set(value As String)
            FileTitleText.Text = value
            FileTitleText.Visibility = If(String.IsNullOrEmpty(value), Visibility.Collapsed, Visibility.Visible)
        End Set
    End Property

    ''' <summary>Shows a file, given as a path or a file:// address.</summary>
    Public Sub LoadFromFile(fileName As String)
        Dim address As Uri = Nothing
        If Not Uri.TryCreate(fileName, UriKind.Absolute, address) Then address = New Uri(IO.Path.GetFullPath(fileName))
        Browser.Navigate(address)
    End Sub

    ''' <summary>Shows text: HTML as it is, anything else as plain text with its line breaks.</summary>
    Public Sub SetText(text As String)
        text = If(text, "")
        If text.TrimStart.StartsWith("<") Then
            Browser.NavigateToString(text)
        Else
            Browser.NavigateToString("<html><head><meta charset=""utf-8""></head><body><pre style=""font-family:Segoe UI;white-space:pre-wrap"">" &
                                     WebUtility.HtmlEncode(text) & "</pre></body></html>")
        End If
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

End Class
