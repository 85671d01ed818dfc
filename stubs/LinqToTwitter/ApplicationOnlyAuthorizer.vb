' Stand-in for LinqToTwitter: application-only authorisation. The consumer key and secret buy a
' bearer token (oauth2/token, client credentials); requests then carry that token and act for
' no user.
Imports System.Text
Imports Newtonsoft.Json.Linq

Namespace LinqToTwitter

    Public Class ApplicationOnlyAuthorizer
        Inherits AuthorizerBase

        Public Property OAuth2TokenUrl As String = "https://api.twitter.com/oauth2/token"
        ''' <summary>The bearer token, empty until AuthorizeAsync succeeds.</summary>
        Public Property BearerToken As String = ""

        Public Overrides Async Function AuthorizeAsync() As Task
            If CredentialStore Is Nothing OrElse String.IsNullOrEmpty(CredentialStore.ConsumerKey) OrElse String.IsNullOrEmpty(CredentialStore.ConsumerSecret) Then
                Throw New InvalidOperationException("Application-only authorisation needs the consumer key and secret.")
            End If
            Dim Basic As String = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(Uri.EscapeDataString(CredentialStore.ConsumerKey) & ":" & Uri.EscapeDataString(CredentialStore.ConsumerSecret)))
            Dim Answer As String = Await Task.Run(Function() SendRequest("POST", OAuth2TokenUrl, Basic, "application/x-www-form-urlencoded;charset=UTF-8", "grant_type=client_credentials"))
            Dim Token = JObject.Parse(Answer)
            If Not String.Equals(CStr(Token("token_type")), "bearer", StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidOperationException("Twitter did not give a bearer token.")
            End If
            BearerToken = CStr(Token("access_token"))
        End Function

        Friend Overrides Function GetAuthorizationHeader(OAuth As Dictionary(Of String, String)) As String
            If String.IsNullOrEmpty(BearerToken) Then Throw New InvalidOperationException("The application is not authorised yet (AuthorizeAsync).")
            Return "Bearer " & BearerToken
        End Function

    End Class

End Namespace
