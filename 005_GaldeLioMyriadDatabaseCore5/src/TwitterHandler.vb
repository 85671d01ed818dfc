' Wraps LinqToTwitter sign-in and read-only queries behind one object whose busy flag, sign-in
' flags and current authoriser are shared by every call. Change notification is raised for
' Working, ConsumerKey and ConsumerSecret, so a UI can bind to them. There are three ways to sign
' in: application-only with the consumer key and secret, single-user from a stored access token
' pair, or an interactive PIN flow that opens the browser and saves the resulting pair in
' AuthorizationToken and AuthorizationSecret. Timeline, mention and tweet-search queries sign in
' as the application first if needed, while user search needs a user sign-in. Each query builds a
' fresh TwitterContext on the stored authoriser and returns Nothing when sign-in or the request
' fails.
Imports System.Diagnostics.Contracts
Imports System.Windows
Imports GaldeLio.Common5
Imports LinqToTwitter

' Kept in this assembly for the notifications' Twitter channel (the playout uses it too); its namespace is the playout's.
Namespace Global.GaldeLio.MyriadPlayoutCore5

''' <summary>
''' Turns on Code Contracts static verification for this class, which checks the Ensures calls in
''' the ConsumerKey and ConsumerSecret getters.
''' </summary>
<ContractVerification(True)>
Public Class TwitterHandler
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "Property changed"

    ''' <summary>
    ''' Raised only by the Working, ConsumerKey and ConsumerSecret setters; the sign-in flags and
    ''' the token pair change silently.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' The name is passed through unchecked, so the string literals in the setters must be kept in
    ''' step if a property is renamed.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
    End Sub

