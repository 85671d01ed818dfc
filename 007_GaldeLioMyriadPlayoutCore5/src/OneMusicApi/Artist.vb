Imports Newtonsoft.Json

Namespace OneMusicApi
    ''' <summary>
    ''' An artist as the OneMusicAPI "artist" query returns it. Its URIs link to the artist's pages
    ''' elsewhere; the Wikipedia page name and the Twitter screen name are read from them.
    ''' </summary>
    Public Class Artist

        <JsonProperty("name")>
        Public Property Name As String

        <JsonProperty("uris")>
        Public Property Uris As New List(Of String)

        <JsonProperty("score")>
        Public Property Score As Double

        ''' <summary>
        ''' The page name of the first Wikipedia URI ("https://en.wikipedia.org/wiki/Suede_(band)"
        ''' gives "Suede_(band)"), or "" when there is none.
        ''' </summary>
        Public Function GetWikipediaPage() As String
            Return GetUriName("wikipedia.org", "/wiki/")
        End Function

        ''' <summary>
        ''' The screen name of the first Twitter URI ("https://twitter.com/suedehq" gives "suedehq"),
        ''' or "" when there is none.
        ''' </summary>
        Public Function GetTwitterUsername() As String
            Return GetUriName("twitter.com", "/")
        End Function

        ''' <summary>
        ''' The first path segment after pathPrefix of the first URI whose host ends in host.
        ''' </summary>
        Private Function GetUriName(host As String, pathPrefix As String) As String
            If Uris Is Nothing Then Return ""
            For Each address In Uris
                Dim parsed As Uri = Nothing
                If Not Uri.TryCreate(address, UriKind.Absolute, parsed) Then Continue For
                If Not parsed.Host.EndsWith(host, StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim path As String = Uri.UnescapeDataString(parsed.AbsolutePath)
                If Not path.StartsWith(pathPrefix, StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim name As String = path.Substring(pathPrefix.Length).Split("/"c)(0)
                If name > "" Then Return name
            Next
            Return ""
        End Function

    End Class
End Namespace
