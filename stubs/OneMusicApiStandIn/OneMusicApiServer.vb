' Stand-in for the OneMusicAPI service (api.onemusicapi.com, version 20171116): a small HTTP server
' on 127.0.0.1 answering the "track", "release" and "artist" queries (GET or form POST) from a
' catalogue kept in memory. A query needs a user_key (403 without). Names match when equal or when
' one holds the other (a release by its title or a track's), ignoring case, spaces and
' punctuation (certainty 1 or 0.75); minCertainty and maxResultCount apply; "inc" decides whether
' images and ISRCs are sent, and minImageScore keeps the images whose score (5 from 500 pixels a
' side, 4 from 300, 3 from 200, 2 from 100, else 1) reaches it. Releases and artists are added
' through standin/release and standin/artist (a JSON body) or AddRelease/AddArtist.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Web
Imports Newtonsoft.Json.Linq

Public Class OneMusicApiServer
    Implements IDisposable

    Private ReadOnly _Listener As New HttpListener
    Private ReadOnly _Lock As New Object
    Private ReadOnly _Releases As New List(Of JObject)
    Private ReadOnly _Artists As New List(Of JObject)

    Public ReadOnly Property BaseAddress As String

    ''' <summary>Starts listening on 127.0.0.1:Port (0 picks a free port).</summary>
    Public Sub New(Port As Integer)
        If Port = 0 Then
            Dim Probe As New TcpListener(IPAddress.Loopback, 0)
            Probe.Start()
            Port = CType(Probe.LocalEndpoint, IPEndPoint).Port
            Probe.Stop()
        End If
        BaseAddress = "http://127.0.0.1:" & Port & "/"
        _Listener.Prefixes.Add(BaseAddress)
        _Listener.Start()
        Threading.Tasks.Task.Run(AddressOf Serve)
    End Sub

    ''' <summary>
    ''' Adds a release: {"title", "artist", "year", "tracks": [{"title", "isrc"}], "images":
    ''' [{"url", "width", "height"}]}.
    ''' </summary>
    Public Sub AddRelease(Release As JObject)
        SyncLock _Lock
            _Releases.Add(Release)
        End SyncLock
    End Sub

    ''' <summary>Adds an artist: {"name", "uris": [...]}.</summary>
    Public Sub AddArtist(Artist As JObject)
        SyncLock _Lock
            _Artists.Add(Artist)
        End SyncLock
    End Sub

    ''' <summary>Adds the releases and artists of a catalogue {"releases": [...], "artists": [...]}.</summary>
    Public Sub LoadCatalogue(Json As String)
        Dim Catalogue = JObject.Parse(Json)
        For Each Release As JObject In If(Catalogue("releases"), New JArray)
            AddRelease(Release)
        Next
        For Each Artist As JObject In If(Catalogue("artists"), New JArray)
            AddArtist(Artist)
        Next
    End Sub

    Private Sub Serve()
        While _Listener.IsListening
            Dim Context As HttpListenerContext
            Try
                Context = _Listener.GetContext()
            Catch ex As Exception
                Exit While
            End Try
            Try
                Answer(Context)
            Catch ex As Exception
                Reply(Context, 500, New JObject From {{"error", ex.Message}})
            End Try
        End While
    End Sub

    Private Sub Answer(Context As HttpListenerContext)
        Dim Request = Context.Request
        Dim Body As String
        Using Reader As New StreamReader(Request.InputStream, Encoding.UTF8)
            Body = Reader.ReadToEnd
        End Using
        Dim Path As String = Request.Url.AbsolutePath.Trim("/"c).ToLowerInvariant
        Select Case Path
            Case "standin/release"
                AddRelease(JObject.Parse(Body))
                Reply(Context, 200, New JObject)
                Return
            Case "standin/artist"
                AddArtist(JObject.Parse(Body))
                Reply(Context, 200, New JObject)
                Return
        End Select

        Dim Query = HttpUtility.ParseQueryString(Request.Url.Query)
        If Request.HttpMethod = "POST" Then Query.Add(HttpUtility.ParseQueryString(Body))
        If String.IsNullOrEmpty(Query("user_key")) Then
            Reply(Context, 403, New JObject From {{"error", "user_key missing"}})
            Return
        End If
        Dim Inc As String() = If(Query("inc"), "").Split(","c)
        Dim MinCertainty As Double = If(Query("minCertainty") Is Nothing, 0.7, Double.Parse(Query("minCertainty"), CultureInfo.InvariantCulture))
        Dim MaxResults As Integer = If(Query("maxResultCount") Is Nothing, 10, Integer.Parse(Query("maxResultCount")))
        Dim MinImageScore As Integer = If(Query("minImageScore") Is Nothing, 1, Integer.Parse(Query("minImageScore")))
        Dim Options As New ReleaseOptions With {.Images = Inc.Contains("images"), .Isrc = Inc.Contains("isrc"), .MinImageScore = MinImageScore}

        Dim Results As New JArray
        SyncLock _Lock
            Select Case Path
                Case "20171116/release"
                    For Each Found In Ranked(_Releases, Function(r) TitleCertainty(Query("title"), r) * Certainty(Query("artist"), r.Value(Of String)("artist")), MinCertainty, MaxResults)
                        Results.Add(ReleaseJson(Found.Item1, Found.Item2, Options))
                    Next
                Case "20171116/artist"
                    For Each Found In Ranked(_Artists, Function(a) Certainty(Query("called"), a.Value(Of String)("name")), MinCertainty, MaxResults)
                        Dim Artist = CType(Found.Item1.DeepClone, JObject)
                        Artist("score") = Found.Item2
                        If Not Options.Images Then Artist.Remove("images")
                        Results.Add(Artist)
                    Next
                Case "20171116/track"
                    Dim Tracks = From r In _Releases, t In If(r("tracks"), New JArray).OfType(Of JObject)
                                 Select Release = r, Track = t
                    Dim Matches = Ranked(Tracks.ToList, Function(x) Certainty(Query("title"), x.Track.Value(Of String)("title")) * Certainty(Query("artist"), x.Release.Value(Of String)("artist")), MinCertainty, Integer.MaxValue)
                    For Each Group In Matches.GroupBy(Function(m) (m.Item1.Track.Value(Of String)("title"), m.Item1.Release.Value(Of String)("artist"))).Take(MaxResults)
                        Results.Add(New JObject From {
                            {"title", Group.Key.Item1},
                            {"artists", New JArray(Group.Key.Item2)},
                            {"releases", New JArray(Group.Select(Function(m) ReleaseJson(m.Item1.Release, m.Item2, Options)))}})
                    Next
                Case Else
                    Reply(Context, 404, New JObject From {{"error", "unknown query " & Path}})
                    Return
            End Select
        End SyncLock
        Reply(Context, 200, Results)
    End Sub

    Private Class ReleaseOptions
        Public Images As Boolean
        Public Isrc As Boolean
        Public MinImageScore As Integer
    End Class

    ''' <summary>The items of certainty MinCertainty or more (and above 0), most certain first.</summary>
    Private Shared Function Ranked(Of T)(Items As IEnumerable(Of T), Score As Func(Of T, Double), MinCertainty As Double, MaxResults As Integer) As List(Of Tuple(Of T, Double))
        Return (From i In Items Let s = Score(i) Where s > 0 AndAlso s >= MinCertainty
                Order By s Descending Select Tuple.Create(i, s)).Take(MaxResults).ToList
    End Function

    ''' <summary>How well Wanted names the release: its own title, or the best of its tracks' titles.</summary>
    Private Shared Function TitleCertainty(Wanted As String, Release As JObject) As Double
        Return If(Release("tracks"), New JArray).OfType(Of JObject).Select(Function(t) Certainty(Wanted, t.Value(Of String)("title"))).
            Concat({Certainty(Wanted, Release.Value(Of String)("title"))}).Max
    End Function

    ''' <summary>1 for the same name, 0.75 where one holds the other, else 0 (spaces, punctuation and case aside).</summary>
    Private Shared Function Certainty(Wanted As String, Name As String) As Double
        Dim A = Normalise(Wanted), B = Normalise(Name)
        If A = "" OrElse B = "" Then Return 0
        If A = B Then Return 1
        Return If(A.Contains(B) OrElse B.Contains(A), 0.75, 0)
    End Function

    Private Shared Function Normalise(Text As String) As String
        Return New String(If(Text, "").ToLowerInvariant.Where(AddressOf Char.IsLetterOrDigit).ToArray)
    End Function

    Private Shared Function ImageScore(Image As JObject) As Integer
        Dim Side = Math.Min(Image.Value(Of Integer)("width"), Image.Value(Of Integer)("height"))
        Return If(Side >= 500, 5, If(Side >= 300, 4, If(Side >= 200, 3, If(Side >= 100, 2, 1))))
    End Function

    ''' <summary>A release as the service sends it: one medium holding its tracks, images and ISRCs as asked.</summary>
    Private Shared Function ReleaseJson(Release As JObject, Score As Double, Options As ReleaseOptions) As JObject
        Dim Tracks As New JArray
        For Each Track As JObject In If(Release("tracks"), New JArray)
            Dim Isrc = Track.Value(Of String)("isrc")
            Tracks.Add(New JObject From {
                {"title", Track("title")},
                {"artists", New JArray(Release.Value(Of String)("artist"))},
                {"isrc", If(Options.Isrc AndAlso Isrc > "", New JArray(Isrc), New JArray)}})
        Next
        Dim Result As New JObject From {
            {"title", Release("title")},
            {"artist", Release("artist")},
            {"year", Release("year")},
            {"media", New JArray(New JObject From {{"tracks", Tracks}})},
            {"score", Score}}
        If Options.Images Then
            Result("images") = New JArray(If(Release("images"), New JArray).OfType(Of JObject).Where(Function(i) ImageScore(i) >= Options.MinImageScore))
        End If
        Return Result
    End Function

    Private Shared Sub Reply(Context As HttpListenerContext, Status As Integer, Body As JToken)
        Dim Bytes = Encoding.UTF8.GetBytes(Body.ToString(Newtonsoft.Json.Formatting.None))
        With Context.Response
            .StatusCode = Status
            .ContentType = "application/json; charset=utf-8"
            .ContentLength64 = Bytes.Length
            .OutputStream.Write(Bytes, 0, Bytes.Length)
            .Close()
        End With
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Listener.Close()
    End Sub

End Class
