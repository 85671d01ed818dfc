' Sends notifications through the Pushover service as one channel type, and holds the API key it
' needs. PushoverChannel filters the destination list for entries prefixed "pushover:" and sends
' each one on its own thread-pool task through a shared PushoverClient. It gathers the sent and
' failed recipients into one result. PushoverChannelSettings carries the key; the channel edits it
' through an input box and reports the change so bound views refresh. The test-send path asks for
' a user ID, adds the prefix, and then goes through the same send method.
Imports System.Threading.Tasks
Imports System.Windows
Imports GaldeLio.Common5
Imports PushoverDotNet

Namespace Notifications

  Public Class PushoverChannel
    Inherits ChannelBase

#Region "Private Variables"
    Private _ChannelType As ChannelTypeEnum = ChannelTypeEnum.Pushover
    Private _Settings As New PushoverChannelSettings()
    ''' <summary>
    ''' Built on the first send from the API key current at that time, then reused for every later
    ''' send by this instance.
    ''' </summary>
    Private Handler As PushoverClient
#End Region

#Region "Constructor"
#End Region

#Region "Public Properties"
    Public Overrides ReadOnly Property ChannelType As ChannelTypeEnum
      Get
        Return _ChannelType
      End Get
    End Property

    ''' <summary>
    ''' Gets/Sets the settings for this Channel
    ''' </summary>
    ''' <returns></returns>
    Public Property Settings As PushoverChannelSettings
      Get
        If _Settings Is Nothing Then
          _Settings = New PushoverChannelSettings()
        End If
        Return _Settings
      End Get
      Set(value As PushoverChannelSettings)
        ' Both property names are raised because SettingsBase reads the same field.
        If _Settings Is Nothing OrElse Not _Settings.Equals(value) Then
          _Settings = value
          NotifyPropertyChanged("Settings")
          NotifyPropertyChanged("SettingsBase")
        End If
      End Set
    End Property

    ''' <summary>
    ''' Gets/Sets the settings for this Channel
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Property SettingsBase As ChannelSettingsBase
      Get
        Return _Settings
      End Get
      Set(value As ChannelSettingsBase)
        ' DirectCast throws if given any other settings type; after assigning, the channel is
        ' marked edited.
        Me.Settings = DirectCast(value, PushoverChannelSettings)
        SetEdited(True)
      End Set
    End Property
#End Region

#Region "Public Methods"
#End Region

