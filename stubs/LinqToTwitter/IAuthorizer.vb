' Stand-in for LinqToTwitter: what a TwitterContext needs of an authorizer.
Namespace LinqToTwitter

    Public Interface IAuthorizer

        ''' <summary>The keys and tokens the authorizer starts from and, once authorised, holds.</summary>
        Property CredentialStore As InMemoryCredentialStore

        ''' <summary>Obtains (or checks) the tokens the authorizer's requests carry.</summary>
        Function AuthorizeAsync() As Task

    End Interface

End Namespace
