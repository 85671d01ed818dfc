' Gathers extra internet information for a selected smart-info item and reports each source's
' progress through the item's information-level properties. ReadInfoFromInternetAsync is the entry
' point: for media items it first runs two lookups in parallel to fill in missing page names,
' screen names, images, year and ISRC. It then starts the Wikipedia and Twitter reads, which
' depend on those fields, and raises an update each time one finishes. Twitter access goes through
' _TwitterHandler, whose stored tokens CheckUserIsAuthenticatedWithTwitterAsync loads and saves
' back to the database settings. Timings and flags are sent to MetricsWatcher.
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Threading
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.Ui
Imports GaldeLio.MyriadMediaEngineCore5
Imports HtmlAgilityPack
Imports LinqToTwitter

Namespace SmartInfo
Partial Public Class SmartInfoEngine
    Implements INotifyPropertyChanged


#Region "Private Methods"

    ''' <summary>
    ''' Reads additional info for selected song (wiki, twitter) published elsewhere on the internet
    ''' </summary>
    Private Async Function ReadInfoFromInternetAsync(info As SmartInfoItem, ct As CancellationToken, silentMode As Boolean) As Task(Of Boolean)
        ' With no settings or downloading turned off, both sources are marked Disabled so the UI
        ' shows them as unavailable rather than loading.
        If _Settings Is Nothing OrElse _DownloadItemInformation = False Then
            If info.TwitterInfoLevel <> SmartInfoItem.InformationLevelEnum.Disabled Then info.TwitterInfoLevel = SmartInfoItem.InformationLevelEnum.Disabled
            If info.WikipediaInfoLevel <> SmartInfoItem.InformationLevelEnum.Disabled Then info.WikipediaInfoLevel = SmartInfoItem.InformationLevelEnum.Disabled

            Return False
        End If

        If ct.IsCancellationRequested Then Return False

        Dim totalTimer = Stopwatch.StartNew()

        If info Is Nothing Then Return False

        Dim metricParameters As Dictionary(Of String, String) = New Dictionary(Of String, String)
        metricParameters.Add("itemType", info.ItemType.ToString)

        Dim internetUsed As Boolean = False

        ' Only media items with a positive MediaId get the lookups; other item types skip straight
        ' to the page reads.
        If info.ItemType = MyriadItemTypes.Item And info.MediaId > 0 Then
            internetUsed = True
            Dim items As List(Of Task) = New List(Of Task)
            Dim wikiTask As Task(Of Boolean) = Nothing
            Dim twitterTask As Task(Of Boolean) = Nothing

            ' A blank or whitespace-only value counts as missing, so the first lookup is asked to
            ' find it.
            Dim wikiPageNeeded = String.IsNullOrWhiteSpace(info.WikipediaPage)
            Dim twitterScreenNameNeeded = String.IsNullOrWhiteSpace(info.TwitterScreenName)

            Dim watch = Stopwatch.StartNew
            If wikiPageNeeded Or twitterScreenNameNeeded Then
                metricParameters.Add("wikipediaPageNeeded", wikiPageNeeded.ToString)
                metricParameters.Add("twitterScreenNameNeeded", twitterScreenNameNeeded.ToString)

                ' This task runs ReadOneMusicByIsrcAsync, which is told which of the Wikipedia
                ' page and Twitter screen name to fill.
                wikiTask = Task.Run(Function() ReadOneMusicByIsrcAsync(info, wikiPageNeeded, twitterScreenNameNeeded))
                items.Add(wikiTask)
            End If

            'If no additional info exists, download it
            Dim imagesNeeded = _Settings.AutoDownloadImages And (info.ImageLocations Is Nothing OrElse info.ImageLocations.Count = 0)
            ' Zero is treated as "no year known".
            Dim yearNeeded = info.Year = 0
            Dim isrcNeeded = String.IsNullOrWhiteSpace(info.ISRC)
            If yearNeeded Or imagesNeeded Or isrcNeeded Then
                metricParameters.Add("imagesNeeded", imagesNeeded.ToString)
                metricParameters.Add("yearNeeded", yearNeeded.ToString)
                ' This task runs ReadAllmusicByIsrcAsync for images, year and ISRC. isrcNeeded can
                ' trigger the task but is not added to the metrics.
                twitterTask = Task.Run(Function() ReadAllmusicByIsrcAsync(info, imagesNeeded, yearNeeded, isrcNeeded))
                items.Add(twitterTask)
            End If

            If items.Count > 0 Then
                ' Both lookups must finish before the reads below, because those reads test
                ' WikipediaPage and TwitterScreenName, which the lookups may have just filled.
                Await Task.WhenAll(items)
            End If

            watch.Stop()
            ' Item() adds the key or overwrites it, and the Long duration is stored as its string
            ' form.
            metricParameters.Item("ReadInfoFromOneMusicDuration") = watch.ElapsedMilliseconds
        End If

        Dim pageTaskList As List(Of Task) = New List(Of Task)

        ' A string compares greater than "" only when it is non-empty, so media items always try
        ' Wikipedia while other types need an existing page name.
        If info.ItemType = MyriadItemTypes.Item Or info.WikipediaPage > "" Then
            internetUsed = True
            metricParameters.Add("ReadWikipediaPageNeeded", True.ToString)
            ' The read is started without awaiting so it runs alongside the Twitter read; the loop
            ' below awaits both.
            Dim pageTask = ReadWikipediaInfoAsync(info, ct, silentMode)
            pageTaskList.Add(pageTask)
        Else
            info.WikipediaInfoLevel = SmartInfoItem.InformationLevelEnum.None
        End If

        'Start the twitter read
        If info.ItemType = MyriadItemTypes.Item Or info.TwitterScreenName > "" Then
            ' Either user or app authentication is enough to read tweets; without one, Twitter is
            ' shown as Disabled instead of None.
            If _TwitterHandler IsNot Nothing AndAlso (_TwitterHandler.IsUserAuthenticated Or _TwitterHandler.IsAppAuthenticated) Then
                internetUsed = True
                metricParameters.Add("ReadTwitterInfoNeeded", True.ToString)
                Dim pageTask As Task(Of Boolean) = ReadTwitterInfoAsync(info, ct, silentMode)
                pageTaskList.Add(pageTask)
            Else
                info.TwitterInfoLevel = SmartInfoItem.InformationLevelEnum.Disabled
            End If
        Else
            info.TwitterInfoLevel = SmartInfoItem.InformationLevelEnum.None
        End If

        ' Each pass waits for whichever read finishes next, removes it and raises
        ' TriggerSmartInfoUpdated, so the UI refreshes per source. For example, with two reads it
        ' refreshes twice. Cancellation ends the loop early and leaves the remaining tasks
        ' running.
        While Not (pageTaskList.Count = 0 Or ct.IsCancellationRequested)
            Try
                Dim whichTaskEnded = Await Task.WhenAny(pageTaskList)
                If ct.IsCancellationRequested Then Exit While

                If whichTaskEnded.IsCompleted Then
                    pageTaskList.Remove(whichTaskEnded)
                    TriggerSmartInfoUpdated()
                End If
            Catch ex As Exception

            End Try

            'Exit if all are completed
            If pageTaskList.Where(Function(t)
                                      Return t.IsCompleted = False
                                  End Function).Count = 0 Then Exit While
        End While

        totalTimer.Stop()
        metricParameters.Item("timeTaken") = totalTimer.ElapsedMilliseconds

        ' Metrics are sent only when at least one internet path was taken, so non-media items with
        ' no page or screen name record nothing.
        If internetUsed = True Then
            MetricsWatcher.TrackEvent("ReadInfoFromInternet", metricParameters, Nothing)
        End If

        ' Past the early exits this reports True whatever the individual reads found; their
        ' outcomes are carried by the info levels.
        Return True
    End Function

    Public Async Function CheckUserIsAuthenticatedWithTwitterAsync(silentMode As Boolean) As Task(Of Boolean)
        If _TwitterHandler Is Nothing Then Return False

        With _TwitterHandler
            ' An already authenticated user needs no token handling.
            If .IsUserAuthenticated Then Return True

            ' Tokens saved in the database settings are loaded into the handler before
            ' authentication is tried with them.
            .AuthorizationToken = _MyriadDatabaseBasic.DatabaseSettings.Twitter.AuthorizationToken
            .AuthorizationSecret = _MyriadDatabaseBasic.DatabaseSettings.Twitter.AuthorizationSecret

            Dim authenticated = Await .AuthenticateUserAsync(silentMode)
            If authenticated Then Return True

            ' This asks the user only after the stored tokens failed.
            Dim askUserReturn = Await .AskUserForAuthenticationAsync()
            If askUserReturn = True Then
                'Successfully authenticated user now Record the user's access tokens in the settings
                _MyriadDatabaseBasic.DatabaseSettings.Twitter.AuthorizationSecret = .AuthorizationSecret
                _MyriadDatabaseBasic.DatabaseSettings.Twitter.AuthorizationToken = .AuthorizationToken
                ' The new tokens go both to the in-memory Twitter settings and to the persistent
                ' named settings, so later sessions can authenticate without asking.
                _MyriadDatabaseBasic.DatabaseSettings.Setting("Twitter.AuthorizationSecret", "") = .AuthorizationSecret
                _MyriadDatabaseBasic.DatabaseSettings.Setting("Twitter.AuthorizationToken", "") = .AuthorizationToken
                Return True
            End If

            Return False
        End With
    End Function


    ''' <summary>
    ''' Reads Twitter information for this item
    ''' </summary>
    Private Async Function ReadTwitterInfoAsync(info As SmartInfoItem, ct As CancellationToken, silentMode As Boolean) As Task(Of Boolean)
        If info Is Nothing Then Return False

        Dim item = info

        ' If no screen name exists, the level goes straight to NoResults.
        If item.TwitterScreenName > "" Then
            item.TwitterInfoLevel = SmartInfoItem.InformationLevelEnum.Loading
            Dim successfullyRead = Await ReadTwitterLatestTweetsAsync(info, ct, silentMode)
            ' On cancellation this returns while the level is still Loading.
            If ct.IsCancellationRequested Then Return False
            If successfullyRead Then
                item.TwitterInfoLevel = SmartInfoItem.InformationLevelEnum.Results
                Return True
            End If
        End If

        item.TwitterInfoLevel = SmartInfoItem.InformationLevelEnum.NoResults
        Return False
    End Function

    ''' <summary>
    ''' Gets the latest Tweets associated with the specified screen name
    ''' </summary>
    Public Async Function ReadTwitterLatestTweetsAsync(info As SmartInfoItem, ct As CancellationToken, silentMode As Boolean) As Task(Of Boolean)
        If _TwitterHandler Is Nothing Then Return False

        Dim targetItem = info

        If targetItem Is Nothing Then Return False

        ' Earlier tweets are cleared first, so an item whose read fails shows none rather than the
        ' previous results.
        targetItem.TwitterUserTimeLineResults = Nothing
        If targetItem.TwitterScreenName = "" Then Return False

        Dim timeTaken = Stopwatch.StartNew
        Dim results As IEnumerable(Of Status) = Await _TwitterHandler.GetLatestTweetsAsync(targetItem.TwitterScreenName, silentMode)
        ' The duration metric is recorded only for a fetch that returned results and was not
        ' cancelled.
        If ct.IsCancellationRequested OrElse results Is Nothing Then Return False

        timeTaken.Stop()
        MetricsWatcher.TrackMetric("ReadTwitterLatestTweetsDuration", timeTaken.ElapsedMilliseconds, Nothing)

        'Send the item to the timeline window via the UI dispatcher
        Return Application.Current.Dispatcher.Invoke(Function()
                                                         ' Dispatcher.Invoke assigns on the UI thread and
                                                         ' blocks until done; the lambda's True becomes this
                                                         ' method's result.
                                                         targetItem.TwitterUserTimeLineResults = results
                                                         Return True
                                                     End Function)
    End Function

    ''' <summary>
    ''' Downloads Wikipedia Page Intro information and adds it to the specified item.
    ''' </summary>
    Private Async Function ReadWikipediaInfoAsync(info As SmartInfoItem, ct As CancellationToken, silentMode As Boolean) As Task(Of Boolean)
        If info Is Nothing Then Return False
        Dim item = info

        'Clear the values
        item.WikipediaIntroHtml = ""
        ' Old HTML is cleared before loading so a failed read does not leave the previous page's
        ' text.
        item.WikipediaFullHtml = ""
        item.WikipediaInfoLevel = SmartInfoItem.InformationLevelEnum.Loading
        If item.WikipediaPage > "" Then
            Dim watch = Stopwatch.StartNew
            ' The same page is read twice at once, with the flag choosing intro-only (False) or
            ' the full page (True).
            Dim fromIntroUrlTask = ReadWikipediaPageAsync(info, False, ct)
            Dim fromFullPageUrlTask = ReadWikipediaPageAsync(info, True, ct)

            Await Task.WhenAll(fromIntroUrlTask, fromFullPageUrlTask)

            watch.Stop()
            MetricsWatcher.TrackMetric("ReadWikipediaInfoDuration", watch.ElapsedMilliseconds, Nothing)

            ' One success is enough: if the intro read fails but the full page succeeds, the level
            ' is still Results.
            If fromIntroUrlTask.Result = True Or fromFullPageUrlTask.Result = True Then
                item.WikipediaInfoLevel = SmartInfoItem.InformationLevelEnum.Results
                Return True
            End If
        End If

        ' A known artist with no usable page shows NoResults; without an artist name the level is
        ' None, meaning nothing was looked up.
        If item.SelectedArtistName > "" Then
            item.WikipediaInfoLevel = SmartInfoItem.InformationLevelEnum.NoResults
            Return False
        End If

        item.WikipediaInfoLevel = SmartInfoItem.InformationLevelEnum.None
        Return False
    End Function


#End Region
End Class
End Namespace