#Region "Protected Methods"
    Protected Overrides Function CanEditSettings(parent As FrameworkElement) As Boolean
      Return True
    End Function

    Protected Overrides Sub EditSettings(parent As FrameworkElement)
      Dim Result As String = ""

      ' Only a confirmed dialog changes the key; the current key is offered as the default text.
      If GoodInputbox.Show(parent, "Enter Pushover API Key from www.pushover.net", Result, _Settings.ApplicationAPIKey, "Information Request", Nothing) Then
        _Settings.ApplicationAPIKey = Result
        IsEdited = True
        ' Raised on the settings object so any display of its Summary, which embeds the key,
        ' refreshes.
        _Settings.NotifyPropertyChanged("Summary")
      End If
    End Sub

    Protected Overrides Function CanSendTestNotification(parent As FrameworkElement) As Boolean
      Return True
    End Function

    Protected Overrides Async Sub SendTestNotificationAsync(parent As FrameworkElement)
      Dim UserID As String = ""
      ' The user may add ":n" after the ID to pick a priority, since the text is passed on
      ' unchanged after the prefix.
      If GoodInputbox.Show(parent, "What is the pushover user ID you want to send a test notification to?", UserID, "", "Send Test Notification", Nothing) Then
        If String.IsNullOrWhiteSpace(UserID) Then
          MessageBox.Show("You must enter a recipient to sent a test notification to", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
          Exit Sub
        End If
        ' The prefix is required: SendSimpleNotificationAsync ignores destinations without it.
        UserID = $"pushover:{UserID}"
        Dim Results = Await Me.SendSimpleNotificationAsync(New NotificationParams() With {.FallbackInformation = "This is a Test Notification from Myriad"}, {UserID}.ToList)
        ' Nothing comes back when the channel is disabled.
        If Results Is Nothing Then
          MessageBox.Show("The Test Message was not sent", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
        Else
          With Results
            If .SuccessfullySent.Count > 0 Then
              MessageBox.Show($"The test notification was successfully sent to:{vbNewLine}{vbNewLine} {String.Join(vbNewLine, .SuccessfullySent)}", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
            End If
            If .FailedToSend.Count > 0 Then
              MessageBox.Show($"The test notification failed to send to:{vbNewLine}{vbNewLine} {String.Join(vbNewLine, .FailedToSend)}", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
            End If
          End With

        End If
      End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when the channel is disabled or params is Nothing, and an empty result when
    ''' there are no destinations. Otherwise it returns a result filled once all send tasks finish.
    ''' </summary>
    Public Overrides Async Function SendSimpleNotificationAsync(params As NotificationParams, destinations As List(Of String)) As Task(Of SendSimpleNotificationResult)
      EnterMethod2(DebugMode.Normal, "")
      If Not IsEnabled Then
        ExitMethod2(DebugMode.Normal, "disabled")
        Return Nothing
      End If

      If params Is Nothing Then
        ExitMethod2(DebugMode.Normal, "No Params")
        Return Nothing
      End If


      Dim ReturnValue As New SendSimpleNotificationResult(ChannelType)

      If destinations Is Nothing OrElse destinations.Count = 0 Then
        ExitMethod2(DebugMode.Normal, "no destinations")

        Return ReturnValue
      End If
      If Handler Is Nothing Then
        Handler = New PushoverClient(Me.Settings.ApplicationAPIKey)
      End If

      Dim TasksList As New List(Of Task)

      ' Only entries starting with "pushover:", in any case, are sent; others are skipped, and if
      ' none match the result stays empty.
      For Each Recipient In destinations.Where(Function(d) d.IndexOf("pushover:", StringComparison.InvariantCultureIgnoreCase) = 0)
        TasksList.Add(Task.Run(
          Sub()
            Dim MessageText = params.SimpleText
            ' Skips the replacement for Nothing or empty text; line-break tags become real new
            ' lines.
            If MessageText > "" Then
              MessageText = Replace(MessageText, "<br/>", vbNewLine)
            End If

            Dim Recip = Recipient.Substring("pushover:".Length)

            Dim Message As New PushoverDotNet.PushoverMessageBase() With {
              .Title = params.Title,
              .Message = MessageText,
              .Priority = PushoverDotNet.MessagePriority.Normal
              }
            Try
              ' A colon after the first character splits off a priority: "abc:2" gives user "abc",
              ' Emergency priority, a retry every 120 seconds and expiry after 3600 seconds.
              ' Values other than -2, -1, 1 and 2, including text that Val reads as 0, keep Normal
              ' priority. Errors here are ignored and the message still goes out.
              If Recip.IndexOf(":", StringComparison.InvariantCultureIgnoreCase) > 0 Then
                Dim Parts = Recip.Split(":"c)
                Recip = Parts(0)
                Dim Pri = Val(Parts(1))
                If Pri = -2 Then
                  Message.Priority = MessagePriority.Lowest
                ElseIf Pri = -1 Then
                  Message.Priority = MessagePriority.Low
                ElseIf Pri = 1 Then
                  Message.Priority = MessagePriority.High
                ElseIf Pri = 2 Then
                  Message.Priority = MessagePriority.Emergency
                  Message.Retry = 2 * 60 '(retry every 2 minuites)
                  Message.Expiration = 60 * 60
                End If
              End If
            Catch

            End Try
            Message.User = Recip
            Try
              Handler.Push(Message)
              ' Tasks run in parallel, so both result lists are updated under a lock on the
              ' result.
              SyncLock ReturnValue
                ReturnValue.SuccessfullySent.Add(Recip)
              End SyncLock
            Catch ex As Exception
              ' An empty message falls back to the inner exception for the report.
              If ex.Message = "" Then
                ex = ex.InnerException
              End If
              SyncLock ReturnValue
                ' The failed list gets whatever ReportError returns, tagged with the full prefixed
                ' destination.
                ReturnValue.FailedToSend.Add(ReportError($"sending Pushover to '{Recipient}'", ex, True))
              End SyncLock
            End Try
          End Sub))
      Next
      If TasksList.Count > 0 Then
        Await Task.WhenAll(TasksList)
      End If
      ExitMethod2(DebugMode.Normal, "")
      Return ReturnValue
    End Function
#End Region

  End Class

  Public Class PushoverChannelSettings
    Inherits ChannelSettingsBase

#Region "Private Variables"
    Private _ApplicationAPIKey As String

#End Region

#Region "Constructor"
    Public Sub New()
      'base new already Called
      Me.ApplicationAPIKey = ""
    End Sub

#End Region

#Region "Public Properties"
    ''' <summary>
    ''' Gets/Sets the Pushover API Key
    ''' </summary>
    ''' <returns></returns>
    Public Property ApplicationAPIKey As String
      Get
        Return _ApplicationAPIKey
      End Get
      Set(value As String)
        _ApplicationAPIKey = value

      End Set
    End Property

    Public Overrides ReadOnly Property Summary As String
      Get
        Return $"API Key:{ApplicationAPIKey}"
      End Get
    End Property


#End Region

#Region "Public Methods"

#End Region

#Region "Protected Methods"

#End Region

  End Class


End Namespace
