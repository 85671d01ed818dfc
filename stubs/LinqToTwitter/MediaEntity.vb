' Stand-in for LinqToTwitter: a picture or video attached to a status.
Namespace LinqToTwitter

    Public Class MediaEntity

        ''' <summary>"photo", "video" or "animated_gif".</summary>
        Public Property Type As String = ""
        Public Property MediaUrl As String = ""

    End Class

End Namespace
