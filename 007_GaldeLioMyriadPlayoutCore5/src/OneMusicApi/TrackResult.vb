Imports Newtonsoft.Json

Namespace OneMusicApi
    ''' <summary>
    ''' A track as the OneMusicAPI "track" query returns it, with the releases it appears on.
    ''' </summary>
    Public Class TrackResult
        Inherits Track

        <JsonProperty("releases")>
        Public Property Releases As New List(Of ReleaseResult)

    End Class
End Namespace
