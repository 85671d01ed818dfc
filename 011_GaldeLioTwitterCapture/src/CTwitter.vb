' Wraps a Twitter account for a capture tool: it posts status updates, reads a user's latest tweet
' or direct message, and collects tweets newer than a given ID, downloading each tweet's first
' photo to a temp file. The constructor loads saved OAuth tokens from the registry and builds a
' PIN authoriser from them. Authorise then runs the browser-and-PIN flow if needed and saves the
' new tokens. Each query method builds a fresh TwitterContext from that shared authoriser, and
' failures are written to a single LastError buffer.
Imports System.Net

Imports LinqToTwitter

Public Class CTwitter

#Region "Constants and Enums"

    ''' <summary>
    ''' The consumer key and secret are copied into the credentials of each authoriser that
    ''' CreateAuthoriser builds, alongside the stored user tokens.
    ''' </summary>
    Private Const C_CONSUMER_KEY As String = "YOUR_CONSUMER_KEY"
    Private Const C_CONSUMER_KEY_SECRET As String = "YOUR_CONSUMER_SECRET"
    Private Const C_TWITTER_BASEURL As String = "https://api.twitter.com/1/"
    Private Const C_TWITTER_SEARCHURL As String = "https://search.twitter.com/"
    ''' <summary>
    ''' ReadRegAccessTokens looks up tokens in three registry keys: first the per-user key below,
    ''' then the machine-wide key, then this legacy key. Only the per-user key is ever written.
    ''' </summary>
    Private Const TWITTER_ACCESS_LEGACY_REG As String = "HKEY_CURRENT_USER\Software\PrinoVik\Myriad News v4\Capture\Twitter"
    Private Const TWITTER_ACCESS_MACHINE_REG As String = "HKEY_LOCAL_MACHINE\Software\GaldeLio\Utils\TwitterCapture v4.5"
    Private Const TWITTER_ACCESS_REG As String = "HKEY_CURRENT_USER\Software\GaldeLio\Utils\TwitterCapture v4.5"

#End Region

#Region "Classes and Structures"

    ''' <summary>
    ''' One captured item, whether a tweet or a direct message. GetLatestTweet leaves ID empty, and
    ''' only GetTweetsSinceID fills LocalImagePath.
    ''' </summary>
    Public Structure QuareraTweet

        Public ID As String
        Public User As String
        Public DateCreated As DateTime
        Public Text As String
        Public LocalImagePath As String

    End Structure

#End Region

