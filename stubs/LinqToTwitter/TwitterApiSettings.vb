' Stand-in for LinqToTwitter: where its HTTP calls go. The real library talks to api.twitter.com;
' this one sends every request to BaseAddress, read from the host program's appSettings key
' "TwitterApiBaseAddress" (the README's Twitter API stand-in server listens there).
Namespace LinqToTwitter

    Public NotInheritable Class TwitterApiSettings

        ''' <summary>Address that takes the place of https://api.twitter.com/, ending in "/".</summary>
        Public Shared Property BaseAddress As String = If(Configuration.ConfigurationManager.AppSettings("TwitterApiBaseAddress"), "https://api.twitter.com/")

        ''' <summary>Moves an api.twitter.com address onto BaseAddress, keeping its path and query.</summary>
        Friend Shared Function Rebase(Address As String) As String
            Dim Original As New Uri(Address)
            Return New Uri(New Uri(BaseAddress), Original.PathAndQuery.TrimStart("/"c)).ToString
        End Function

    End Class

End Namespace
