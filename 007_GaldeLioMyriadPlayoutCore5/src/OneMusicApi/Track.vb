Imports Newtonsoft.Json

Namespace OneMusicApi
    ''' <summary>
    ''' A track of a release medium (with its ISRCs when the query asked for "isrc").
    ''' </summary>
    Public Class Track

        <JsonProperty("title")>
        Public Property Title As String

        <JsonProperty("artists")>
        Public Property Artists As New List(Of String)

        <JsonProperty("isrc")>
        Public Property ISRC As New List(Of String)

    End Class
End Namespace
