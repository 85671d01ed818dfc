' Sends notifications as Twitter direct messages and manages the Twitter authorization that
' sending needs. EditSettings clears the stored token and secret, then runs
' CheckUserIsAuthenticatedWithTwitterAsync interactively, which saves any new credentials into
' Settings. SendSimpleNotificationAsync authenticates silently, builds a TwitterContext once and
' reuses it, then looks up and messages each destination in its own parallel task. The handler is
' Shared across all instances, while the context is cached per instance, and EditSettings resets
' both. The test notification goes through the same send path.
Imports System.Windows
Imports LinqToTwitter
Imports GaldeLio.Common5
Imports GaldeLio.MyriadPlayoutCore5

Namespace Notifications

Public Class TwitterChannel
    Inherits ChannelBase

    ''' <summary>
    ''' Fixed to Twitter and returned unchanged by ChannelType.
    ''' </summary>
    Private _ChannelType As ChannelTypeEnum = ChannelTypeEnum.Twitter
    Private _Settings As New TwitterChannelSettings
    Private Const TWITTER_NOTIFYAPP_CONSUMERKEY As String = "YOUR_TWITTER_CONSUMER_KEY"
    Private Const TWITTER_NOTIFYAPP_CONSUMERSECRET As String = "YOUR_TWITTER_CONSUMER_SECRET"
    ''' <summary>
    ''' Shared by every TwitterChannel instance, so reauthorising one channel in EditSettings drops
    ''' the handler for all of them; CheckUserIsAuthenticatedWithTwitterAsync recreates it on
    ''' demand.
    ''' </summary>
    Private Shared _Handler As TwitterHandler

