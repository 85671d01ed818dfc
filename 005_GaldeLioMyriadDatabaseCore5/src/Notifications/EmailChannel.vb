Imports System.Threading.Tasks
Imports System.Windows
Imports GaldeLio.Common5
Imports MailKit.Net.Smtp
Imports MailKit.Security
Imports MimeKit

Namespace Notifications

  ''' <summary>
  ''' Sends notifications as e-mail through the SMTP server in the settings. Destinations that are
  ''' e-mail addresses are handled; "@name" (Twitter) and "pushover:" destinations are skipped.
  ''' </summary>
  Public Class EmailChannel
    Inherits ChannelBase

#Region "Private Variables"
    ''' <summary>
    ''' The getter below recreates this field if it is Nothing, so Settings never returns Nothing.
    ''' </summary>
    Private _Settings As New EmailChannelSettings()
#End Region

#Region "Public Properties"
    Public Overrides ReadOnly Property ChannelType As ChannelTypeEnum
      Get
        Return ChannelTypeEnum.Email
      End Get
    End Property

    Public Property Settings As EmailChannelSettings
      Get
        If _Settings Is Nothing Then
          _Settings = New EmailChannelSettings()
        End If
        Return _Settings
      End Get
      Set(value As EmailChannelSettings)
        ' Both Settings and SettingsBase read this one field, so a change raises a notification
        ' for both.
        If _Settings Is Nothing OrElse Not _Settings.Equals(value) Then
          _Settings = value
          NotifyPropertyChanged("Settings")
          NotifyPropertyChanged("SettingsBase")
        End If
      End Set
    End Property

    Public Overrides Property SettingsBase As ChannelSettingsBase
      Get
        Return Settings
      End Get
      Set(value As ChannelSettingsBase)
        ' DirectCast throws for settings of another channel type. Only this path marks the channel
        ' edited; assigning Settings directly does not.
        Me.Settings = DirectCast(value, EmailChannelSettings)
        SetEdited(True)
      End Set
    End Property
#End Region

#Region "Protected Methods"
    Protected Overrides Function CanEditSettings(parent As FrameworkElement) As Boolean
      Return True
    End Function

    Protected Overrides Sub EditSettings(parent As FrameworkElement)
      ' The dialog is owned by the parent's window and is handed this Settings object. Only a True
      ' result marks the channel edited and refreshes the Summary shown in the channel list.
      Dim editWindow As New EditEmailChannelSettingsWindow(Settings) With {.Owner = Window.GetWindow(parent)}
      If editWindow.ShowDialog() = True Then
        IsEdited = True
        Settings.NotifyPropertyChanged("Summary")
      End If
    End Sub

    Protected Overrides Function CanSendTestNotification(parent As FrameworkElement) As Boolean
      Return True
    End Function

    Protected Overrides Async Sub SendTestNotificationAsync(parent As FrameworkElement)
      Dim address As String = ""
      If GoodInputbox.Show(parent, "What is the e-mail address you want to send a test notification to?", address, "", "Send Test Notification", Nothing) Then
        If String.IsNullOrWhiteSpace(address) Then
          MessageBox.Show("You must enter a recipient to sent a test notification to", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
          Exit Sub
        End If
        ' The test sets only FallbackInformation. An entry without "@" after its first character
        ' is filtered out in the send, so both bags come back empty and neither message box below
        ' appears.
        Dim results = Await Me.SendSimpleNotificationAsync(New NotificationParams() With {.FallbackInformation = "This is a Test Notification from Myriad"}, {address.Trim}.ToList)
        ' Nothing comes back only when the channel is disabled or params is Nothing, so no send
        ' was tried.
        If results Is Nothing Then
          MessageBox.Show("The Test Message was not sent", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
        Else
          If results.SuccessfullySent.Count > 0 Then
            MessageBox.Show($"The test notification was successfully sent to:{vbNewLine}{vbNewLine} {String.Join(vbNewLine, results.SuccessfullySent)}", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
          End If
          If results.FailedToSend.Count > 0 Then
            MessageBox.Show($"The test notification failed to send to:{vbNewLine}{vbNewLine} {String.Join(vbNewLine, results.FailedToSend)}", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
          End If
        End If
      End If
    End Sub

    ''' <summary>
    ''' One message per recipient over a single SMTP session, so each address succeeds or fails on
    ''' its own. The title is the subject and the long text (with "&lt;br/&gt;" line breaks) the
    ''' HTML body.
    ''' </summary>
    Public Overrides Async Function SendSimpleNotificationAsync(params As NotificationParams, destinations As List(Of String)) As Task(Of SendSimpleNotificationResult)
      EnterMethod2(DebugMode.Normal, "")
      ' Nothing, rather than an empty result, means nothing was tried; Manager leaves such
      ' channels out of its results.
      If Not IsEnabled Then
        ExitMethod2(DebugMode.Normal, "disabled")
        Return Nothing
      End If
      If params Is Nothing Then
        ExitMethod2(DebugMode.Normal, "No Params")
        Return Nothing
      End If

      Dim returnValue As New SendSimpleNotificationResult(ChannelType)
      Dim recipients As New List(Of MailboxAddress)
      ' IndexOf("@") > 0 skips "@name" destinations, whose "@" is at index 0. A "pushover:" prefix
      ' is skipped in any case. Skipped destinations appear in neither bag.
      For Each destination In If(destinations, New List(Of String)).Where(Function(d) d IsNot Nothing AndAlso d.IndexOf("@", StringComparison.Ordinal) > 0 AndAlso
                                                                               d.IndexOf("pushover:", StringComparison.InvariantCultureIgnoreCase) <> 0)
        Dim mailbox As MailboxAddress = Nothing
        ' The address is trimmed before parsing, but a failure message quotes the destination as
        ' it was given.
        If MailboxAddress.TryParse(destination.Trim, mailbox) Then
          recipients.Add(mailbox)
        Else
          returnValue.FailedToSend.Add($"'{destination}' is not an e-mail address")
        End If
      Next
      ' With no usable recipient, the result is returned without opening a connection to the
      ' server.
      If recipients.Count = 0 Then
        ExitMethod2(DebugMode.Normal, "no destinations")
        Return returnValue
      End If

      Try
        Using client As New SmtpClient()
          With Settings.EmailServer
            ' UseSsl wins over UseTLS. StartTls is used only when UseSsl is False and UseTLS is
            ' True; otherwise the connection is unencrypted.
            Dim socketOptions = If(.UseSsl, SecureSocketOptions.SslOnConnect, If(.UseTLS, SecureSocketOptions.StartTls, SecureSocketOptions.None))
            Await client.ConnectAsync(.ServerAddress, .ServerPort, socketOptions)
            If .RequireLogin Then Await client.AuthenticateAsync(.GetCredentials())
          End With
          For Each recipient In recipients
            ' Each recipient has its own Try, so one rejected address does not stop the sends to
            ' the others on the same connection.
            Try
              Dim message As New MimeMessage()
              message.From.Add(New MailboxAddress(If(Settings.EmailSender?.DisplayName, ""), Settings.EmailSender?.Address))
              message.To.Add(recipient)
              message.Subject = If(params.Title, "")
              ' LongText is sent unchanged as an HTML body, so line breaks must already be written
              ' as HTML tags.
              message.Body = New TextPart(MimeKit.Text.TextFormat.Html) With {.Text = If(params.LongText, "")}
              Await client.SendAsync(message)
              returnValue.SuccessfullySent.Add(recipient.Address)
            Catch ex As Exception
              returnValue.FailedToSend.Add(ReportError($"sending an e-mail notification to '{recipient.Address}'", ex, True))
            End Try
          Next
          Await client.DisconnectAsync(True)
        End Using
      Catch ex As Exception
        Dim message = ReportError($"connecting to the e-mail server '{Settings.EmailServer.ServerAddress}'", ex, True)
        ' This catch covers connecting, logging in and disconnecting. Recipients already recorded
        ' as sent are left out, so a failure at disconnect does not mark a delivered message as
        ' failed.
        For Each recipient In recipients.Where(Function(r) Not returnValue.SuccessfullySent.Contains(r.Address))
          returnValue.FailedToSend.Add($"{recipient.Address}: {message}")
        Next
      End Try
      ExitMethod2(DebugMode.Normal, "")
      Return returnValue
    End Function
#End Region

  End Class

End Namespace
