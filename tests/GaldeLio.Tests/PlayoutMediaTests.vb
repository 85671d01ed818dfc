Imports System.Threading
Imports GaldeLio.MyriadPlayoutCore5.OneMusicApi
Imports Newtonsoft.Json.Linq
Imports OneMusicApiStandIn

''' <summary>
''' 007 OneMusicApi.Api (track, release and artist lookups) against the OneMusic API stand-in
''' started here.
''' </summary>
<Collection("OneMusicApi")>
Public Class OneMusicApiTests
    Implements IDisposable

    Private ReadOnly _Server As New OneMusicApiServer(0)

    Public Sub New()
        ' BASEURL is set on the type and one test changes it, so it is set again here because each
        ' test gets a new instance. The Collection attribute keeps these tests from running in
        ' parallel with each other.
        Api.BASEURL = _Server.BaseAddress & "20171116/"
        ' The album has two tracks that carry ISRCs and one 400×400 cover. The release added after
        ' it has a single track with no ISRC and no images.
        _Server.AddRelease(JObject.Parse("{""title"":""SBTRKT"",""artist"":""SBTRKT"",""year"":""2011-05-09"",
            ""tracks"":[{""title"":""Wildfire"",""isrc"":""GBBKS1100123""},{""title"":""Pharaohs"",""isrc"":""GBBKS1100124""}],
            ""images"":[{""url"":""http://127.0.0.1/sbtrkt.jpg"",""width"":400,""height"":400}]}"))
        _Server.AddRelease(JObject.Parse("{""title"":""Wildfire"",""artist"":""SBTRKT"",""year"":""2012"",""tracks"":[{""title"":""Wildfire (Remix)""}]}"))
        ' The first artist carries three URIs and the second carries none.
        _Server.AddArtist(JObject.Parse("{""name"":""SBTRKT"",""uris"":[""https://www.discogs.com/artist/1"",""https://en.wikipedia.org/wiki/SBTRKT_(musician)"",""https://twitter.com/sbtrkt""]}"))
        _Server.AddArtist(JObject.Parse("{""name"":""SBTRKT Tribute Band"",""uris"":[]}"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Server.Dispose()
    End Sub

    <Fact>
    Public Sub ReleasesWithoutTopScoredImagesAreAskedForAgainAtALowerImageScore()
        ' The only cover is 400 pixels a side (image score 4): the first request (score 5) finds
        ' releases without images, the second returns them with it.
        Dim releases = Api.GetReleasesAsync("Wildfire", "sbtrkt", True, 0.0, CancellationToken.None, True).Result
        Dim album = releases.Single(Function(r) r.Title = "SBTRKT")
        Assert.True(album.HasImages)
        Assert.Equal("http://127.0.0.1/sbtrkt.jpg", album.Images.Single.Url)
        Assert.Equal(New Date(2011, 5, 9), album.YearAsDate)
        ' Each track's ISRC is a collection that holds a single code.
        Assert.Equal({"GBBKS1100123", "GBBKS1100124"}, album.TracksWithIsrc.Select(Function(t) t.ISRC.Single))
        Dim singleRelease = releases.Single(Function(r) r.Title = "Wildfire")
        ' TracksWithIsrc is Nothing, not an empty list, when no track has an ISRC.
        Assert.Null(singleRelease.TracksWithIsrc)
        Assert.False(singleRelease.HasImages)
    End Sub

    <Fact>
    Public Sub ReleasesWithoutImagesAreAskedForOnce()
        ' Only the album holds a track titled "Pharaohs", and with False no images come back.
        Dim releases = Api.GetReleasesAsync("Pharaohs", "SBTRKT", False, 0.0, CancellationToken.None, True).Result
        Assert.Equal("SBTRKT", releases.Single.Title)
        Assert.False(releases.Single.HasImages)
    End Sub

    <Fact>
    Public Sub TracksComeWithTheirReleases()
        Dim tracks = Api.GetTracksAsync("Wildfire", "SBTRKT", False, CancellationToken.None, True).Result
        Dim wildfire = tracks.Single(Function(t) t.Title = "Wildfire")
        Assert.Equal({"SBTRKT"}, wildfire.Artists)
        Assert.Equal("SBTRKT", wildfire.Releases.Single.Title)
        ' A title that is only blank gives Nothing instead of a request result.
        Assert.Null(Api.GetTracksAsync(" ", "SBTRKT", False, CancellationToken.None, True).Result)
    End Sub

    <Fact>
    Public Sub ArtistsGiveTheirWikipediaPageAndTwitterNameAboveTheMinimumCertainty()
        Dim artists = Api.GetArtistsAsync("SBTRKT", False, 0.0, CancellationToken.None, True).Result
        Assert.Equal(2, artists.Count)
        ' The Wikipedia page and the Twitter name are taken from the end of the artist's matching
        ' URIs.
        Assert.Equal("SBTRKT_(musician)", artists(0).GetWikipediaPage)
        Assert.Equal("sbtrkt", artists(0).GetTwitterUsername)
        ' An artist with no such URI gives an empty string, not Nothing.
        Assert.Equal("", artists(1).GetWikipediaPage)
        ' The tribute band only holds the name asked for (certainty 0.75).
        Assert.Equal({"SBTRKT"}, Api.GetArtistsAsync("SBTRKT", False, 0.9, CancellationToken.None, True).Result.Select(Function(a) a.Name))
    End Sub

    <Fact>
    Public Sub AFailedRequestGivesNothing()
        ' The server does not serve this base path, so the failed request yields Nothing rather
        ' than an exception.
        Api.BASEURL = _Server.BaseAddress & "19990101/"
        Assert.Null(Api.GetArtistsAsync("SBTRKT", False, 0.0, CancellationToken.None, True).Result)
        Assert.Null(Api.GetReleasesAsync("Wildfire", "SBTRKT", True, 0.0, CancellationToken.None, True).Result)
    End Sub

    <Fact>
    Public Sub ACancelledRequestGivesNothing()
        ' A token that is already cancelled also gives Nothing rather than an exception.
        Assert.Null(Api.GetReleasesAsync("Wildfire", "SBTRKT", True, 0.0, New CancellationToken(True), True).Result)
    End Sub

    <Fact>
    Public Sub TrackTitlesMatchWithoutBracketsCaseOrPunctuation()
        ' Matching ignores bracketed parts, case and apostrophes. A title with extra words does
        ' not match.
        Dim matcher As New TrackTitleMatcher("Don't Stop (Remastered 2011)")
        Assert.True(matcher.IsTitleMatch(New Track With {.Title = "DONT STOP"}))
        Assert.True(matcher.IsTitleMatch(New Track With {.Title = "Don't Stop [Live]"}))
        Assert.False(matcher.IsTitleMatch(New Track With {.Title = "Don't Stop Me Now"}))
    End Sub

End Class