''' <summary>
''' Built from the handler's auth on the first send and reused after that; EditSettings clears it so
''' the next send rebuilds it with new credentials.
''' </summary>
Private _TwitterCtx As TwitterContext

    Public Overrides  ReadOnly property ChannelType() As ChannelTypeEnum
        Get
            Return _ChannelType
        End Get
    end property

    Public Property Settings() As TwitterChannelSettings
        Get
            ' The getter never returns Nothing; it creates default settings first if needed.
            If _settings Is Nothing Then
                _Settings = New TwitterChannelSettings
            End If
            Return _Settings
        End Get
        Set(value As TwitterChannelSettings)
            ' Both change notifications are raised only when the value actually differs, so
            ' assigning an equal value changes nothing.
            If _Settings Is Nothing OrElse _Settings.Equals(value) = False Then
                _Settings = value
                NotifyPropertyChanged("Settings")
                Me.NotifyPropertyChanged("SettingsBase")
            End If
        End Set
    End Property

    Public Overrides Property SettingsBase() As ChannelSettingsBase
        Get
            Return _Settings
        End Get
        Set(value As ChannelSettingsBase)
            ' The value is converted to TwitterChannelSettings on assignment, and the channel is
            ' marked edited even when the settings were equal.
            Settings = value
            SetEdited(True)
        End Set
    End Property

    Protected Overrides Function CanEditSettings(parent As System.Windows.FrameworkElement) As boolean
        Return True
    End Function

    Protected Overrides Function CanSendTestNotification(parent As System.Windows.FrameworkElement) As Boolean
        Return True
    End Function

    Protected Overrides Async Sub EditSettings(parent as System.Windows.FrameworkElement)
        ' VB string comparison treats Nothing as empty, so confirmation is asked only when a
        ' non-empty secret is stored.
        If Settings.AuthorizationSecret > "" Then 'we are already authorised
            'In this case we are reauthorising a current user. Good to get it right but needs processing for audit purposes.
            Dim wResponse As MessageBoxResult = MessageBox.Show("You have already authorised Myriad Playout Notifications to use your Twitter account, are you sure you want to continue?" & vbNewLine & vbNewLine & "This will immediately clear the Twitter Security Tokens and you will have to re-authorise with Twitter.", GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)
            If wResponse = MessageBoxResult.No Then
                Exit Sub
            End If
        End If
        ' With the credentials, handler and context cleared, the check below starts a fresh
        ' handler from empty stored credentials; if the user then cancels, the channel stays
        ' deauthorised and flagged as edited.
        Settings.AuthorizationToken = ""
        Settings.AuthorizationSecret = ""
        _Handler = Nothing
        _TwitterCtx = Nothing
        Me.IsEdited = True
        ' Refreshes the summary so the cleared state shows before the asynchronous authorization
        ' wait.
        _Settings.NotifyPropertyChanged("Summary")
        ' Non-silent mode allows the interactive prompt; on success the check copies the new
        ' tokens into Settings, hence the second refresh.
        Dim wAutthed = await CheckUserIsAuthenticatedWithTwitterAsync(False)
        If wAutthed Then 
            Me.IsEdited = True
            _Settings.NotifyPropertyChanged("Summary")
        End If

    End Sub

    Protected Overrides Async Sub SendTestNotificationAsync(parent As System.Windows.FrameworkElement)
        Dim wDefaultRecipient As String = ""
        ' A False return means the user cancelled, and nothing is sent.
        If GoodInputbox.Show(parent, "What is the Twitter account you want to send a test notification DM to?", wDefaultRecipient, "@", "Send Test Notification", Nothing) = False Then
            Exit Sub
        End If
        If String.IsNullOrWhiteSpace(wDefaultRecipient) Then
            MessageBox.Show("You must enter a recipient to sent a test notification to", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If
        ' The send method only handles destinations that begin with @, so for example "station"
        ' becomes "@station".
        If wDefaultRecipient.StartsWith("@", StringComparison.InvariantCultureIgnoreCase) = False Then
            wDefaultRecipient = "@" & wDefaultRecipient
        End If

        ' A Nothing result means the channel is disabled or params were missing.
        Dim wResults as SendSimpleNotificationResult = await SendSimpleNotificationAsync(New NotificationParams With {.FallbackInformation="This is a Test Notification from Myriad"}, {wDefaultRecipient}.ToList)
        If wResults Is Nothing Then
            MessageBox.Show("The Test Message was not sent", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If
        ' Both lists can be filled, giving two separate boxes; FailedToSend may hold error text
        ' such as "User is not Authenticated" rather than an account.
        If wResults.SuccessfullySent.Count > 0 Then
            MessageBox.Show($"The test notification was successfully sent to:{vbNewLine}{vbNewLine} {String.Join(vbNewLine, wResults.SuccessfullySent)}", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
        End If
        
        If wResults.FailedToSend.Count > 0 Then
            MessageBox.Show($"The test notification failed to send to:{vbNewLine}{vbNewLine} {String.Join(vbNewLine, wResults.FailedToSend)}", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
        End If

    End Sub

    ''' <summary>
    ''' The order is: reuse an already-authenticated shared handler, then try the stored token and
    ''' secret, and in silent mode stop there with False; otherwise ask the user, and on success
    ''' save the tokens and mark the channel edited.
    ''' </summary>
    Friend Async Function CheckUserIsAuthenticatedWithTwitterAsync(silentMode As Boolean) As Task(Of Boolean)
        If _Handler Is Nothing Then
            _Handler = New TwitterHandler With {.ConsumerKey = TWITTER_NOTIFYAPP_CONSUMERKEY, .ConsumerSecret = TWITTER_NOTIFYAPP_CONSUMERSECRET}
        End If
        Dim wHandler = _Handler

        If wHandler.IsUserAuthenticated Then
            Return True
        End If
            
        ' The stored credentials are copied into the handler before each attempt, so it always
        ' tries what Settings currently holds.
        wHandler.AuthorizationToken = Settings.AuthorizationToken
        wHandler.AuthorizationSecret = Settings.AuthorizationSecret

        If Await wHandler.AuthenticateUserAsync(silentMode) Then
            Return True
        End If

        If silentMode Then
            Return False
        End If

            If await wHandler.AskUserForAuthenticationAsync Then
                Settings.AuthorizationSecret = wHandler.AuthorizationSecret
                Settings.AuthorizationToken = wHandler.AuthorizationToken
                SetEdited(True)
                Return true
            end if
            
            Return false
    End Function
    
    
    Public Overrides async function SendSimpleNotificationAsync(params As NotificationParams, destinations As List(Of String)) As Task(Of SendSimpleNotificationResult)
        Dim wDebugMode As DebugMode = DebugMode.Normal
        EnterMethod2(wDebugMode, "", "SendSimpleNotificationAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Notifications\Channels\TwitterChannel.vb", 141)
        ' Returning Nothing here, rather than an empty result, lets callers tell a disabled
        ' channel or missing params apart from having nothing to send.
        If Me.IsEnabled = False Then
            ExitMethod2(DebugMode.Normal, "disabled", "SendSimpleNotificationAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Notifications\Channels\TwitterChannel.vb", 144)
            return Nothing
        End If

        If params Is Nothing Then
            ExitMethod2(DebugMode.Normal, "No Params", "SendSimpleNotificationAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Notifications\Channels\TwitterChannel.vb", 148)
            return Nothing
        End If
            
        ' Tagged with the channel type; the tasks below fill its two lists.
        Dim wResult As New SendSimpleNotificationResult (Me.ChannelType)

        If destinations Is Nothing OrElse destinations.Count = 0 Then
            ExitMethod2(DebugMode.Normal, "no destinations", "SendSimpleNotificationAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Notifications\Channels\TwitterChannel.vb", 155)
            return wResult
        End If
            
        ' Silent mode, so sending never prompts; the failure is recorded as text in place of a
        ' destination.
        If await CheckUserIsAuthenticatedWithTwitterAsync(True) = False Then
            wResult.FailedToSend.Add("User is not Authenticated")
            return wResult
        end if
        
        ' A failed construction is reported and not cached, so the next call tries again.
        If _TwitterCtx Is Nothing Then
            Dim ctx As TwitterContext
            Try
                ctx = New TwitterContext(_Handler.GetAuth)
            Catch ex As Exception
                wResult.FailedToSend.Add(ReportError("authenticating with Twitter to send an event", ex, True))
                return wResult
            End Try
            _TwitterCtx = ctx
        End If
        Dim wTasks As New List(Of Task)
        ' Only destinations whose first character is @ are sent: "@abc" gives IndexOf 0, while
        ' "abc" gives -1 and is skipped without appearing in either list. Each destination runs
        ' concurrently in its own Task.Run.
        For Each wDestination As String In destinations.Where(Function(d) d.IndexOf("@", StringComparison.InvariantCultureIgnoreCase) = 0)
            wTasks.Add(Task.Run(
                Async Function()
                    Try
                        Dim wSendTo As String = wDestination
                        ' The lookup needs the bare screen name, so "@station" becomes "station".
                        If wSendTo.StartsWith("@") Then
                            wSendTo = wSendTo.Substring(1)
                        End If
                        Dim wUserList = await (From user In _twitterCtx.User
                        Where user.Type = LinqToTwitter.UserType.Lookup AndAlso user.ScreenNameList = wSendTo
                        Select user).ToListAsync()
                            
                        ' An unknown screen name ends this task without adding to either list.
                        If wUserList Is Nothing OrElse wUserList.Count = 0 Then
                            Exit Function
                        End If
                            
                        ' The first matched user's ID is converted to Long and then ULong, as the
                        ' direct message call requires.
                        Dim wRecipient As Long = Convert.ToInt64(wUserList.Item(0).UserIDResponse)
                        Dim wMessage = params.SimpleText
                        ' Only a non-empty message is changed: "Hi<br/>there" becomes two lines.
                        If wMessage > "" Then
                            wMessage = Strings.Replace(wMessage, "<br/>", vbNewLine)
                        End If
                        Dim returnValue = await _twitterCtx.NewDirectMessageEventAsync(CULng(wRecipient), wMessage)
                        ' Counted as sent only when the response carries a DM event; otherwise the
                        ' destination lands in neither list.
                        If returnValue?.Value?.DMEvent IsNot Nothing Then
                            wResult.SuccessfullySent.Add("@" & wSendTo)
                        End If
                    Catch ex As Exception
                        ' Each destination's exception is caught separately, so one failure does
                        ' not stop the other tasks.
                        wResult.FailedToSend.Add(ReportError($"preparing twitter DM  to '{wDestination}'", ex, True))
                    End Try
                End Function))
        Next
        ' Waits for every task, so both lists are complete before the result is returned.
        If wTasks.Count > 0 Then
            Await Task.WhenAll(wTasks)
        End If

        ExitMethod2(DebugMode.Normal, "", "SendSimpleNotificationAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Notifications\Channels\TwitterChannel.vb", 257)
        Return wResult
    End Function


End Class

End Namespace
