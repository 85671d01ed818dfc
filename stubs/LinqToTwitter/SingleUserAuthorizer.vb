' Stand-in for LinqToTwitter: signs requests as a user whose access token and secret are already
' known (kept from an earlier PIN sign-in), so nothing is asked of the user.
Namespace LinqToTwitter

    Public Class SingleUserAuthorizer
        Inherits AuthorizerBase

        ''' <summary>Checks that the store holds both consumer keys and the access token with its secret.</summary>
        Public Overrides Function AuthorizeAsync() As Task
            If CredentialStore Is Nothing OrElse Not CredentialStore.HasAllCredentials Then
                Return Task.FromException(New InvalidOperationException("A single-user authorizer needs the consumer key and secret and the access token and secret."))
            End If
            Return Task.CompletedTask
        End Function

        Friend Overrides Function GetAuthorizationHeader(OAuth As Dictionary(Of String, String)) As String
            Return OAuthHeader(CredentialStore.ConsumerKey, CredentialStore.OAuthToken, OAuth)
        End Function

    End Class

End Namespace
