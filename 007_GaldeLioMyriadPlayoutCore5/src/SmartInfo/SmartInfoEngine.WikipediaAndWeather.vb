' Fetches a Wikipedia extract for the selected artist, tidies its HTML and stores it on the info
' item as either intro or full text. It also refreshes the weather report from whichever provider
' the station settings choose, and saves an artist's Wikipedia page and Twitter screen name to the
' database. The weather and traffic timer handlers await a read and then restart their timer, as
' long as internet service settings still exist. Weather reads are guarded by a shared in-progress
' flag, and the finished report is assigned on the application dispatcher.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Net.Http
Imports System.Threading
Imports System.Web
Imports System.Windows
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports System.Timers
Imports GaldeLio.MyriadDatabaseCore5.DatabaseSettings
Imports GaldeLio.MyriadPlayoutCore5.SmartInfo.Weather
Imports LinqToTwitter
Imports Newtonsoft.Json.Linq
Imports HtmlAgilityPack

Namespace SmartInfo
Partial Public Class SmartInfoEngine
    Implements INotifyPropertyChanged

    Public Async Function ReadWikipediaPageAsync(ByVal info As SmartInfoItem, ByVal fullArticle As Boolean, ByVal ct As CancellationToken) As Task(Of Boolean)
        If MyriadDatabaseBasic?.DatabaseSettings?.InternetServices Is Nothing Then Return False

        If info Is Nothing Then Return False

        With info
            ' The target field is cleared first, so a failed, cancelled or artist-less read leaves
            ' it empty rather than holding earlier text.
            If fullArticle Then .WikipediaFullHtml = "" Else .WikipediaIntroHtml = ""

            If .SelectedArtistName = "" Then Return False

            ' Full and intro modes use different configured base URLs, and the page name is
            ' appended directly to the one chosen.
            Dim wikipediaUrl As String = If(fullArticle, _MyriadDatabaseBasic.DatabaseSettings.InternetServices.Urls(DatabaseSettings.InternetServicesSettings.UrlsEnum.DefaultBioUrl).Url, _MyriadDatabaseBasic.DatabaseSettings.InternetServices.Urls(DatabaseSettings.InternetServicesSettings.UrlsEnum.IntroBioUrl).Url)
            Dim html As String = Await WebUtilitiesShared.GetURLContentsAsStringAsync(wikipediaUrl & .WikipediaPage, ct)

            If ct.IsCancellationRequested Or html = "" Then Return False

            Try
                ' The response is parsed as XML and only the first "extract" element is used;
                ' malformed XML lands in the outer Catch and returns False.
                Dim root As XElement = XDocument.Parse(html).Descendants(XName.Get("extract")).FirstOrDefault
                If root Is Nothing Then Return False
                Dim contentTXT As String = root.Value

                ' A closing tag marks the extract as HTML. Each top-level node is then removed if
                ' it has class mw-empty-elt, has empty text, or contains only line breaks and
                ' empty paragraphs. ToList copies the children so removing nodes does not disturb
                ' the loop.
                If contentTXT.IndexOf("</") >= 0 Then
                    Try
                        Dim htmlDoc As New HtmlDocument()

                        htmlDoc.LoadHtml(contentTXT)

                        For Each n As HtmlNode In htmlDoc.DocumentNode.ChildNodes.ToList
                            If Not n.HasClass("mw-empty-elt") AndAlso n.InnerText > "" Then
                                If String.IsNullOrWhiteSpace(n.InnerText.Replace(vbLf, "").Replace(vbCr, "").Replace("<p></p>", "").Trim) Then
                                    n.Remove()
                                End If
                            Else
                                n.Remove()
                            End If
                        Next

                        ' If HtmlAgilityPack throws, the error is swallowed and the unmodified
                        ' extract is kept.
                        contentTXT = htmlDoc.DocumentNode.OuterHtml
                    Catch ex As Exception
                    End Try
                Else
                    ' Without closing tags, only literal empty paragraphs are stripped, including
                    ' mw-empty-elt ones holding one to three line feeds.
                    contentTXT = contentTXT.Replace("<p></p>", "").Trim
                    contentTXT = contentTXT.Replace($"<p class=""mw-empty-elt"">{vbLf}</p>", "").Trim
                    contentTXT = contentTXT.Replace($"<p class=""mw-empty-elt"">{vbLf}{vbLf}</p>", "").Trim
                    contentTXT = contentTXT.Replace($"<p class=""mw-empty-elt"">{vbLf}{vbLf}{vbLf}</p>", "").Trim
                End If

                ' Every leading "<p>" is removed, ignoring case. For example, "<p><p>Born
                ' 1960</p>" becomes "Born 1960</p>", and closing tags stay in place.
                While Left(contentTXT, 3).Equals("<p>", StringComparison.InvariantCultureIgnoreCase)
                    contentTXT = contentTXT.Substring(3)
                End While

                If fullArticle Then
                    .WikipediaFullHtml = contentTXT
                Else
                    .WikipediaIntroHtml = contentTXT
                End If

                Return True
            Catch ex As Exception
                Return False
            End Try
        End With
    End Function

    Private Async Sub _WeatherTimer_Elapsed(sender As Object, e As ElapsedEventArgs)
        Try
            ' The read runs before the restart, so the next tick is scheduled only after this read
            ' finishes; any exception skips the restart.
            Await ReadLatestWeatherAsync(True)

            If MyriadDatabaseBasic?.DatabaseSettings?.InternetServices Is Nothing Then Exit Sub

            If _WeatherTimer IsNot Nothing Then _WeatherTimer.Start()
        Catch ex As Exception
            ' Trap and try again if cannot start the timer
        End Try
    End Sub

    Private Async Function ReadLatestWeatherAsync(silentMode As Boolean) As Task(Of Boolean)
        If MyriadDatabaseBasic?.DatabaseSettings?.InternetServices Is Nothing Then Return False

        ' Max clamps a negative StationId to 0 before the settings are looked up.
        Dim settings As StationSettings = MyriadDatabaseBasic.GetStationSettings(Max(StationId, 0), True)

        ' If no weather is configured, the report is cleared so the display shows nothing stale.
        If settings?.Weather Is Nothing OrElse settings.Weather.Provider = StationSettings.WeatherProviderEnum.None Then
            SmartInfoWeatherReport = Nothing
            Return False
        End If

        ' This returns before the in-progress flag is set, so the flag stays untouched when there
        ' is no dispatcher.
        If Application.Current?.Dispatcher Is Nothing Then Return False

        ' The flag stops a timer tick and another caller from running overlapping provider reads.
        If _ReadingWeatherInProgress Then
            Debug.WriteLine("Weather: Already reading in the background")
            Return False
        End If

        _ReadingWeatherInProgress = True

        Try
            Dim wp As Weather.IWeatherProvider = Nothing

            Select Case settings.Weather.Provider
                Case StationSettings.WeatherProviderEnum.UkMetOffice
                    wp = New Weather.UkMetOfficeProvider
                Case StationSettings.WeatherProviderEnum.WeatherWatcher
                    wp = New Weather.WeatherWatcherProvider
                Case StationSettings.WeatherProviderEnum.OpenWeatherMapOrg
                    wp = New OpenWeatherMapProvider
                Case StationSettings.WeatherProviderEnum.AustralianBom
                    wp = New AusBOMProvider
                Case StationSettings.WeatherProviderEnum.IomGov
                    wp = New IoMGovWeather
                Case StationSettings.WeatherProviderEnum.None
                    Exit Try
            End Select

            Dim wr As Weather.WeatherReport = Nothing

            ' The heading is updated before the fetch, so it changes even when the read later
            ' fails.
            WeatherProviderHeading = "Weather - " & wp.ProviderLongCaption

            ' ConfigureAwait(False) lets the continuation run off the UI thread, which is why the
            ' report is assigned through the dispatcher.
            wr = Await wp.ReadFromSourceAsync(settings, True).ConfigureAwait(False)

            Await Application.Current.Dispatcher.InvokeAsync(
                    Sub()
                        SmartInfoWeatherReport = wr
                    End Sub
                )

            Return True
        Catch ex As Exception
        Finally
            ' Finally clears the flag on every exit from the Try, including exceptions, so later
            ' reads are not blocked.
            _ReadingWeatherInProgress = False
        End Try

        ' This is reached after an early Exit Try or a swallowed exception, so callers get True in
        ' those cases too.
        Return True
    End Function

    Private Async Sub SetWikipediaPageForArtistAsync()
        ' A nonzero SelectedArtistId converts to True, meaning an artist is selected.
        If _SmartInfo IsNot Nothing AndAlso CBool(_SmartInfo.SelectedArtistId) Then
            If _MyriadDatabaseFull IsNot Nothing Then
                With _SmartInfo
                    If .WikipediaPage = "" Then Exit Sub

                    ' The saved flag is set only when the database write reports success, and an
                    ' empty page name is never written.
                    If Await _MyriadDatabaseFull.WriteExternalInfoForArtistAsync(.SelectedArtistId, MyriadDatabaseBase.ExternalInfoTypesEnum.Wikipedia, .WikipediaPage, False) Then
                        .WikipediaPageSavedInDatabase = True
                    End If
                End With
            End If
        End If
    End Sub

    Private Async Sub SetTwitterScreennameForArtistAsync()
        If _SmartInfo IsNot Nothing AndAlso CBool(_SmartInfo.SelectedArtistId) Then
            If _MyriadDatabaseFull IsNot Nothing Then
                With _SmartInfo
                    ' Unlike the Wikipedia path, the screen name is written even when it is empty.
                    If Await _MyriadDatabaseFull.WriteExternalInfoForArtistAsync(.SelectedArtistId, MyriadDatabaseBase.ExternalInfoTypesEnum.Twitter, .TwitterScreenName, False) Then
                        .TwitterScreenNameSavedInDatabase = True
                    End If
                End With
            End If
        End If
    End Sub

#Region "Traffic Information"

    Private Async Sub _TrafficTimer_Elapsed(sender As Object, e As ElapsedEventArgs)
        Try
            ' This mirrors the weather handler: the read is awaited first, then the traffic timer
            ' is restarted if settings still exist.
            Await ReadLatestTrafficAsync(True)

            If MyriadDatabaseBasic?.DatabaseSettings?.InternetServices Is Nothing Then Exit Sub

            If _TrafficTimer IsNot Nothing Then _TrafficTimer.Start()
        Catch ex As Exception
            ' Trap and try again if cannot start the timer
        End Try
    End Sub

#End Region


End Class
End Namespace
