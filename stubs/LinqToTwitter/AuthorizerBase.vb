' Stand-in for LinqToTwitter: what every authorizer shares. The authorizer decides the
' Authorization header; the request itself (address moved onto TwitterApiSettings.BaseAddress,
' form or JSON body, optional compression) is the same for all.
Imports System.IO
Imports System.Net
Imports System.Text

Namespace LinqToTwitter

    Public MustInherit Class AuthorizerBase
        Implements IAuthorizer

        ''' <summary>Asks the server for gzip/deflate responses.</summary>
        Public Property UseCompression As Boolean
        Public Property CredentialStore As InMemoryCredentialStore = New InMemoryCredentialStore Implements IAuthorizer.CredentialStore

        Public MustOverride Function AuthorizeAsync() As Task Implements IAuthorizer.AuthorizeAsync

        ''' <summary>The Authorization header of a request, with any OAuth values of its own.</summary>
        Friend MustOverride Function GetAuthorizationHeader(OAuth As Dictionary(Of String, String)) As String

        ''' <summary>
        ''' Sends one request and returns the response text. Form values go in the body of a POST.
        ''' </summary>
        Friend Function Send(Method As String, Address As String, OAuth As Dictionary(Of String, String), Optional Form As Dictionary(Of String, String) = Nothing) As String
            Return SendRequest(Method, Address, GetAuthorizationHeader(OAuth), "application/x-www-form-urlencoded", If(Method = "POST", FormText(Form), Nothing))
        End Function

        ''' <summary>POSTs a JSON body and returns the response text.</summary>
        Friend Function SendJson(Address As String, Json As String) As String
            Return SendRequest("POST", Address, GetAuthorizationHeader(Nothing), "application/json", Json)
        End Function

        Friend Function SendRequest(Method As String, Address As String, Authorization As String, ContentType As String, Body As String) As String
            Dim Request = CType(WebRequest.Create(TwitterApiSettings.Rebase(Address)), HttpWebRequest)
            Request.Method = Method
            Request.Headers(HttpRequestHeader.Authorization) = Authorization
            If UseCompression Then Request.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate

            If Body IsNot Nothing Then
                Dim Bytes As Byte() = Encoding.UTF8.GetBytes(Body)
                Request.ContentType = ContentType
                Request.ContentLength = Bytes.Length
                Using Stream = Request.GetRequestStream
                    Stream.Write(Bytes, 0, Bytes.Length)
                End Using
            End If

            Using Response = Request.GetResponse, Reader As New StreamReader(Response.GetResponseStream, Encoding.UTF8)
                Return Reader.ReadToEnd
            End Using
        End Function

        ''' <summary>
        ''' An OAuth 1.0a header of a consumer key and, when there is one, a token, with any values
        ''' of the request's own put over them (unsigned: the stand-in API checks tokens only).
        ''' </summary>
        Friend Shared Function OAuthHeader(ConsumerKey As String, Token As String, OAuth As Dictionary(Of String, String)) As String
            Dim Header As New Dictionary(Of String, String) From {{"oauth_consumer_key", ConsumerKey}, {"oauth_version", "1.0"}}
            If Not String.IsNullOrEmpty(Token) Then Header("oauth_token") = Token
            If OAuth IsNot Nothing Then
                For Each Item In OAuth
                    Header(Item.Key) = Item.Value
                Next
            End If
            Return "OAuth " & String.Join(", ", Header.Select(Function(h) h.Key & "=""" & Uri.EscapeDataString(If(h.Value, "")) & """"))
        End Function

        Friend Shared Function FormText(Values As Dictionary(Of String, String)) As String
            If Values Is Nothing Then Return ""
            Return String.Join("&", Values.Select(Function(v) Uri.EscapeDataString(v.Key) & "=" & Uri.EscapeDataString(v.Value)))
        End Function

        Friend Shared Function ParseForm(Text As String) As Dictionary(Of String, String)
            Dim Values As New Dictionary(Of String, String)
            For Each Pair In Text.Split("&"c)
                Dim Parts = Pair.Split({"="c}, 2)
                Values(Uri.UnescapeDataString(Parts(0))) = If(Parts.Length > 1, Uri.UnescapeDataString(Parts(1)), "")
            Next
            Return Values
        End Function

    End Class

End Namespace