#Region "Private Properties"

    ''' <summary>
    ''' These tokens are seeded from the registry and copied into the authoriser's credentials by
    ''' CreateAuthoriser. Authorise overwrites them after a successful PIN flow.
    ''' </summary>
    Private _AccessToken As String = ""
    Private _OAuthToken As String = ""
    ''' <summary>
    ''' Each failure path clears this buffer before appending, so it holds only the most recent
    ''' error. Successful calls leave an older error in place.
    ''' </summary>
    Private ReadOnly _LastError As New Text.StringBuilder("")
    Private _TwitterAuthoriser As PinAuthorizer
    ''' <summary>
    ''' Replaced by a new context on each query or post. GetDirectMessages reuses whichever context
    ''' was built last.
    ''' </summary>
    Private _TwitterContext As TwitterContext
    Private ReadOnly _BrowserForm As frmBrowser

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Order matters here: the tokens must be read before CreateAuthoriser copies them into
    ''' credentials. The browser form must be assigned here because the field is ReadOnly and the
    ''' authoriser's callbacks use it.
    ''' </summary>
    Public Sub New()

        ___BRDebug.EnterMethod()

        ' Read Twitter token values from registry
        ReadRegAccessTokens()

        _BrowserForm = New frmBrowser

        CreateAuthoriser()

        ___BRDebug.ExitMethod()

    End Sub

#End Region

#Region "Public Functions"

    ''' <summary>
    ''' Builds a context from the current authoriser and posts the text, returning True on success.
    ''' On any exception it returns False and stores "message : inner message" in LastError.
    ''' </summary>
    Public Function PostTweet(ByRef strTweet As String) As Boolean

        Dim strDebug As String = " Tweet: " & strTweet

        ___BRDebug.EnterMethod(strDebug)

        Try

            _TwitterContext = New TwitterContext(_TwitterAuthoriser)

            ' Post the status update
            _TwitterContext.UpdateStatus(strTweet, True)

            strDebug = "Tweet posted"

            ___BRDebug.Append(strDebug, DebugMode.Normal, DebugIndent.Outdent)

            ' Return success
            PostTweet = True

        Catch ex As Exception

            ' When there is no inner exception the stored error ends with " : " followed by
            ' nothing.
            Dim strInner As String = If(ex.InnerException IsNot Nothing, ex.InnerException.Message, "")

            _LastError.Clear()
            _LastError.Append(ex.Message & " : " & strInner)

            strDebug = "Error posting Tweet - " & ex.Message & "(" & strInner & ")"

            ___BRDebug.Append(strDebug, DebugMode.Normal, DebugIndent.Outdent)

            ' Return failure
            PostTweet = False

        End Try

        ___BRDebug.ExitMethod()

    End Function

    ''' <summary>
    ''' Returns the user's most recent status, or an empty QuareraTweet if the query fails or yields
    ''' nothing. On failure the error goes to LastError rather than being thrown.
    ''' </summary>
    Public Function GetLatestTweet(ByVal UserName As String) As QuareraTweet

        Dim strDebug As String = "For " & UserName

        ___BRDebug.EnterMethod(strDebug)

        GetLatestTweet = New QuareraTweet

        Try

            ' Create new query context
            _TwitterContext = New TwitterContext(_TwitterAuthoriser)

            ' Create twitter query
            Dim tweets = From tw In _TwitterContext.Status
                         Where tw.Type = StatusType.User _
                        And tw.Count = 1 _
                        And tw.ScreenName = UserName _
                        And tw.IncludeEntities = True _
                        And tw.IncludeRetweets = True

            ' Enumerate and iterate tweets
            For Each tweet In tweets

                ' The query asks for one status, and the loop keeps the last item it sees. ID and
                ' LocalImagePath stay unset here.
                GetLatestTweet = New QuareraTweet With {.DateCreated = tweet.CreatedAt.ToLocalTime, _
                                                    .Text = tweet.Text, _
                                                    .User = tweet.ScreenName}

            Next

            strDebug = "Got Tweet : " & GetLatestTweet.Text

            ___BRDebug.Append(strDebug)

        Catch ex As Exception

            _LastError.Clear()
            _LastError.Append(ex.Message)

            strDebug = "Error getting Tweet : " & ex.Message

            ___BRDebug.Append(strDebug)

        End Try

        ___BRDebug.ExitMethod()

    End Function

    ''' <summary>
    ''' Runs the query eagerly and fills ID from the message, unlike GetLatestTweet.
    ''' </summary>
    Public Function GetLatestDirectMessage(ByVal UserName As String) As QuareraTweet

        ' There is no Try here, so exceptions reach the caller.

        ' Create new query context
        _TwitterContext = New TwitterContext(_TwitterAuthoriser)

        Dim dm = From message In _TwitterContext.DirectMessage _
                    Where message.Count = 1 _
                   And message.Type = 1 _
                   And message.IncludeEntities = True _
           And message.SenderScreenName = UserName Select message

        ' ToList runs the query here, so any request error is raised at this line.
        Dim theDm As List(Of DirectMessage) = dm.ToList

        GetLatestDirectMessage = New QuareraTweet

        ' Any count other than one leaves the empty QuareraTweet.
        If theDm.Count = 1 Then
            GetLatestDirectMessage = New QuareraTweet With {.DateCreated = theDm(0).CreatedAt.ToLocalTime, _
                                                        .Text = theDm(0).Text, _
                                                            .User = theDm(0).SenderScreenName, _
                                                        .ID = theDm(0).ID}

        End If

    End Function

    ''' <summary>
    ''' Collects the user's tweets with a status ID above TweetID, oldest first, each with at most
    ''' one downloaded photo. If RetrieveDirectMessages is set, it appends matching direct messages
    ''' as well. On an error it returns whatever was collected before the failure and records the
    ''' message in LastError.
    ''' </summary>
    Public Function GetTweetsSinceID(ByVal UserName As String, _
                                     ByVal TweetID As String) As List(Of QuareraTweet)

        Dim strDebug As String = "For " & UserName

        ___BRDebug.EnterMethod(strDebug)

        GetTweetsSinceID = New List(Of QuareraTweet)

        Try

            strDebug = "Creating context"
            ___BRDebug.Append(strDebug)

            ' Create new query context
            _TwitterContext = New TwitterContext(_TwitterAuthoriser)

            ' Create twitter query
            Dim theTweetID As Decimal
            ' An unparsable ID such as "abc" falls back to zero, which puts no lower bound on the
            ' status IDs returned.
            If Not Decimal.TryParse(TweetID, theTweetID) Then
                theTweetID = New Decimal
            End If

            strDebug = "Retrieving Tweets"
            ___BRDebug.Append(strDebug)

            ' The query is ordered ascending by CreatedAt, so the list runs from the oldest to the
            ' newest tweet.
            Dim tweets As TwitterQueryable(Of Status) = From tw In _TwitterContext.Status _
                                                         Where tw.Type = StatusType.User _
                                                         And tw.IncludeRetweets = True _
                                                         And tw.IncludeEntities = True _
                                                         And tw.ScreenName = UserName _
                                                         And tw.StatusID > theTweetID _
                                                         Order By tw.CreatedAt

            strDebug = "Enumerating Tweets"
            ___BRDebug.Append(strDebug)

            ' Enumerate and iterate tweets
            For Each tweet In tweets

                Dim theQUARERATweet As New QuareraTweet

                With theQUARERATweet

                    .DateCreated = tweet.CreatedAt.ToLocalTime

                    .Text = tweet.Text
                    .User = tweet.ScreenName
                    .ID = tweet.StatusID

                    strDebug = "Got Tweet : " & .Text

                    ___BRDebug.Append(strDebug)

                    ' Do we have any media to add (up to 1 image!)
                    strDebug = "Enumerating Media URLs"
                    ___BRDebug.Append(strDebug)

                    ' Only the first entity of type photo (compared case-insensitively) is
                    ' downloaded. If GetImage fails, LocalImagePath is an empty string.
                    Dim Media As List(Of MediaEntity) = tweet.Entities.MediaEntities

                    For Each theMediaEntity In Media
                        If theMediaEntity.Type.ToUpper = "PHOTO" Then
                            .LocalImagePath = GetImage(theMediaEntity.MediaUrl)
                            strDebug = "Found image : " & .LocalImagePath
                            ___BRDebug.Append(strDebug)
                            Exit For
                        End If
                    Next

                End With

                GetTweetsSinceID.Add(theQUARERATweet)

            Next

            ' Do direct messages
            If RetrieveDirectMessages Then

                ' Direct messages are appended after all tweets rather than merged by date. If
                ' GetDirectMessages throws, the Catch below keeps the tweets already added and
                ' returns them.
                Dim Messages As List(Of QuareraTweet) = GetDirectMessages(UserName, TweetID)

                GetTweetsSinceID.AddRange(Messages)

            End If


        Catch ex As Exception

            _LastError.Clear()
            _LastError.Append(ex.Message)

            strDebug = "Error getting Tweets : " & ex.Message

            ___BRDebug.Append(strDebug)

        End Try

        ___BRDebug.ExitMethod()

    End Function

    ''' <summary>
    ''' Off by default. When True, GetTweetsSinceID also returns the user's direct messages.
    ''' </summary>
    Public RetrieveDirectMessages As Boolean = False

    ''' <summary>
    ''' Uses the existing _TwitterContext without creating one, so a context must already exist;
    ''' GetTweetsSinceID builds one before calling here. Exceptions are not caught in this method.
    ''' </summary>
    Public Function GetDirectMessages(ByVal UserName As String,
                                      ByVal SinceTweetID As String) As List(Of QuareraTweet)

        Dim dm = From dmessage In _TwitterContext.DirectMessage
                 Where dmessage.Type = 1 _
            And dmessage.IncludeEntities = True _
            And dmessage.SenderScreenName = UserName _
            And dmessage.SinceID > SinceTweetID _
            Order By dmessage.CreatedAt

        Dim theMessage As List(Of DirectMessage) = dm.ToList

        Dim Messages As New List(Of QuareraTweet)

        For Each message In theMessage

            Dim thisTweet As New QuareraTweet With {.DateCreated = message.CreatedAt.ToLocalTime, _
                                                .Text = message.Text, _
                                                .User = message.SenderScreenName, _
                                                .ID = message.ID}

            Messages.Add(thisTweet)

        Next

        Return Messages

    End Function

    ''' <summary>
    ''' Persists the current tokens to the per-user key only, which is the first place
    ''' ReadRegAccessTokens looks.
    ''' </summary>
    Private Sub WriteRegAccessTokens()

        Dim strDebug As String = "Token set:" & (Not String.IsNullOrEmpty(_AccessToken)) & ", OAuthToken set:" & (Not String.IsNullOrEmpty(_OAuthToken))

        ___BRDebug.EnterMethod(strDebug)

        ' Set reg values
        My.Computer.Registry.SetValue(TWITTER_ACCESS_REG, "AccessToken", _AccessToken)
        My.Computer.Registry.SetValue(TWITTER_ACCESS_REG, "OAuthToken", _OAuthToken)

        ___BRDebug.ExitMethod()

    End Sub

    ''' <summary>
    ''' Each token is resolved on its own, so the two tokens can come from different keys. A missing
    ''' key returns Nothing, and concatenating with "" turns that into an empty string so the Trim
    ''' calls cannot fail. A value that is only whitespace counts as empty and falls through to the
    ''' next key.
    ''' </summary>
    Private Sub ReadRegAccessTokens()

        ___BRDebug.EnterMethod()

        ' Get latest values, saved per user
        _AccessToken = (My.Computer.Registry.GetValue(TWITTER_ACCESS_REG, _
                                                  "AccessToken", "") & "")

        _OAuthToken = (My.Computer.Registry.GetValue(TWITTER_ACCESS_REG, _
                                                     "OAuthToken", "") & "")

        ' Else the values earlier versions saved machine-wide
        If String.IsNullOrEmpty(_AccessToken.Trim()) Then
            _AccessToken = (My.Computer.Registry.GetValue(TWITTER_ACCESS_MACHINE_REG, _
                                                          "AccessToken", "") & "")
        End If

        If String.IsNullOrEmpty(_OAuthToken.Trim()) Then
            _OAuthToken = (My.Computer.Registry.GetValue(TWITTER_ACCESS_MACHINE_REG, _
                                                         "OAuthToken", "") & "")
        End If

        ' Else the legacy values
        If String.IsNullOrEmpty(_AccessToken.Trim()) Then
            _AccessToken = (My.Computer.Registry.GetValue(TWITTER_ACCESS_LEGACY_REG, _
                                                          "AccessToken", "") & "")
        End If

        If String.IsNullOrEmpty(_OAuthToken.Trim()) Then
            _OAuthToken = (My.Computer.Registry.GetValue(TWITTER_ACCESS_LEGACY_REG, _
                                                         "OAuthToken", "") & "")
        End If

        ___BRDebug.ExitMethod()

    End Sub

    ''' <summary>
    ''' Saves an image from the internet to the user's temp directory - returns the filename or empty string.
    ''' </summary>
    ''' <param name="MediaURL">URL pointing to image file</param>
    ''' <returns>Path to the temporary file with the correct file name, or empty string if failed</returns>
    Public Function GetImage(ByRef MediaURL As String) As String

        ' An empty or null URL returns immediately, before any debug entry is written.
        If String.IsNullOrEmpty(MediaURL) Then
            Return ""
        End If

        ___BRDebug.EnterMethod(MediaURL)

        Dim ValidExtension As Boolean = False
        Dim allowableExtensions As New List(Of String) From {".gif", ".bmp", ".jpg", ".jpeg", ".png"}
        ' The match is case-insensitive against the end of the whole URL, so a URL with a trailing
        ' query string is rejected as unsupported.
        For i As Integer = 0 To allowableExtensions.Count - 1
            If MediaURL.ToLower.EndsWith(allowableExtensions(i)) Then
                ValidExtension = True
                Exit For
            End If
        Next

        If Not ValidExtension Then
            ___BRDebug.ExitMethod("(Unsupported file extension)")
            Return ""
        End If

        Dim MyClient As New WebClient

        ' GetTempFileName creates the file on disk, and DownloadFile then writes the image into
        ' it.
        Dim FileName As String = My.Computer.FileSystem.GetTempFileName

        Try

            ___BRDebug.Append("Downloading to " & FileName)

            MyClient.DownloadFile(MediaURL, FileName)

            ___BRDebug.Append("Downloaded OK")

            ' Now rename with file extension appended (because Rubicon can't handle file names without extensions)
            Dim TargetFileName As String = My.Computer.FileSystem.GetFileInfo(FileName).Name
            ' This drops the last four characters of the temp name and appends the URL's
            ' extension, starting at the dot. For example, a temp name "tmp1A2B.tmp" and a URL
            ' ending "photo.png" give "tmp1A2B.png".
            TargetFileName = Left(TargetFileName, (TargetFileName.Length - 4))
            TargetFileName &= Mid(MediaURL, MediaURL.LastIndexOf(".") + 1)
            My.Computer.FileSystem.RenameFile(FileName, TargetFileName)

            ' Get new filename
            GetImage = My.Computer.FileSystem.GetFileInfo(FileName).DirectoryName

            ' Renaming keeps the file in the same directory, so the old path's DirectoryName still
            ' gives the folder of the renamed file.
            If Not GetImage.EndsWith("\") Then
                GetImage &= "\"
            End If

            GetImage &= TargetFileName

        Catch ex As Exception

            _LastError.Clear()
            _LastError.Append(ex.Message)

            ___BRDebug.Append("Error downloading file : " & ex.Message)

            ' Any download or rename failure returns an empty string, matching the
            ' unsupported-extension case.
            GetImage = ""

        End Try

        ___BRDebug.ExitMethod(GetImage)

    End Function

    ''' <summary>
    ''' Authorises / reauthorises Twitter with UI help from user
    ''' </summary>
    ''' <param name="ReAuthorise">True to clear the current authorisation (ie. force reauthorisation with the user)</param>
    ''' <returns>True or False as to whether authorisation completed OK</returns>
    Public Function Authorise(Optional ByVal ReAuthorise As Boolean = False) As Boolean

        ' If the authoriser does not report itself as authorised, this runs the PIN flow, copies
        ' the resulting tokens into the fields, and saves them to the registry. When it is already
        ' authorised, no dialog is shown and nothing is written.
        ___BRDebug.EnterMethod()

        Dim strDebug As String

        ' The tokens must be cleared before rebuilding, because CreateAuthoriser copies the
        ' current field values into the new credentials.
        If ReAuthorise Then

            ' Clear tokens
            _AccessToken = ""
            _OAuthToken = ""

            ' Recreate the authoriser with all tokens empty
            CreateAuthoriser()

        End If

        ' Authenticate
        If Not _TwitterAuthoriser.IsAuthorized Then

            strDebug = "Authorising..."
            ___BRDebug.Append(strDebug)

            Try
                ' Authorize drives the callbacks set in CreateAuthoriser: it shows the browser
                ' dialog and then reads the PIN. An exception here returns False without saving
                ' anything.
                _TwitterAuthoriser.Authorize()
            Catch ex As Exception
                _LastError.Clear()
                _LastError.Append(ex.Message)
                strDebug = "Authorisation error : " & ex.Message
                ___BRDebug.Append(strDebug)
                strDebug = "Finish Authorise"
                ___BRDebug.Append(strDebug, DebugMode.Normal, DebugIndent.Outdent)
                Return False
            End Try

            strDebug = "Authorised"
            ___BRDebug.Append(strDebug)

            _AccessToken = _TwitterAuthoriser.Credentials.AccessToken
            _OAuthToken = _TwitterAuthoriser.Credentials.OAuthToken

            strDebug = "Saving reg tokens"
            ___BRDebug.Append(strDebug)

            ' Save credentials upon success
            WriteRegAccessTokens()

        End If

        ___BRDebug.ExitMethod()

        ' The result reflects the authoriser's own state. For example, if the PIN dialog was
        ' cancelled but no exception was thrown, whatever the library reports is returned.
        Return _TwitterAuthoriser.IsAuthorized

    End Function

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Builds a new PinAuthorizer from the consumer constants and the current token fields and
    ''' points it at the OAuth endpoints. It also connects the authoriser to the browser form, which
    ''' shows the authorisation page and supplies the PIN.
    ''' </summary>
    Private Sub CreateAuthoriser()

        ___BRDebug.EnterMethod()

        ' Create authoriser
        _TwitterAuthoriser = New PinAuthorizer() With {.UseCompression = True}

        ' Add credentials
        Dim credentials As New InMemoryCredentials()

        Dim strDebug As String = "Setting credentials"
        ___BRDebug.Append(strDebug)

        credentials.ConsumerKey = C_CONSUMER_KEY
        credentials.ConsumerSecret = C_CONSUMER_KEY_SECRET
        credentials.OAuthToken = _OAuthToken
        credentials.AccessToken = _AccessToken

        _TwitterAuthoriser.Credentials = credentials

        ' Tell Authoriser to use those credentials when doing PIN authorisation
        _TwitterAuthoriser.OAuthAccessTokenUrl = "https://api.twitter.com/oauth/access_token"
        _TwitterAuthoriser.OAuthAuthorizeUrl = "https://api.twitter.com/oauth/authorize"
        _TwitterAuthoriser.OAuthRequestTokenUrl = "https://api.twitter.com/oauth/request_token"

        ' ShowDialog blocks until the form closes, so by the time GetPin runs the user has either
        ' entered a PIN or cancelled.
        _TwitterAuthoriser.GoToTwitterAuthorization = Sub(pagelink)
                                                          _BrowserForm.NavigateTo(pagelink)
                                                          _BrowserForm.ShowDialog()
                                                      End Sub

        ' Returns an empty PIN when the form is missing or was cancelled; otherwise returns the
        ' text typed into the PIN box.
        _TwitterAuthoriser.GetPin = New Func(Of String)(Function()
                                                            If _BrowserForm IsNot Nothing Then
                                                                If _BrowserForm.Cancelled Then
                                                                    Return ""
                                                                Else
                                                                    Return _BrowserForm.txtPIN.Text
                                                                End If

                                                            Else
                                                                Return ""
                                                            End If
                                                        End Function)

        ___BRDebug.ExitMethod()

    End Sub

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' The latest error text from any method that catches exceptions, or empty if none has failed
    ''' yet.
    ''' </summary>
    Public ReadOnly Property LastError() As String
        Get
            Return _LastError.ToString
        End Get
    End Property

    ''' <summary>
    ''' Changing this only updates the field; the authoriser keeps the credentials it was built with
    ''' until CreateAuthoriser runs again.
    ''' </summary>
    Public Property AccessToken() As String
        Get
            AccessToken = _AccessToken
        End Get
        Set(ByVal value As String)
            _AccessToken = value
        End Set
    End Property

    ''' <summary>
    ''' Clears only the per-user registry key. Non-blank machine-wide and legacy values are still
    ''' read on the next construction.
    ''' </summary>
    Public Sub ResetCredentials()

        ' The authoriser is not rebuilt here, so this instance keeps its current credentials until
        ' Authorise is called with ReAuthorise set to True.
        _AccessToken = ""
        _OAuthToken = ""

        ' Set reg values
        My.Computer.Registry.SetValue(TWITTER_ACCESS_REG, "AccessToken", _AccessToken)
        My.Computer.Registry.SetValue(TWITTER_ACCESS_REG, "OAuthToken", _OAuthToken)

    End Sub

#End Region

End Class
