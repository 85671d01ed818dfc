' Queries the OneMusicApi web service for tracks, releases and artists by posting form-encoded
' requests and turning the JSON replies into lists of result objects. All three lookups share one
' lazily created HttpClient, the service key and the base address held in shared fields. Each
' lookup follows the same path: validate the names, build the form fields, post, require a success
' status, read the body, then deserialize it on a worker task. Cancellation and transport failures
' end in Nothing without an error report. Other failures are passed to the error reporter, which
' honours silentMode, and also end in Nothing.
Imports System.Net.Http
Imports System.Threading
Imports Newtonsoft.Json

Namespace OneMusicApi
    Friend Class Api

        ''' <summary>
        ''' Sent as the user_key form field with every lookup, and appended to image addresses by
        ''' the two helpers below.
        ''' </summary>
        Private Const APIKEY As String = "YOUR_ONEMUSICAPI_USER_KEY"
        ''' <summary>
        ''' The service's address: the appSettings key "OneMusicApiBaseUrl" where the host sets it,
        ''' else the public service.
        ''' </summary>
        Friend Shared BASEURL As String = If(System.Configuration.ConfigurationManager.AppSettings("OneMusicApiBaseUrl"), "http://api.onemusicapi.com/20171116/")
        ''' <summary>
        ''' Used only when a caller passes a minimum certainty of exactly 0.0, so zero means "use
        ''' the default" rather than "accept anything".
        ''' </summary>
        Private Const DEFAULTMINCERTAINTY As Double = 0.7

        ''' <summary>
        ''' Created on the first request by whichever lookup runs first, then reused by all three
        ''' lookups.
        ''' </summary>
        Private Shared _SharedHttpClient As HttpClient

        Friend Shared Function GetImageRequestUrl(url As String) As String
            Return url & String.Format("?user_key={0}", APIKEY)
        End Function

        ''' <summary>
        ''' Same result as GetImageRequestUrl, wrapped in a Uri.
        ''' </summary>
        Friend Shared Function GetImageRequestUri(url As String) As Uri
            Return New Uri(url & String.Format("?user_key={0}", APIKEY))
        End Function

        ''' <summary>
        ''' Looks up tracks matching both a title and an artist, and returns the parsed list or
        ''' Nothing when inputs are blank or the request or parsing fails.
        ''' </summary>
        Public Shared Async Function GetTracksAsync(itemTitle As String, artistName As String, includeImages As Boolean, ct As CancellationToken, silentMode As Boolean) As Threading.Tasks.Task(Of List(Of TrackResult))

            ___BRDebug.EnterMethod2(DebugMode.Maximum, "")

            ' Both names are required; a blank title or artist returns Nothing before any network
            ' call.
            If String.IsNullOrWhiteSpace(itemTitle) Then
                ___BRDebug.ExitMethod2(DebugMode.Maximum, "no itemTitle supplied")
                Return Nothing
            End If
            If String.IsNullOrWhiteSpace(artistName) Then
                ___BRDebug.ExitMethod2(DebugMode.Maximum, "no artist supplied")
                Return Nothing
            End If

            Dim url As String = BASEURL & "track"
            Dim json As String = ""

            Try
                ' The buffer limit is 1,000,000 bytes; a larger reply fails the read and ends in
                ' one of the catch blocks below with a Nothing result.
                If _SharedHttpClient Is Nothing Then _SharedHttpClient = New HttpClient With {
                .MaxResponseContentBufferSize = 1000000
            }

                Dim keyvalues As New List(Of KeyValuePair(Of String, String))
                keyvalues.Add(New KeyValuePair(Of String, String)("user_key", APIKEY))
                keyvalues.Add(New KeyValuePair(Of String, String)("title", itemTitle))
                keyvalues.Add(New KeyValuePair(Of String, String)("artist", artistName))
                ' The inc field lists the extra data to return; with includeImages set it becomes
                ' "trackComposers,label,sourceUri,images".
                Dim inc As String = "trackComposers,label,sourceUri"

                If includeImages Then
                    inc &= ",images"
                End If

                keyvalues.Add(New KeyValuePair(Of String, String)("inc", inc))
                Dim formContent As New FormUrlEncodedContent(keyvalues)

                ' The token aborts the post; a cancelled request raises
                ' OperationCanceledException, handled below.
                Dim response As HttpResponseMessage = Await _SharedHttpClient.PostAsync(url, formContent, ct)
                Using (response)
                    ' A non-success status throws HttpRequestException, so an error reply ends in
                    ' Nothing instead of being parsed.
                    response.EnsureSuccessStatusCode()
                    json = Await response.Content.ReadAsStringAsync
                End Using

            Catch cex As OperationCanceledException

                ___BRDebug.ExitMethod2(DebugMode.Maximum, "Cancel requested in GetTracksAsync")
                Return Nothing

            Catch rex As HttpRequestException

                ___BRDebug.ExitMethod2(DebugMode.Maximum, "Cancel requested in GetReleaseAsync")
                Return Nothing

            Catch wex As Net.WebException

                'probably cancelled
                ___BRDebug.ExitMethod2(DebugMode.Maximum, "Web layer error, most likely cancelled")
                Return Nothing

            Catch ex As Exception

                ___BRDebug.ReportError("reading the information for '" & itemTitle & "' by '" & artistName & "' from the webserver", ex, silentMode)
                ___BRDebug.ExitMethod2(DebugMode.Maximum, "failed to request url")
                Return Nothing

            End Try

            Try
                ' Deserialization runs on a worker task so that large replies are parsed off the
                ' caller's thread.
                Dim tracks As List(Of TrackResult) = Await Task.Run(Function() JsonConvert.DeserializeObject(Of List(Of TrackResult))(json))
                If tracks IsNot Nothing Then
                    ___BRDebug.ExitMethod2(DebugMode.Maximum, String.Format("Returning {0} items", tracks.Count))
                    Return tracks
                End If
            Catch ex As Exception
                ___BRDebug.ReportError("parsing the downloaded information for '" & itemTitle & "' by '" & artistName & "'", ex, silentMode)
                ___BRDebug.ExitMethod2(DebugMode.Maximum, "failed to parse json")
                Return Nothing
            End Try

            ' Reached when the JSON deserializes to Nothing rather than a list.
            ___BRDebug.ExitMethod2(DebugMode.Maximum, "Returning no results")
            Return Nothing

        End Function

        ''' <summary>
        ''' Looks up releases for a title and artist. When images are wanted, it first asks for
        ''' image score 5 and asks again with score 4 if no returned release has images.
        ''' </summary>
        Public Shared Async Function GetReleasesAsync(itemTitle As String, artistName As String, includeImages As Boolean, minimumCertainty As Double, ct As CancellationToken, silentMode As Boolean) As Threading.Tasks.Task(Of List(Of ReleaseResult))

            ___BRDebug.EnterMethod2(DebugMode.Maximum, "")

            If String.IsNullOrWhiteSpace(itemTitle) Then
                ___BRDebug.ExitMethod2(DebugMode.Maximum, "no itemTitle supplied")
                Return Nothing
            End If
            If String.IsNullOrWhiteSpace(artistName) Then
                ___BRDebug.ExitMethod2(DebugMode.Maximum, "no artist supplied")
                Return Nothing
            End If

            Dim url As String = BASEURL & "release"
            ' Pass 1 sends minImageScore 5 and pass 2 sends 4; the loop runs at most these two
            ' passes.
            Dim imageScoreRequirement As Integer = 1 'starts high and is lowered if no item with a high score is found
            Dim json As String
            While (imageScoreRequirement <= 2)
                json = ""

                Try
                    If _SharedHttpClient Is Nothing Then _SharedHttpClient = New HttpClient With {
                    .MaxResponseContentBufferSize = 1000000
                }

                    Dim keyvalues As New List(Of KeyValuePair(Of String, String))

                    keyvalues.Add(New KeyValuePair(Of String, String)("user_key", APIKEY))
                    keyvalues.Add(New KeyValuePair(Of String, String)("title", itemTitle))
                    keyvalues.Add(New KeyValuePair(Of String, String)("artist", artistName))
                    ' Replacing zero here means a caller's 0.0 becomes 0.7 on both passes.
                    If minimumCertainty.Equals(0.0) Then minimumCertainty = DEFAULTMINCERTAINTY
                    ' Invariant formatting keeps the decimal point, so 0.85 is sent as "0.85" even
                    ' where the current culture writes "0,85".
                    keyvalues.Add(New KeyValuePair(Of String, String)("minCertainty", minimumCertainty.ToString(Globalization.CultureInfo.InvariantCulture)))
                    keyvalues.Add(New KeyValuePair(Of String, String)("maxResultCount", "10"))
                    ' Release lookups also request isrc codes, which the track lookup does not ask
                    ' for.
                    Dim inc As String = "trackComposers,label,sourceUri,isrc"
                    If includeImages Then inc &= ",images"
                    keyvalues.Add(New KeyValuePair(Of String, String)("inc", inc))
                    If includeImages Then
                        ' Without includeImages no image score is sent, so the requirement counter
                        ' affects nothing and the loop ends after one pass.
                        keyvalues.Add(New KeyValuePair(Of String, String)("minImageScore", If(imageScoreRequirement = 1, "5", "4")))
                    End If
                    Dim formContent As New FormUrlEncodedContent(keyvalues)

                    Dim response As HttpResponseMessage = Await _SharedHttpClient.PostAsync(url, formContent, ct)
                    Using (response)
                        response.EnsureSuccessStatusCode()
                        json = Await response.Content.ReadAsStringAsync
                    End Using


                Catch cex As OperationCanceledException

                    ___BRDebug.ExitMethod2(DebugMode.Maximum, "Cancel requested in GetReleaseAsync")
                    Return Nothing

                Catch rex As HttpRequestException

                    ___BRDebug.ExitMethod2(DebugMode.Maximum, "Cancel requested in GetReleaseAsync")
                    Return Nothing

                Catch wex As Net.WebException

                    'probably cancelled
                    ___BRDebug.ExitMethod2(DebugMode.Maximum, "Web layer error, most likely cancelled")
                    Return Nothing

                Catch ex As Exception

                    ___BRDebug.ReportError("reading the information for '" & itemTitle & "' by '" & artistName & "' from the webserver", ex, silentMode)
                    ___BRDebug.ExitMethod2(DebugMode.Maximum, "failed to request url")
                    Return Nothing

                End Try

                Try
                    Dim releases As List(Of ReleaseResult) = Await Task.Run(Function() JsonConvert.DeserializeObject(Of List(Of ReleaseResult))(json))
                    If releases IsNot Nothing Then
                        ' Only the stricter first pass can trigger a retry; on pass 2 any non-null
                        ' list is returned, even if none of its releases has images.
                        If includeImages AndAlso imageScoreRequirement = 1 Then
                            'any results with a high enough score?
                            If Not releases.Any(Function(r) r.HasImages) Then
                                'try again with a lower requirement
                                imageScoreRequirement = imageScoreRequirement + 1
                                Continue While
                            End If
                        End If
                        ___BRDebug.ExitMethod2(DebugMode.Maximum, String.Format("Returning {0} items", releases.Count))
                        Return releases
                    End If

                Catch ex As Exception
                    ___BRDebug.ReportError("parsing the downloaded information for '" & itemTitle & "' by '" & artistName & "'", ex, silentMode)
                    ___BRDebug.ExitMethod2(DebugMode.Maximum, "failed to parse json")
                    Return Nothing
                End Try

                ' A null result is retried only when images were requested; a null on pass 2
                ' pushes the counter to 3, ending the loop.
                If Not includeImages Then Exit While
                imageScoreRequirement = imageScoreRequirement + 1

            End While

            ' Reached after every pass deserialized to Nothing, or after a single null pass
            ' without images.
            ___BRDebug.ExitMethod2(DebugMode.Maximum, "Returning no results")
            Return Nothing

        End Function

        ''' <summary>
        ''' Looks up artists by name alone, with the same certainty default and a limit of ten
        ''' results.
        ''' </summary>
        Public Shared Async Function GetArtistsAsync(artistName As String, includeImages As Boolean, minimumCertainty As Double, ct As CancellationToken, silentMode As Boolean) As Threading.Tasks.Task(Of List(Of Artist))

            ___BRDebug.EnterMethod2(DebugMode.Maximum, "")

            If String.IsNullOrWhiteSpace(artistName) Then
                ___BRDebug.ExitMethod2(DebugMode.Maximum, "no artist supplied")
                Return Nothing
            End If

            Dim url As String = BASEURL & "artist"
            Dim json As String = ""

            Try
                If _SharedHttpClient Is Nothing Then _SharedHttpClient = New HttpClient With {
                .MaxResponseContentBufferSize = 1000000
            }

                Dim keyvalues As New List(Of KeyValuePair(Of String, String))
                keyvalues.Add(New KeyValuePair(Of String, String)("user_key", APIKEY))
                ' Artist searches send the name in the "called" field, not "artist" as the track
                ' and release lookups do.
                keyvalues.Add(New KeyValuePair(Of String, String)("called", artistName))
                If minimumCertainty.Equals(0.0) Then minimumCertainty = DEFAULTMINCERTAINTY
                keyvalues.Add(New KeyValuePair(Of String, String)("minCertainty", minimumCertainty.ToString(Globalization.CultureInfo.InvariantCulture)))
                keyvalues.Add(New KeyValuePair(Of String, String)("maxResultCount", "10"))
                ' The inc field is sent only when images are wanted, so a plain artist lookup asks
                ' for no extra data.
                If includeImages Then
                    Dim inc As String = ""
                    inc = "images"
                    keyvalues.Add(New KeyValuePair(Of String, String)("inc", inc))
                End If
                Dim formContent As New FormUrlEncodedContent(keyvalues)

                Dim response As HttpResponseMessage = Await _SharedHttpClient.PostAsync(url, formContent, ct)
                Using (response)
                    response.EnsureSuccessStatusCode()
                    json = Await response.Content.ReadAsStringAsync
                End Using

            Catch cex As OperationCanceledException

                ___BRDebug.ExitMethod2(DebugMode.Maximum, "Cancel requested in GetArtistAsync")
                Return Nothing

            Catch rex As HttpRequestException

                ___BRDebug.ExitMethod2(DebugMode.Maximum, "Cancel requested in GetReleaseAsync")
                Return Nothing

            Catch wex As Net.WebException

                'probably cancelled
                ___BRDebug.ExitMethod2(DebugMode.Maximum, "Web layer error, most likely cancelled")
                Return Nothing

            Catch ex As Exception

                ___BRDebug.ReportError("reading the information for the artist '" & artistName & "' from the webserver", ex, silentMode)
                ___BRDebug.ExitMethod2(DebugMode.Maximum, "failed to request url")
                Return Nothing

            End Try

            Try
                ' A null deserialization falls through to the "no results" exit and returns
                ' Nothing, as in the other lookups.
                Dim artists As List(Of Artist) = Await Task.Run(Function() JsonConvert.DeserializeObject(Of List(Of Artist))(json))
                If artists IsNot Nothing Then
                    ___BRDebug.ExitMethod2(DebugMode.Maximum, String.Format("Returning {0} items", artists.Count))
                    Return artists
                End If
            Catch ex As Exception
                ___BRDebug.ReportError("parsing the downloaded information for the artist '" & artistName & "'", ex, silentMode)
                ___BRDebug.ExitMethod2(DebugMode.Maximum, "failed to parse json")
                Return Nothing
            End Try

            ___BRDebug.ExitMethod2(DebugMode.Maximum, "Returning no results")
            Return Nothing

        End Function

    End Class

End Namespace
