Imports System.Drawing
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows.Forms
Imports GaldeLio.TwitterCapture
Imports LinqToTwitter
Imports TwitterApiStandIn
Imports TwitterSubscriberStandIn

''' <summary>
''' 011 Twitter Capture through frmMain and CTwitter, against the Twitter API stand-in (started
''' here) and the subscriber stand-in's window. Forms need a display (xvfb-run).
''' </summary>
<Collection("TwitterCapture")>
Public Class TwitterCaptureTests
    Implements IDisposable

    ''' <summary>
    ''' The constructor blanks the tokens in these three keys before each test. TOKENS_REG is where
    ''' an authorised frmMain stores them, and SETTINGS_REG holds the poll limit that one test sets.
    ''' </summary>
    Private Const TOKENS_REG As String = "HKEY_CURRENT_USER\Software\GaldeLio\Utils\TwitterCapture v4.5"
    Private Const MACHINE_TOKENS_REG As String = "HKEY_LOCAL_MACHINE\Software\GaldeLio\Utils\TwitterCapture v4.5"
    Private Const LEGACY_TOKENS_REG As String = "HKEY_CURRENT_USER\Software\PrinoVik\Myriad News v4\Capture\Twitter"
    Private Const SETTINGS_REG As String = "HKEY_LOCAL_MACHINE\SOFTWARE\GaldeLio\Myriad News v4.5\Capture\Twitter"

    ''' <summary>
    ''' xUnit makes a new instance of the class for each test, so every test gets its own
    ''' TwitterApiServer with no earlier tweets, and Dispose stops it again.
    ''' </summary>
    Private ReadOnly _Server As New TwitterApiServer(0)

    Public Sub New()
        ' Points the Twitter API base address at this test's server.
        TwitterApiSettings.BaseAddress = _Server.BaseAddress
        ' Tokens are set to empty strings rather than deleted, so each test starts unauthorised,
        ' whatever an earlier test stored in the current, machine or legacy key.
        For Each Key In {TOKENS_REG, MACHINE_TOKENS_REG, LEGACY_TOKENS_REG}
            My.Computer.Registry.SetValue(Key, "AccessToken", "")
            My.Computer.Registry.SetValue(Key, "OAuthToken", "")
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Server.Dispose()
    End Sub

    <Fact>
    Public Sub CopyDataTextAddsRemovesAndClearsFeeds()
        OnUiThread(Sub()
                       Dim Capture As New frmMain, Subscriber As New SubscriberForm, Other As New SubscriberForm
                       Capture.Show() : Subscriber.Show() : Other.Show()
                       ' Setting CaptureWindow to frmMain's handle makes each Send deliver its
                       ' text to that window. NotifyHWND names the window that owns the feed.
                       Subscriber.CaptureWindow = CInt(Capture.Handle)
                       Other.CaptureWindow = CInt(Capture.Handle)

                       ' "@Bob" and "bob" count as one feed: the leading @ and the case are
                       ' ignored, and the first spelling, without its @, is the one listed. The
                       ' lower-case action and the quoted "alice" are accepted too.
                       Subscriber.Send("Action=ADDFEED NotifyHWND=" & CInt(Subscriber.Handle) & " ScreenName=@Bob LastTweetID=5")
                       Subscriber.Send("Action=ADDFEED NotifyHWND=" & CInt(Subscriber.Handle) & " ScreenName=bob")
                       Subscriber.Send("Action=addfeed NotifyHWND=" & CInt(Subscriber.Handle) & " ScreenName=""alice""")
                       Other.Send("Action=ADDFEED NotifyHWND=" & CInt(Other.Handle) & " ScreenName=carol")
                       ' The list is expected in alphabetical order with case ignored, not in the
                       ' order the feeds were added.
                       Assert.Equal({"alice", "Bob", "carol"}, Capture.lstUsers.Items.Cast(Of String))

                       ' REMOVEFEED matches "BOB" regardless of case.
                       Subscriber.Send("Action=REMOVEFEED NotifyHWND=" & CInt(Subscriber.Handle) & " ScreenName=BOB")
                       Assert.Equal({"alice", "carol"}, Capture.lstUsers.Items.Cast(Of String))

                       ' CLEARALL drops only the feeds of the window it names.
                       Subscriber.Send("Action=CLEARALL NotifyHWND=" & CInt(Subscriber.Handle))
                       Assert.Equal({"carol"}, Capture.lstUsers.Items.Cast(Of String))

                       Capture.Dispose() : Subscriber.Dispose() : Other.Dispose()
                   End Sub)
    End Sub

    <Fact>
    Public Sub PollIntervalFollowsMaxTwitterRequestsPerQuarterHour()
        ' A quarter hour is 900000 ms, and divided by 3 requests that gives the 300000 ms checked
        ' below.
        My.Computer.Registry.SetValue(SETTINGS_REG, "MaxTwitterRequestsPerQuarterHour", 3)
        Try
            OnUiThread(Sub()
                           Dim Capture As New frmMain, Subscriber As New SubscriberForm With {.CaptureWindow = CInt(Capture.Handle)}
                           Capture.Show() : Subscriber.Show()
                           Subscriber.Send("Action=ADDFEED NotifyHWND=" & CInt(Subscriber.Handle) & " ScreenName=bob")
                           ' One feed, 3 requests a quarter hour: every 5 minutes.
                           Assert.Equal(300000, Capture.tmrPoll.Interval)
                           Capture.Dispose() : Subscriber.Dispose()
                       End Sub)
        Finally
            ' Deleting the value in Finally keeps the limit from reaching later tests. The key
            ' path is SETTINGS_REG without its hive prefix.
            Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\GaldeLio\Myriad News v4.5\Capture\Twitter", True).DeleteValue("MaxTwitterRequestsPerQuarterHour")
        End Try
    End Sub

    <Fact>
    Public Sub PinAuthorisationStoresWorkingTokens()
        ' The tweet is added before authorising, so the read below has something to return once
        ' the stored tokens are used.
        _Server.AddTweet("bob", "Hello")
        StoreTokens()

        ' A non-empty AccessToken shows that authorisation wrote to the per-user key the
        ' constructor blanked.
        Assert.NotEqual("", My.Computer.Registry.GetValue(TOKENS_REG, "AccessToken", ""))
        ' Tokens an older version left in the legacy key.
        My.Computer.Registry.SetValue(LEGACY_TOKENS_REG, "AccessToken", "stale")
        My.Computer.Registry.SetValue(LEGACY_TOKENS_REG, "OAuthToken", "stale")
        ' A new CTwitter reads the newly stored tokens, and the API accepts them.
        Assert.Equal("Hello", New CTwitter().GetLatestTweet("bob").Text)
    End Sub

    <Fact>
    Public Sub LatestDirectMessageOnAFreshInstance()
        ' With no frmMain left open, a fresh CTwitter must find the stored tokens by itself to
        ' read the direct message.
        _Server.AddDirectMessage("bob", "Psst")
        StoreTokens()

        Assert.Equal("Psst", New CTwitter().GetLatestDirectMessage("bob").Text)
    End Sub

    <Fact>
    Public Sub RefusedPinStoresNoTokens()
        OnUiThread(Sub()
                       Dim Capture As New frmMain
                       ' The given PIN replaces the one the authorisation page shows. It is
                       ' expected to be refused, the status panel to say so, and AccessToken to
                       ' stay the empty string the constructor set.
                       StartAuthorised(Capture, "0000000")
                       Assert.Equal("Authentication failure", Capture.lblStatusPanel.Text)
                       Capture.Dispose()
                   End Sub)

        Assert.Equal("", CStr(My.Computer.Registry.GetValue(TOKENS_REG, "AccessToken", "")))
    End Sub

    <Fact>
    Public Sub ExitAnsweredNoKeepsTheTrayIcon()
        OnUiThread(Sub()
                       Dim Capture As New frmMain
                       StartAuthorised(Capture, Nothing)
                       ' Minimised, as frmMain_Resize leaves it (Xvfb has no window manager to minimise it).
                       Capture.Hide() : Capture.notMain.Visible = True
                       ' The box is answered by a timer started before the click, since
                       ' PerformClick does not return while the box is open. The timer's ticks
                       ' still run in the box's message loop every 200 ms.
                       Dim Answerer As New Windows.Forms.Timer With {.Interval = 200}
                       AddHandler Answerer.Tick, Sub()
                                                     ' The box is found by its form's type name, and its
                                                     ' No button by its text with the & mnemonic marker
                                                     ' removed.
                                                     Dim Box = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType.Name = "MessageBoxForm")
                                                     If Box Is Nothing Then Return
                                                     ' Stopping the timer first keeps a later tick from
                                                     ' looking for a second box.
                                                     Answerer.Stop()
                                                     Box.Controls.OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = "No").PerformClick()
                                                 End Sub
                       Answerer.Start()
                       ' The tray menu's Exit, answered No: the app runs on, reachable from its tray icon.
                       Capture.notMain.ContextMenu.MenuItems(1).PerformClick()
                       Answerer.Dispose()
                       ' frmMain stays alive, so its tray icon must still be visible.
                       Assert.True(Capture.notMain.Visible)
                       Capture.Dispose()
                   End Sub)
    End Sub

    <Fact>
    Public Sub PollingHandsOnOnlyTweetsNewerThanLastTweetID()
        ' A 4×4 PNG saved in the temp folder is attached to the second tweet, so its downloaded
        ' copy can be compared byte for byte.
        Dim Photo As String = Path.Combine(Path.GetTempPath, "twitter-capture-test.png")
        Using Picture As New Bitmap(4, 4)
            Picture.Save(Photo, Imaging.ImageFormat.Png)
        End Using
        ' The test expects the photo tweet to get the ID FirstID + 1. Alice's tweet must not reach
        ' a subscriber that only follows bob.
        Dim FirstID As ULong = _Server.AddTweet("bob", "Old news")
        _Server.AddTweet("bob", "With a ""photo""", Photo)
        _Server.AddTweet("alice", "Not followed")

        OnUiThread(Sub()
                       Dim Capture As New frmMain, Subscriber As New SubscriberForm With {.CaptureWindow = CInt(Capture.Handle)}
                       Subscriber.Show()
                       StartAuthorised(Capture, Nothing)
                       Assert.Equal("Ready", Capture.lblStatusPanel.Text)

                       ' LastTweetID=FirstID marks "Old news" as already seen, so only the later
                       ' bob tweet is handed on.
                       Subscriber.Send("Action=ADDFEED NotifyHWND=" & CInt(Subscriber.Handle) & " ScreenName=bob LastTweetID=" & FirstID)
                       ' Waiting for "Waiting..." as well makes sure the poll has finished, not
                       ' just sent its first message.
                       Assert.True(PumpUntil(Function() Subscriber.Received.Count > 0 AndAlso Capture.lblStatusPanel.Text = "Waiting..."))
                       Dim Tweet As String = Assert.Single(Subscriber.Received)
                       ' The message is a run of Name="value" pairs. HasImage is "-1" for a tweet
                       ' with a picture, quotes in the tweet text appear as {22}, and
                       ' ImageFilename names the downloaded copy of the photo.
                       Assert.StartsWith("DataType=""Tweet"" Reference=""1"" ScreenName=""bob"" TweetID=""" & (FirstID + 1UL) & """", Tweet)
                       Assert.Contains("HasImage=""-1""", Tweet)
                       Assert.EndsWith("TweetText=""With a {22}photo{22}""", Tweet)
                       Dim Downloaded As String = Regex.Match(Tweet, "ImageFilename=""([^""]+\.png)""").Groups(1).Value
                       Assert.Equal(File.ReadAllBytes(Photo), File.ReadAllBytes(Downloaded))

                       ' The next check hands on only what came after.
                       Dim NewID As ULong = _Server.AddTweet("bob", "Newest")
                       ' Check Tweets Now starts a poll straight away instead of waiting for
                       ' tmrPoll.
                       Capture.mnuCheckTweetsNow.PerformClick()
                       Assert.True(PumpUntil(Function() Subscriber.Received.Count = 2 AndAlso Capture.lblStatusPanel.Text = "Waiting..."))
                       Assert.Contains("TweetID=""" & NewID & """", Subscriber.Received(1))
                       ' The log's last line shows the screen name and text of the newest tweet
                       ' handed on.
                       Assert.Contains("bob : Newest", Capture.lstLog.Items.Cast(Of String).Last)

                       ' A feed whose window has gone is dropped at the next poll.
                       Subscriber.Dispose()
                       Capture.mnuCheckTweetsNow.PerformClick()
                       Assert.Empty(Capture.lstUsers.Items)
                       Capture.Dispose()
                   End Sub)
    End Sub

    <Fact>
    Public Sub FeedsAddedTogetherArePolledOnce()
        ' The request lines are read from console output. Console.Out is swapped for a
        ' StringWriter during the two ADDFEEDs and put back in Finally, even if the wait fails.
        Dim Requests As New StringWriter, Output As TextWriter = Console.Out
        OnUiThread(Sub()
                       Dim Capture As New frmMain, Subscriber As New SubscriberForm With {.CaptureWindow = CInt(Capture.Handle)}
                       Subscriber.Show()
                       StartAuthorised(Capture, Nothing)
                       Console.SetOut(Requests)
                       Try
                           Subscriber.Send("Action=ADDFEED NotifyHWND=" & CInt(Subscriber.Handle) & " ScreenName=alice")
                           Subscriber.Send("Action=ADDFEED NotifyHWND=" & CInt(Subscriber.Handle) & " ScreenName=bob")
                           ' The wait ends when the poll is over and bob's request has been
                           ' written.
                           Assert.True(PumpUntil(Function() Capture.lblStatusPanel.Text = "Waiting..." AndAlso Requests.ToString.Contains("screen_name=bob")))
                       Finally
                           Console.SetOut(Output)
                       End Try
                       ' One poll: each feed is asked for once.
                       Assert.Equal(2, Regex.Matches(Requests.ToString, "user_timeline").Count)
                       Capture.Dispose() : Subscriber.Dispose()
                   End Sub)
    End Sub

    <Fact>
    Public Sub FeedRemovedDuringAPollLeavesPollingRunning()
        _Server.AddTweet("alice", "First")
        OnUiThread(Sub()
                       Dim Capture As New frmMain, Subscriber As New SubscriberForm With {.CaptureWindow = CInt(Capture.Handle)}
                       ' Exceptions raised in frmMain's handlers on this thread go to
                       ' Application.ThreadException, so this handler records them for the
                       ' assertion at the end.
                       Dim Failure As Exception = Nothing
                       Dim OnFailure As ThreadExceptionEventHandler = Sub(s, e) Failure = e.Exception
                       AddHandler Application.ThreadException, OnFailure
                       Subscriber.Show()
                       StartAuthorised(Capture, Nothing)
                       Subscriber.Send("Action=ADDFEED NotifyHWND=" & CInt(Subscriber.Handle) & " ScreenName=alice")
                       Subscriber.Send("Action=ADDFEED NotifyHWND=" & CInt(Subscriber.Handle) & " ScreenName=bob")
                       ' The first poll hands on alice's "First", and bob has no tweets, so
                       ' exactly one message arrives.
                       Assert.True(PumpUntil(Function() Subscriber.Received.Count = 1 AndAlso Capture.lblStatusPanel.Text = "Waiting..."))

                       ' bob goes while the poll waits after alice's feed.
                       _Server.AddTweet("alice", "Second")
                       Capture.mnuCheckTweetsNow.PerformClick()
                       Assert.True(PumpUntil(Function() Subscriber.Received.Count = 2))
                       Subscriber.Send("Action=REMOVEFEED NotifyHWND=" & CInt(Subscriber.Handle) & " ScreenName=bob")
                       Dim PollOver As DateTime = Now.AddSeconds(3)
                       PumpUntil(Function() Now > PollOver)

                       ' A third poll that still delivers, with no exception recorded, shows that
                       ' removing a feed mid-poll left polling running.
                       _Server.AddTweet("alice", "Third")
                       Capture.mnuCheckTweetsNow.PerformClick()
                       Assert.True(PumpUntil(Function() Subscriber.Received.Count = 3))
                       RemoveHandler Application.ThreadException, OnFailure
                       Assert.Null(Failure)
                       Capture.Dispose() : Subscriber.Dispose()
                   End Sub)
    End Sub

    ''' <summary>Authorises a frmMain as a user would, which stores the tokens.</summary>
    Private Sub StoreTokens()
        OnUiThread(Sub()
                       Dim Capture As New frmMain
                       StartAuthorised(Capture, Nothing)
                       Capture.Dispose()
                   End Sub)
    End Sub

    ''' <summary>
    ''' Shows frmMain and lets its authorisation timer run, typing the PIN (Pin, or the one the
    ''' authorisation page gives) into frmBrowser as a user would.
    ''' </summary>
    Private Shared Sub StartAuthorised(Capture As frmMain, Pin As String)
        ' The timer is started before Show because showing frmMain starts authorisation. The
        ' frmBrowser that authorisation opens is then looked for every 200 ms.
        Dim PinTyper As New Windows.Forms.Timer With {.Interval = 200}
        AddHandler PinTyper.Tick, Sub()
                                      ' frmBrowser counts as ready once lblInfo is visible. The
                                      ' last line of lblInfo's text is the authorisation page
                                      ' address, which is fetched to read the PIN after the
                                      ' oauth_pin marker when no Pin is given.
                                      Dim Browser = Application.OpenForms.OfType(Of frmBrowser).FirstOrDefault(Function(f) f.Visible AndAlso f.lblInfo.Visible)
                                      If Browser Is Nothing Then Return
                                      ' Stopping the timer first keeps the PIN from being typed
                                      ' twice.
                                      PinTyper.Stop()
                                      Dim Page As String = New WebClient().DownloadString(Browser.lblInfo.Text.Split(ChrW(10)).Last.Trim)
                                      Browser.txtPIN.Text = If(Pin, Regex.Match(Page, "oauth_pin"">(\d+)<").Groups(1).Value)
                                      Browser.btnOK.PerformClick()
                                  End Sub
        PinTyper.Start()
        Capture.Show()
        ' Either status ends the wait, and the callers check which one it was. If neither appears
        ' within 30 seconds, PumpUntil returns False and the assertion fails.
        Assert.True(PumpUntil(Function() Capture.lblStatusPanel.Text = "Ready" OrElse Capture.lblStatusPanel.Text = "Authentication failure"))
        PinTyper.Dispose()
    End Sub

    ''' <summary>
    ''' Checks Condition every 20 ms, calling DoEvents between checks so timers, window messages and
    ''' Await continuations on this thread keep running. At the 30-second deadline it returns False
    ''' rather than throwing, so the caller's Assert.True reports the failure.
    ''' </summary>
    Private Shared Function PumpUntil(Condition As Func(Of Boolean)) As Boolean
        Dim Deadline As DateTime = Now.AddSeconds(30)
        Do Until Condition()
            If Now > Deadline Then Return False
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Runs a test on the one UI thread these tests share: Mono's WinForms sends every
    ''' synchronisation context post (an Await's continuation) to the first UI thread.
    ''' </summary>
    Private Shared Sub OnUiThread(Test As Action)
        ' Queues the test on the UI thread and blocks until the test ends. A failure is rethrown
        ' here through ExceptionDispatchInfo, so xUnit sees the original stack trace.
        Dim Failure As Exception = Nothing
        Using Done As New ManualResetEventSlim
            UiWork.Add(Sub()
                           Try
                               Test()
                           Catch ex As Exception
                               Failure = ex
                           Finally
                               Done.Set()
                           End Try
                       End Sub)
            Done.Wait()
        End Using
        If Failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(Failure).Throw()
    End Sub

    ''' <summary>
    ''' Shared fields initialise in the order written, so UiWork exists before StartUiThread's
    ''' thread begins taking work from it.
    ''' </summary>
    Private Shared ReadOnly UiWork As New Concurrent.BlockingCollection(Of Action)
    Private Shared ReadOnly UiThread As Thread = StartUiThread()

    Private Shared Function StartUiThread() As Thread
        StartUiThread = New Thread(Sub()
                                       ' The WindowsFormsSynchronizationContext makes Await
                                       ' continuations inside tests resume on this thread. The
                                       ' loop runs each queued test in turn and never ends, since
                                       ' nothing calls CompleteAdding.
                                       SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext)
                                       For Each Work In UiWork.GetConsumingEnumerable
                                           Work()
                                       Next
                                   End Sub) With {.IsBackground = True}
        ' IsBackground lets the process exit while the thread is still waiting for work, and the
        ' STA apartment that WinForms needs must be set before Start.
        StartUiThread.SetApartmentState(ApartmentState.STA)
        StartUiThread.Start()
    End Function

End Class
