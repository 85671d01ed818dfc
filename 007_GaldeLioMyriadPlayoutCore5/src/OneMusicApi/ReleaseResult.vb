Imports System.Globalization
Imports Newtonsoft.Json

Namespace OneMusicApi
    ''' <summary>
    ''' A release as the OneMusicAPI "release" query returns it: its year, media with their tracks,
    ''' and cover images (only those meeting the query's minImageScore).
    ''' </summary>
    Public Class ReleaseResult

        Public Class Image
            <JsonProperty("url")>
            Public Property Url As String
            <JsonProperty("width")>
            Public Property Width As Integer
            <JsonProperty("height")>
            Public Property Height As Integer
        End Class

        Public Class Medium
            <JsonProperty("tracks")>
            Public Property Tracks As New List(Of Track)
        End Class

        <JsonProperty("title")>
        Public Property Title As String

        <JsonProperty("artist")>
        Public Property Artist As String

        ''' <summary>"2011", or a full date such as "2011-05-09".</summary>
        <JsonProperty("year")>
        Public Property Year As String

        <JsonProperty("media")>
        Public Property Media As New List(Of Medium)

        <JsonProperty("images")>
        Public Property Images As New List(Of Image)

        <JsonProperty("score")>
        Public Property Score As Double

        Public ReadOnly Property HasImages As Boolean
            Get
                Return Images IsNot Nothing AndAlso Images.Count > 0
            End Get
        End Property

        ''' <summary>
        ''' The release date (1 January for a year alone), or Date.MinValue when the year is missing
        ''' or unreadable.
        ''' </summary>
        Public ReadOnly Property YearAsDate As Date
            Get
                If String.IsNullOrWhiteSpace(Year) Then Return Date.MinValue
                Dim parsed As Date
                If Date.TryParseExact(Year.Trim, {"yyyy", "yyyy-MM", "yyyy-MM-dd"}, CultureInfo.InvariantCulture, DateTimeStyles.None, parsed) Then Return parsed
                Return Date.MinValue
            End Get
        End Property

        ''' <summary>
        ''' The tracks of every medium that carry at least one ISRC, or Nothing when none does.
        ''' </summary>
        Public ReadOnly Property TracksWithIsrc As List(Of Track)
            Get
                If Media Is Nothing Then Return Nothing
                Dim tracks = (From m In Media Where m?.Tracks IsNot Nothing
                              From t In m.Tracks
                              Where t IsNot Nothing AndAlso t.ISRC IsNot Nothing AndAlso t.ISRC.Any(Function(i) i > "")
                              Select t).ToList
                Return If(tracks.Count > 0, tracks, Nothing)
            End Get
        End Property

    End Class
End Namespace
