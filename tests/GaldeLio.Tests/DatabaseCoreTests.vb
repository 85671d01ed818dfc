Imports GaldeLio.Directory5
Imports GaldeLio.MyriadDatabaseCore5

' The core of 005 that runs without a database or WPF: where a station's log files are found, the
' players' fade timing, and the media and log rights kept in a user's permissions. (The edit check itself,
' DbCoreShared.CanEditMediaItem, sits in a class that holds WPF windows, so it is checked by
' reading.)

Public Class LogFilesLocationTests

    <Fact>
    Public Sub MainLogOfAnHourIsNamedByItsDateInTheFirstFolderOnly()
        ' With both trailing constructor flags False, only the first entry of FilePaths is used,
        ' so the expected result holds one path and "spare" never appears; the name is Prefix,
        ' then the date formatted by FilenameFormat, then Suffix.
        Dim mainLogs As New LogFilesLocation(Nothing, 1, "MainLogs", False, False) With {.Prefix = "M", .Suffix = ".log", .FilenameFormat = "yyMMdd"}
        mainLogs.FilePaths.Add("main")
        mainLogs.FilePaths.Add("spare")

        ' The 14:00 time is passed in but is not part of the expected name, because yyMMdd formats
        ' only the day.
        Assert.Equal({Path.Combine("main", "M240115.log")}, mainLogs.GetFilenames(New Date(2024, 1, 15, 14, 0, 0)))
    End Sub

    <Fact>
    Public Sub AdvertLogsComeFromEveryFolderThatIsSet()
        ' With both flags True and no Prefix, each name is just the date formatted as yyyyMMdd
        ' followed by .txt.
        Dim advertLogs As New LogFilesLocation(Nothing, 1, "AdvertsLogs", True, True) With {.FilenameFormat = "yyyyMMdd", .Suffix = ".txt"}
        advertLogs.FilePaths.Add("north")
        ' A folder that is only whitespace yields no path, which is why two paths are expected
        ' from three entries.
        advertLogs.FilePaths.Add(" ")
        advertLogs.FilePaths.Add("south")

        Assert.Equal({Path.Combine("north", "20240115.txt"), Path.Combine("south", "20240115.txt")}, advertLogs.GetFilenames(New Date(2024, 1, 15)))
    End Sub

    <Fact>
    Public Sub EncoderSettingsStoredWithoutTheControlKeyStillLoad()
        Dim encoder As New Stations.Settings.Connections.EncoderSettings
        ' The stored JSON lacks AllowEncoderControl, yet SetFromSettingsString still returns True
        ' and fills the two properties it does hold.
        Assert.True(encoder.SetFromSettingsString("{""ExternalReference"":""Studio2"",""SendNowPlayingInformation"":false}"))
        Assert.Equal("Studio2", encoder.ExternalReference)
        Assert.False(encoder.SendNowPlayingInformation)
        ' The property missing from the JSON keeps its default, which is True.
        Assert.True(encoder.AllowEncoderControl)
    End Sub

End Class

Public Class PlayerFadeTests

    <Fact>
    Public Sub FadeLetsTheNextItemStartAtItsFirePercent()
        Dim volumes As New DatabaseSettings.PlayerVolumesSettings With {.GeneralVolume = 100, .FadeFirePercent = 65}

        ' A 4 s fade from 100% reaches 65% after 35% of it: 1.4 s, leaving 2.6 s.
        Assert.Equal(TimeSpan.FromSeconds(1.4), volumes.GetFadePreOffset(TimeSpan.FromSeconds(4)))
        ' The pre-offset and the post duration split the 4 s fade between them: 4 − 1.4 = 2.6 s.
        Assert.Equal(TimeSpan.FromSeconds(2.6), volumes.GetFadePostDuration(TimeSpan.FromSeconds(4)))
    End Sub

    <Fact>
    Public Sub FadeFiringAtOrAboveTheGeneralVolumeFiresAtOnce()
        ' The fire percent of 65 is above the general volume of 60, so the fade reaches it at its
        ' start and the offset is zero rather than negative.
        Dim volumes As New DatabaseSettings.PlayerVolumesSettings With {.GeneralVolume = 60, .FadeFirePercent = 65}
        Assert.Equal(TimeSpan.Zero, volumes.GetFadePreOffset(TimeSpan.FromSeconds(4)))
        ' The overload that takes two more values gives zero here as well, when passed 0 and 65.
        Assert.Equal(TimeSpan.Zero, volumes.GetFadePreOffset(TimeSpan.FromSeconds(4), 0, 65))
    End Sub

End Class