#End Region

    ''' <summary>
    ''' Set True at the start of each sign-in or query and back to False before it returns, so bound
    ''' views can show a busy state.
    ''' </summary>
    Private _Working As Boolean

    Public Const MAX_TWEET_LENGTH As Integer = 280

    Private Const TWITTER_MV5_PLAYOUT_CONSUMERKEY As String = "YOUR_TWITTER_CONSUMER_KEY"
    Private Const TWITTER_MV5_PLAYOUT_CONSUMERSECRET As String = "YOUR_TWITTER_CONSUMER_SECRET"

    ''' <summary>
    ''' Links the private field to its public property so Code Contracts can name the property in
    ''' contracts that are written against the field.
    ''' </summary>
    <ContractPublicPropertyName("ConsumerKey")>
    Private _ConsumerKey As String = TWITTER_MV5_PLAYOUT_CONSUMERKEY
    <ContractPublicPropertyName("ConsumerSecret")>
    Private _ConsumerSecret As String = TWITTER_MV5_PLAYOUT_CONSUMERSECRET

    ''' <summary>
    ''' Overwritten by whichever sign-in succeeded last. Application sign-in clears the user flag,
    ''' but user sign-in leaves _IsAppAuthenticated as it was, so the application-only queries can
    ''' then run on the user authoriser.
    ''' </summary>
    Private _TwitterAuth As IAuthorizer
    Private _IsAppAuthenticated As Boolean
    Private _IsUserAuthenticated As Boolean
    ''' <summary>
    ''' Filled by the PIN flow and read by AuthenticateUserAsync; public so a caller can keep the
    ''' pair and set it back before a later user sign-in.
    ''' </summary>
    Private _AuthorizationToken As String
    Private _AuthorizationSecret As String

    ''' <summary>
    ''' The authoriser of the last successful sign-in (user or application), for a TwitterContext
    ''' of the caller's own; Nothing before any sign-in.
    ''' </summary>
    Public Function GetAuth() As IAuthorizer
        Return _TwitterAuth
    End Function

    Public Property Working As Boolean
        Get
            Return _Working
        End Get
        Set(value As Boolean)
            ' Skips the event when the value is unchanged, so setting False twice raises
            ' PropertyChanged only once.
            If _Working.Equals(value) = False Then
                _Working = value
                NotifyPropertyChanged("Working")
            End If
        End Set
    End Property
    Public Property ConsumerKey As String
        Get
            ' Postcondition for the contract verifier that the getter never hands out Nothing.
            Contract.Ensures((Contract.Result(Of String) IsNot Nothing))
            Return _ConsumerKey
        End Get
        Set(value As String)
            ' The null test comes first because calling Equals on a null field would throw; a null
            ' field always takes the new value and notifies.
            If _ConsumerKey Is Nothing OrElse _ConsumerKey.Equals(value) = False Then
                _ConsumerKey = value
                NotifyPropertyChanged("ConsumerKey")
            End If
        End Set
    End Property
    Public Property ConsumerSecret() As String
        Get
            Contract.Ensures((Contract.Result(Of String)() IsNot Nothing))
            Return _ConsumerSecret
        End Get
        Set(value As String)
            If _ConsumerSecret Is Nothing OrElse _ConsumerSecret.Equals(value) = False Then
                _ConsumerSecret = value
                NotifyPropertyChanged("ConsumerSecret")
            End If
        End Set
    End Property
    Public ReadOnly Property IsAppAuthenticated As Boolean
        Get
            Return _IsAppAuthenticated
        End Get
    End Property
    Public ReadOnly Property IsUserAuthenticated As Boolean
        Get
            Return _IsUserAuthenticated
        End Get
    End Property
    ''' <summary>
    ''' Unlike ConsumerKey, no change notification is raised here.
    ''' </summary>
    Public Property AuthorizationToken As String
        Get
            Return _AuthorizationToken
        End Get
        Set(value As String)
            _AuthorizationToken = value
        End Set
    End Property
    Public Property AuthorizationSecret As String
        Get
            Return _AuthorizationSecret
        End Get
        Set(value As String)
            _AuthorizationSecret = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True at once if a user sign-in already happened, and returns False with no request
    ''' if either token is blank: for example, token "abc" with secret "" gives False. Otherwise it
    ''' authorises with the consumer pair plus the stored token pair. A failure is reported with
    ''' silentMode and leaves _TwitterAuth and the flags unchanged.
    ''' </summary>
    Async Function AuthenticateUserAsync(ByVal silentMode As Boolean) As Task(Of Boolean)
        If _IsUserAuthenticated Then
            Return True
        ElseIf (String.IsNullOrWhiteSpace(AuthorizationToken) = True) Or (String.IsNullOrWhiteSpace(AuthorizationSecret) = True) Then
            Return False
        Else
            Working = True
        End If
        Try
            Dim auth As New SingleUserAuthorizer() With {.CredentialStore =
    New SingleUserInMemoryCredentialStore() With {
        .ConsumerKey = _ConsumerKey,
        .ConsumerSecret = _ConsumerSecret,
        .AccessToken = AuthorizationToken,
        .AccessTokenSecret = AuthorizationSecret
    }
}

            Await auth.AuthorizeAsync()

            Dim ctx As New TwitterContext(auth)
            _TwitterAuth = auth

            _IsUserAuthenticated = True
            Working = False
            Return True
        Catch ex As Exception
            ___BRDebug.ReportError("connecting and authenticating to Twitter as a user", ex, silentMode)
        End Try
        Working = False
        Return False
    End Function

    Async Function AskUserForAuthenticationAsync() As Task(Of Boolean)
        If _IsUserAuthenticated Then
            Return True
        Else
            Working = True
        End If
        Try
            ' No is the default result, so dismissing or declining the prompt returns False
            ' without opening the browser.
            If (MessageBox.Show("You need to authorise this application to access Twitter using a Twitter Account. A webpage will open in a moment and you will be given a pincode, please make a note of that number as you will be asked for it in a moment" & vbCrLf & vbCrLf & "Do you want to do this now?", ___BRGeneral.GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No) Then
                Working = False
                Return False
            End If
            ' The authorisation page is opened with Process.Start through the system's default
            ' handler, and the PIN the user reads there comes back through the GetPin callback.
            Dim auth As New PinAuthorizer() With {.CredentialStore =
    New InMemoryCredentialStore() With {
        .ConsumerKey = _ConsumerKey,
        .ConsumerSecret = _ConsumerSecret
    },
               .GoToTwitterAuthorization = Sub(pageLink) Process.Start(pageLink),
               .GetPin = Function()
                             ' If the dialog is cancelled, an empty string is returned as the PIN
                             ' instead of stopping the flow; any exception from AuthorizeAsync
                             ' then goes to the inner Catch.
                             Dim pin As String = ""
                             'Prompt for pin from user after redirecting for auth
                             If (GoodInputbox.Show("Enter the pin number from the Twitter website", pin, "", "Twitter Authorisation", New GoodInputBoxParams(GoodInputBoxParams.ValidCharsEnum.OnlyDatabaseCharacters)) = False) Then
                                 ' Cancelled
                                 Return ""
                             Else
                                 Return pin
                             End If
                         End Function
           }
            ' The inner Try reports authorisation failures under their own wording, while the
            ' outer one covers the prompt and the setup; neither is silent.
            Try
                Await auth.AuthorizeAsync()

                ' Saving the new token pair lets a later AuthenticateUserAsync sign in without the
                ' PIN dialog.
                AuthorizationToken = auth.CredentialStore.OAuthToken
                AuthorizationSecret = auth.CredentialStore.OAuthTokenSecret

                _TwitterAuth = auth

                _IsUserAuthenticated = True
                Working = False
                Return True
            Catch ex As Exception
                ___BRDebug.ReportError("authorising the twitter connection", ex, False)
                Working = False
                Return False
            End Try
        Catch ex As Exception
            ___BRDebug.ReportError("connecting and authenticating to Twitter as a user", ex, False)
        End Try
        Working = False
        Return False
    End Function

    ''' <summary>
    ''' Returns True at once if already signed in as the application. On success it stores the
    ''' authoriser and clears the user flag. On failure it clears both the authoriser and the user
    ''' flag and reports the error with silentMode.
    ''' </summary>
    Async Function AuthenticateApplicationAsync(ByVal silentMode As Boolean) As Task(Of Boolean)
        If _IsAppAuthenticated Then
            Return True
        Else
            Working = True
        End If
        Try
            Dim auth As New ApplicationOnlyAuthorizer() With {.CredentialStore =
                    New InMemoryCredentialStore() With {
                        .ConsumerKey = _ConsumerKey,
                        .ConsumerSecret = _ConsumerSecret
                    }
            }
            Await auth.AuthorizeAsync()

            Dim ctx As New TwitterContext(auth)
            _TwitterAuth = auth
            _IsUserAuthenticated = False

            _IsAppAuthenticated = True
            Working = False
            Return True
        Catch ex As Exception
            ' After a failed application sign-in, GetAuth returns Nothing even if an earlier user
            ' sign-in had succeeded.
            _TwitterAuth = Nothing
            _IsUserAuthenticated = False
            ___BRDebug.ReportError("connecting to Twitter", ex, silentMode)
        End Try
        Working = False
        Return False
    End Function

    ''' <summary>
    ''' The Where values are sent to the API as request parameters: up to 40 home-timeline tweets in
    ''' extended mode, with SinceID 1 as the lower bound. Exceptions are swallowed without a report,
    ''' so silentMode only affects the sign-in step.
    ''' </summary>
    Async Function GetLatestTweetsAsync(ByVal screenName As String, ByVal silentMode As Boolean) As Task(Of IEnumerable(Of Status))
        Dim thisScreenName As String = screenName
        If _IsAppAuthenticated = False Then
            If (Await AuthenticateApplicationAsync(silentMode)) = False Then
                Return Nothing
            End If
        End If
        Try
            Working = True
            Dim twitterCtx = New TwitterContext(_TwitterAuth)

            Dim count As Long = 1

            ' ToListAsync sends the request; the query has no effect until this point.
            Dim searchResponse = Await (From tweet In twitterCtx.Status
                                        Where tweet.Type = StatusType.Home AndAlso
                                             tweet.ScreenName = thisScreenName AndAlso
                                             tweet.Count = 40 AndAlso
                                             tweet.SinceID = count AndAlso
                                             tweet.TweetMode = TweetMode.Extended
                                        Select tweet).ToListAsync

            Working = False
            Return searchResponse
        Catch ex As Exception
            Working = False
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Works like GetLatestTweetsAsync but uses the caller's sinceId, so polling with the highest
    ''' id already seen returns only newer tweets. Any failure is recorded with AppendException, and
    ''' Nothing is returned.
    ''' </summary>
    Async Function GetLatestTweetsSinceIdAsync(ByVal screenName As String, ByVal sinceId As Decimal, ByVal silentMode As Boolean) As Task(Of IEnumerable(Of Status))
        Dim thisScreenName As String = screenName
        Dim thisSinceId As Decimal = sinceId
        ___BRDebug.EnterMethod()
        Dim response As IEnumerable(Of Status) = Nothing
        If _IsAppAuthenticated = False Then
            If (Await AuthenticateApplicationAsync(silentMode)) = False Then
                ___BRDebug.ExitMethod("Failed to auth")
                Return Nothing
            End If
        End If
        Try
            Working = True
            Dim twitterCtx = New TwitterContext(_TwitterAuth)

            Dim searchResponse = Await (From tweet In twitterCtx.Status
                                        Where tweet.Type = StatusType.Home AndAlso
                                             tweet.ScreenName = thisScreenName AndAlso
                                             tweet.Count = 40 AndAlso
                                             tweet.SinceID = thisSinceId AndAlso
                                             tweet.TweetMode = TweetMode.Extended
                                        Select tweet).ToListAsync

            Working = False
            response = searchResponse
        Catch ex As Exception
            Working = False
            ___BRDebug.AppendException(DebugMode.Normal, ex)
        End Try

        ___BRDebug.ExitMethod()
        Return response
    End Function

    ''' <summary>
    ''' Asks for up to 40 mentions with entities included. No TweetMode is set, so the library's
    ''' default mode applies, unlike the timeline queries. Errors are swallowed.
    ''' </summary>
    Async Function GetLatestMentionsAsync(ByVal screenName As String, ByVal silentMode As Boolean) As Task(Of IEnumerable(Of Status))
        Dim thisScreenName As String = screenName
        If _IsAppAuthenticated = False Then
            If (Await AuthenticateApplicationAsync(silentMode)) = False Then
                Return Nothing
            End If
        End If
        Try
            Working = True
            Dim twitterCtx = New TwitterContext(_TwitterAuth)

            Dim searchResponse = Await (From tweet In twitterCtx.Status
                                        Where tweet.Type = StatusType.Mentions AndAlso
                                              tweet.ScreenName = thisScreenName AndAlso
                                              tweet.IncludeEntities AndAlso
                                              tweet.ScreenName = thisScreenName AndAlso
                                              tweet.Count = 40
                                        Select tweet).ToListAsync

            Dim resStatus As IEnumerable(Of Status) = Nothing
            resStatus = searchResponse
            Working = False
            Return resStatus
        Catch ex As Exception
            Working = False
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' maxNumberOfResults becomes the request Count, with mixed result ranking in extended mode.
    ''' </summary>
    Async Function GetSearchResultsAsync(ByVal searchText As String, ByVal maxNumberOfResults As Integer, ByVal silentMode As Boolean) As Task(Of IEnumerable(Of Status))
        Dim thisSearchText As String = searchText
        Dim thisMaxNumberOfResults As Integer = maxNumberOfResults
        If _IsAppAuthenticated = False Then
            If (Await AuthenticateApplicationAsync(silentMode)) = False Then
                Return Nothing
            End If
        End If
        Try
            Working = True
            Dim twitterCtx = New TwitterContext(_TwitterAuth)

            ' A Search query yields one Search object that holds the statuses, hence
            ' SingleOrDefaultAsync; the ?. in the next test covers a missing response as well as
            ' missing statuses.
            Dim searchResponse As Search = Await (From search In twitterCtx.Search
                                                  Where search.Type = SearchType.Search AndAlso
                                                        search.Query = thisSearchText AndAlso
                                                        search.Count = thisMaxNumberOfResults AndAlso
                                                        search.ResultType = ResultType.Mixed AndAlso
                                                        search.TweetMode = TweetMode.Extended
                                                  Select search).SingleOrDefaultAsync

            If searchResponse?.Statuses Is Nothing Then
                Working = False
                Return Nothing
            Else
                Working = False
                Return searchResponse.Statuses
            End If
        Catch ex As Exception
            Working = False
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Needs a user context. It tries the stored token pair first, then the PIN dialog, but only
    ''' when silentMode is False, so a silent call never shows UI. Errors are reported with
    ''' silentMode.
    ''' </summary>
    Async Function GetUserSearchResultsAsync(ByVal searchText As String, ByVal maxNumberOfResults As Integer, ByVal silentMode As Boolean) As Task(Of IEnumerable(Of User))
        Dim thisSearchText As String = searchText
        Dim thisMaxNumberOfResults As Integer = maxNumberOfResults
        If _IsUserAuthenticated = False Then
            If (Await AuthenticateUserAsync(silentMode)) = False Then
                If silentMode = True Then
                    Return Nothing
                Else
                    If (Await AskUserForAuthenticationAsync()) = False Then
                        Return Nothing
                    End If
                End If
            End If
        End If

        Try
            Working = True
            Dim twitterCtx = New TwitterContext(_TwitterAuth)

            ' Count limits how many matching users the request returns.
            Dim searchResponse = Await (From user In twitterCtx.User
                                        Where user.Type = UserType.Search AndAlso
                                              user.Query = thisSearchText AndAlso
                                              user.Count = thisMaxNumberOfResults
                                        Select user).ToListAsync

            Working = False
            Return searchResponse
        Catch ex As Exception
            ___BRDebug.ReportError(String.Format("searching twitter for '{0}'", thisSearchText), ex, silentMode)
            Working = False
            Return Nothing
        End Try
    End Function
End Class

End Namespace