Public Class MediaPermissionsTests

    <Fact>
    Public Sub WriteRangesAndRightsAreKeptInTheDirectoryPermissions()
        Dim permissions As New MyriadPermissions
        permissions.MediaItems.WriteRanges.Add(Tuple.Create(1000, 1999))
        permissions.MediaItems.WriteRanges.Add(Tuple.Create(5000, 5009))
        permissions.MediaItems.CanPublishItems = False
        Dim stored As New PermissionsList
        ' The rights are written into a PermissionsList, and a fresh MyriadPermissions reads them
        ' back, so only what the list stores survives.
        permissions.SyncMyriadPermissionsToPermissions(stored)

        Dim readBack As New MyriadPermissions
        readBack.SyncMyriadPermissionsFromPermissions(stored)

        ' Both ranges come back in the order they were added.
        Assert.Equal({Tuple.Create(1000, 1999), Tuple.Create(5000, 5009)}, readBack.MediaItems.WriteRanges)
        Assert.False(readBack.MediaItems.CanPublishItems)
        ' CanImportRemotely was never touched, and it reads back as True.
        Assert.True(readBack.MediaItems.CanImportRemotely)
    End Sub

    <Fact>
    Public Sub LogEditingLoadsAsStoredWhateverTheFlagsWereBefore()
        Dim permissions As New MyriadPermissions
        permissions.Log.CanEditLog = False
        Dim stored As New PermissionsList
        permissions.SyncMyriadPermissionsToPermissions(stored)

        Dim readBack As New MyriadPermissions
        ' The mass-edit flags are cleared on the reading object before the read, to show that
        ' reading replaces them with the stored values rather than keeping them.
        readBack.Log.CanMassEditLog = False
        readBack.Log.CanMassEditLogRemotely = False
        readBack.SyncMyriadPermissionsFromPermissions(stored)

        Assert.False(readBack.Log.CanEditLog)
        Assert.True(readBack.Log.CanMassEditLog)
        ' CanLockUnlockItems comes back False, although the test never set it before storing.
        Assert.False(readBack.Log.CanLockUnlockItems)
    End Sub

End Class

''' <summary>The playout's Twitter link (TwitterHandler) against the Twitter API stand-in.</summary>
<Collection("TwitterCapture")>
Public Class TwitterHandlerTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new class instance for each test, so each test gets its own server, and
    ''' Dispose stops it.
    ''' </summary>
    Private ReadOnly _Server As New TwitterApiStandIn.TwitterApiServer(0)

    Public Sub New()
        ' BaseAddress is a shared setting, so every LinqToTwitter call goes to this server. The
        ' Collection attribute stops these tests from running in parallel with other tests in the
        ' same collection.
        LinqToTwitter.TwitterApiSettings.BaseAddress = _Server.BaseAddress
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Server.Dispose()
    End Sub

    <Fact>
    Public Sub LatestTweetsOfAnArtistComeWithAnApplicationSignIn()
        _Server.AddTweet("sbtrkt", "New single out today")
        ' A tweet by another screen name is added so the result can show that the search keeps
        ' only the named account.
        _Server.AddTweet("someoneelse", "Not this one")
        Dim Handler As New GaldeLio.MyriadPlayoutCore5.TwitterHandler
        Dim Tweets = Handler.GetLatestTweetsAsync("sbtrkt", True).Result
        ' The handler signed in as the application by itself while fetching the tweets.
        Assert.True(Handler.IsAppAuthenticated)
        Assert.Equal({"New single out today"}, Tweets.Select(Function(t) t.Text))
    End Sub

    <Fact>
    Public Sub UserSearchWithoutStoredTokensGivesNothingSilently()
        _Server.AddTweet("sbtrkt", "New single out today")
        Dim Handler As New GaldeLio.MyriadPlayoutCore5.TwitterHandler
        ' No AuthorizationToken or AuthorizationSecret is set, so the search returns Nothing
        ' instead of throwing, and no user sign-in happens.
        Assert.Null(Handler.GetUserSearchResultsAsync("sbt", 10, True).Result)
        Assert.False(Handler.IsUserAuthenticated)
    End Sub

    <Fact>
    Public Sub UserSearchSignsInAgainAfterAFailedApplicationSignIn()
        _Server.AddTweet("sbtrkt", "New single out today")
        Dim Page As String = ""
        ' The PIN flow runs against the server: GoToTwitterAuthorization downloads the
        ' authorisation page, and GetPin takes the digits that follow oauth_pin in that page.
        Dim Pin As New LinqToTwitter.PinAuthorizer With {
            .CredentialStore = New LinqToTwitter.InMemoryCredentialStore With {.ConsumerKey = "key", .ConsumerSecret = "secret"},
            .GoToTwitterAuthorization = Sub(Link) Page = New Net.WebClient().DownloadString(Link),
            .GetPin = Function() Text.RegularExpressions.Regex.Match(Page, "oauth_pin"">(\d+)<").Groups(1).Value}
        ' Wait blocks until the OAuth token and secret are in the CredentialStore, which the next
        ' line reads.
        Pin.AuthorizeAsync().Wait()
        Dim Handler As New GaldeLio.MyriadPlayoutCore5.TwitterHandler With {.AuthorizationToken = Pin.CredentialStore.OAuthToken, .AuthorizationSecret = Pin.CredentialStore.OAuthTokenSecret}
        Assert.True(Handler.AuthenticateUserAsync(True).Result)

        ' Twitter cannot be reached for the application sign-in, which drops the user's authoriser.
        LinqToTwitter.TwitterApiSettings.BaseAddress = "http://127.0.0.1:1/"
        ' Port 1 on loopback cannot be reached, so the application sign-in fails and the call
        ' returns Nothing rather than throwing.
        Assert.Null(Handler.GetLatestTweetsAsync("sbtrkt", True).Result)
        ' Restoring the address lets the next call reach the server again.
        LinqToTwitter.TwitterApiSettings.BaseAddress = _Server.BaseAddress

        ' The search succeeds, so the handler must have signed the user in again from the token
        ' and secret it holds.
        Dim Users = Handler.GetUserSearchResultsAsync("sbt", 10, True).Result
        Assert.NotNull(Users)
        Assert.Contains("sbtrkt", Users.Select(Function(u) u.ScreenNameResponse))
    End Sub
End Class
