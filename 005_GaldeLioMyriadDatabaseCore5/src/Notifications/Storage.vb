' Loads and saves notification channels and notification subscriptions in SQL Server tables, using
' connections supplied by the owning MyriadDatabase. Each channel row has a type code that picks
' the concrete channel class and the JSON shape of its Settings column. Each subscription row
' holds a JSON list of recipients and optional JSON settings. Writes run inside a TransactionScope
' and pass each row to an upsert helper, which inserts when the reference is not found, updates
' otherwise, and copies any new identity back onto the object. Each writer has its own in-progress
' flag, so an overlapping write on the same instance returns False at once. Readers report errors
' through ___BRDebug; ReadChannelsAsync and ReadEnabledRecipientsAsync can return Nothing on
' failure, while the subscription reader returns a failed ObjectResult.
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Logging.SystemLog5
Imports GaldeLio.Common5.Logging.SystemLog5.LogEvent
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports Newtonsoft.Json
Imports System.ComponentModel
Imports System.Management
Imports System.Transactions
Imports System.Xml.Linq

Namespace Notifications
  Public Class Storage
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#Region " Properties "

    ''' <summary>
    ''' Supplies every database connection used here; the readers and writers call
    ''' GetNewDbConnectionAsync on it each time rather than holding a connection open.
    ''' </summary>
    Friend Property MyriadDatabase As MyriadDatabase

#End Region

#Region "Construction"

    ''' <summary>
    ''' Kept private so code outside the class cannot build a Storage without a MyriadDatabase,
    ''' which every method needs.
    ''' </summary>
    Private Sub New()

    End Sub
    Friend Sub New(ByVal database As MyriadDatabase)
      Me.MyriadDatabase = database
    End Sub

#End Region

#Region " NotificationChannels "

#Region " Reading "

    ''' <summary>
    ''' Guard set and cleared only by WriteChannelsAsync, although it sits in the reading region.
    ''' While it is True, a second call on the same instance returns False at once instead of
    ''' waiting or starting a second transaction.
    ''' </summary>
    Private _WritingChannelsInProgress As Boolean = False

    ''' <summary>
    ''' When isEnabled is Nothing no WHERE clause is added, so all channels come back. If a
    ''' connection or command cannot be set up, the result is Nothing. If an error happens part way
    ''' through reading rows, the inner catch reports it and the rows read so far are still
    ''' returned.
    ''' </summary>
    Public Async Function ReadChannelsAsync(ByVal isEnabled As Boolean?, ByVal silentMode As Boolean) As Task(Of List(Of ChannelBase))
      Try
        Using cn As SqlClient.SqlConnection = Await _MyriadDatabase.GetNewDbConnectionAsync(False)
          Try
            Dim retVal As New List(Of ChannelBase)

            Dim strSQL As String = String.Format("SELECT * FROM [NotificationChannels]")
            If isEnabled.HasValue Then strSQL &= " WHERE IsEnabled=@IsEnabled"

            Using cmd As New SqlClient.SqlCommand(strSQL.ToString, cn)
              If isEnabled.HasValue Then cmd.Parameters.AddWithValue("@IsEnabled", isEnabled.Value)

              Try
                ' Sends the query through DatabaseFn's retry wrapper rather than calling
                ' ExecuteReaderAsync directly.
                Using dr As SqlClient.SqlDataReader = Await DatabaseFn.ExecuteReaderRetryAsync(cmd, 5, 250)
                  Do While Await dr.ReadAsync
                    Dim newChannel As ChannelBase = Nothing
                    ' Settings is read before the type is known because every channel type stores
                    ' its settings as JSON in the same column.
                    Dim settingsText As String = DatabaseFn.SafeItem(dr, "Settings", "")
                    ' The stored type code picks the concrete class and its settings type. A
                    ' missing column falls back to Unknown, which the Case Else skips.
                    Select Case DatabaseFn.SafeItem(dr, "ChannelType", ChannelTypeEnum.Unknown)
                      Case ChannelTypeEnum.Email
                        newChannel = New EmailChannel
                        'load the settings from the json text
                        If settingsText > "" Then
                          ' Bad JSON is only reported; the channel is still added, just without
                          ' settings, so one corrupt row does not hide the others.
                          Try
                            Dim returnValue As EmailChannelSettings = JsonConvert.DeserializeObject(Of EmailChannelSettings)(settingsText)
                            newChannel.SettingsBase = returnValue

                          Catch ex As Exception
                            ___BRDebug.ReportError("reading the settings for a Email Notification Channel", ex, silentMode)
                          End Try

                        End If

                      Case ChannelTypeEnum.Twitter
                        newChannel = New TwitterChannel
                        'load the settings from the json text
                        If settingsText > "" Then
                          Try
                            Dim returnValue As TwitterChannelSettings = JsonConvert.DeserializeObject(Of TwitterChannelSettings)(settingsText)
                            newChannel.SettingsBase = returnValue

                          Catch ex As Exception
                            ___BRDebug.ReportError("reading the settings for a Twitter Notification Channel", ex, silentMode)
                          End Try

                        End If

                      Case ChannelTypeEnum.Pushover
                        newChannel = New PushoverChannel
                        'load the settings from the json text
                        If settingsText > "" Then
                          Try
                            Dim returnValue As PushoverChannelSettings = JsonConvert.DeserializeObject(Of PushoverChannelSettings)(settingsText)
                            newChannel.SettingsBase = returnValue

                          Catch ex As Exception
                            ___BRDebug.ReportError("reading the settings for a Pushover Notification Channel", ex, silentMode)
                          End Try

                        End If

                      ' Rows with an unrecognised type are dropped here. This also keeps
                      ' newChannel from being Nothing when the generic fields are set below.
                      Case Else
                        'dont add this one
                        Continue Do

                    End Select

                    'get the generic details
                    newChannel.ChannelReference = DatabaseFn.SafeItem(dr, "ChannelReference", 0)
                    ' Missing or NULL columns fall back to an empty description and a disabled
                    ' channel.
                    newChannel.Description = DatabaseFn.SafeItem(dr, "Description", "")
                    newChannel.IsEnabled = DatabaseFn.SafeItem(dr, "IsEnabled", False)

                    'ok, set that as unedited now
                    newChannel.SetEdited(False)

                    'add it
                    retVal.Add(newChannel)

                  Loop

                End Using

              Catch ex As Exception
                ___BRDebug.ReportError("reading the Notification Channels from the Database", ex, silentMode)

              End Try

              'and return it
              Return retVal

            End Using

          Catch ex As Exception
            ___BRDebug.ReportError("reading the Notification Channels from the Database", ex, silentMode)
            Return Nothing

          End Try

        End Using

      Catch ex As Exception
        ___BRDebug.ReportError("getting a connection to the databsae to read the Notification Channels", ex, silentMode)
        Return Nothing

      End Try

    End Function

    ''' <summary>
    ''' Makes sure one Email, one Twitter and one Pushover channel exist, adding a disabled default
    ''' for each type that is missing. For example, if the table holds only an Email channel, a
    ''' Twitter and a Pushover channel are written with replaceAllExisting False, so the Email row
    ''' is left alone. If the read fails and returns Nothing, all three defaults are written.
    ''' </summary>
    Friend Async Function CheckChannelsExistAsync(ByVal silentMode As Boolean) As Task
      ___BRDebug.EnterMethod()

      Dim theseChannels As New List(Of ChannelBase)

      'also these channels should exist in the database 
      Dim channels As List(Of ChannelBase) = Await ReadChannelsAsync(Nothing, silentMode)
      ' The Nothing and Count checks come first so that Any is never called on a Nothing list.
      If channels Is Nothing OrElse channels.Count = 0 OrElse channels.Any(Function(c) c.ChannelType = ChannelTypeEnum.Email) = False Then
        'add a new Email Channel
        theseChannels.Add(New EmailChannel() With {.IsEnabled = False, .Description = "Email"})
      End If
      If channels Is Nothing OrElse channels.Count = 0 OrElse channels.Any(Function(c) c.ChannelType = ChannelTypeEnum.Twitter) = False Then
        'add a new Twitter Channel
        Dim newChannel As New TwitterChannel() With {.IsEnabled = False, .Description = "Twitter"}
        theseChannels.Add(newChannel)
      End If
      If channels Is Nothing OrElse channels.Count = 0 OrElse channels.Any(Function(c) c.ChannelType = ChannelTypeEnum.Pushover) = False Then
        'add a new Pushover Channel
        theseChannels.Add(New PushoverChannel() With {.IsEnabled = False, .Description = "Pushover"})
      End If
      ' Nothing is written when all three types already exist, so calling this repeatedly adds no
      ' rows.
      If theseChannels.Count > 0 Then
        'save theseChannels
        Dim result As Boolean = Await WriteChannelsAsync(theseChannels, False, silentMode)
        If result = True Then
          ___BRDebug.ExitMethod("Success")
        Else
          ___BRDebug.ExitMethod("", "Failed to write")
        End If
      End If


    End Function

#End Region

#Region " Writing "

    ''' <summary>
    ''' With replaceAllExisting True, every row in the table is deleted before the items are
    ''' upserted, so the table ends up holding only the supplied list. Returns False for a Nothing
    ''' list, for an overlapping call, or when the delete, connection or transaction fails.
    ''' </summary>
    Public Async Function WriteChannelsAsync(ByVal items As List(Of ChannelBase), ByVal replaceAllExisting As Boolean, ByVal silentMode As Boolean) As Task(Of Boolean)
      ___BRDebug.EnterMethod()

      If items Is Nothing Then
        ___BRDebug.ExitMethod("No items supplied")
        Return False
      End If

      ' Checking and setting the flag are two separate steps with no lock between them.
      If _WritingChannelsInProgress Then
        ___BRDebug.ExitMethod("already writing Channels")
        Return False
      End If
      ' Each path out of the transaction block below clears the flag again before it returns. The
      ' early returns above it never set the flag, so they must not clear it either.
      _WritingChannelsInProgress = True

      'create a new TransactionScope
      Using transScope As TransactionScope = DatabaseFn.CreateTransactionScope(System.Transactions.IsolationLevel.ReadCommitted)
        Try
          'get a new connection to work with
          Using cn As SqlClient.SqlConnection = Await Me.MyriadDatabase.GetNewDbConnectionAsync(False)
            'should we remove all the existing items
            If replaceAllExisting = True Then
              'delete all the existing items from the database
              Try
                Dim countDeleted As Integer = Await DatabaseFn.ExecuteNonQueryRetryAsync(New SqlClient.SqlCommand("DELETE FROM [NotificationChannels]", cn), 5, 250)
              Catch ex As Exception
                ___BRDebug.ReportError("removing the old Notification Channels from the database", ex, silentMode)
                _WritingChannelsInProgress = False
                ___BRDebug.ExitMethod("Failed to remove old items from DB")
                ' Returning here leaves the scope without calling Complete, so the transaction is
                ' not committed.
                Return False
              End Try
            End If
            'ok, add the items
            For Each channel In items
              ' The per-channel Boolean result is not checked, so a single channel that fails to
              ' save does not stop the loop or prevent the commit.
              Await WriteChannelInternalAsync(cn, channel, silentMode)
            Next

          End Using

          ' Called only after the connection's Using block has ended and every item has been
          ' attempted; any exception before this point skips the commit.
          transScope.Complete()
          _WritingChannelsInProgress = False
          ___BRDebug.ExitMethod("success")
          Return True

        Catch ex As System.Exception
          ___BRDebug.ReportError("getting a database connection to write the Notification Channels", ex, silentMode)
          _WritingChannelsInProgress = False
          ___BRDebug.ExitMethod("failed")
          Return False

        End Try

      End Using

    End Function

    ''' <summary>
    ''' Upserts one channel with a single batch and copies the reference the batch returns back onto
    ''' the object. Returns False when the batch returns 0 or throws; the caller does not act on
    ''' that result.
    ''' </summary>
    Private Async Function WriteChannelInternalAsync(ByVal cn As SqlClient.SqlConnection, channel As ChannelBase, ByVal silentMode As Boolean) As Task(Of Boolean)

      Dim bAdded As ChannelBase
      bAdded = channel

      ' The XElement only carries the multi-line SQL text; el.Value gives it back unchanged for
      ' the command.
      Dim el As New XElement("sql")
      el.Add("
IF NOT EXISTS(SELECT TOP 1 1 FROM [NotificationChannels] 
WHERE ChannelReference=@ChannelReference)
  BEGIN 
    INSERT INTO [dbo].[NotificationChannels] ([ChannelType],[Description],[IsEnabled],[Settings])
                VALUES                       (@ChannelType, @Description, @IsEnabled, @Settings)  
    SELECT CAST(SCOPE_IDENTITY() AS int)
  END
ELSE
  BEGIN
    UPDATE [NotificationChannels] SET [ChannelType] = @ChannelType,[Description] = @Description,[IsEnabled] = @IsEnabled,[Settings] = @Settings
    WHERE ChannelReference=@ChannelReference 
    SELECT @ChannelReference
  END
")
      ' Traces the attempt before the batch runs, so the log shows it even when the command fails.
      ___BRDebug.Append($"Trying to update Notification Channel '{bAdded.ToString}'")
      Using cmd As New SqlClient.SqlCommand(el.Value, cn) 'updated for parameters
        'work out the params
        cmd.Parameters.Add("@ChannelReference", SqlDbType.Int).Value = bAdded.ChannelReference
        cmd.Parameters.Add("@ChannelType", SqlDbType.Int).Value = bAdded.ChannelType
        cmd.Parameters.Add("@Description", SqlDbType.NVarChar).Value = bAdded.Description
        cmd.Parameters.Add("@IsEnabled", SqlDbType.Bit).Value = bAdded.IsEnabled
        ' Settings are saved as JSON of the runtime settings object, matching the per-type
        ' deserialisation in ReadChannelsAsync. A channel without settings stores NULL, and the
        ' reader then skips it as empty.
        cmd.Parameters.Add("@Settings", SqlDbType.NVarChar).Value = If(bAdded.SettingsBase IsNot Nothing, JsonConvert.SerializeObject(bAdded.SettingsBase), DBNull.Value)

        'go
        Try
          Dim result As Integer = Await DatabaseFn.ExecuteScalarRetryAsync(cmd, 5, 10)
          ' The INSERT branch returns SCOPE_IDENTITY and the UPDATE branch echoes
          ' @ChannelReference, so 0 means neither produced a usable reference. Example: a new
          ' channel with reference 0 is inserted, the batch returns 7, the channel's
          ' ChannelReference becomes 7, and later writes take the UPDATE branch.
          If result = 0 Then
            'error
            ___BRDebug.Append($"failed to update/insert channel somehow")
            'log it
            ___BRDebug.ReportError($"adding the new Notification Channel {bAdded.Description} to the database", Nothing, silentMode)
            Return False
          Else
            'update the unique id
            If bAdded.ChannelReference <> result Then bAdded.ChannelReference = result
            'ok, all ok
            bAdded.SetEdited(False)

            Return True

          End If

        Catch ex As Exception
          ___BRDebug.ReportError($"adding the new Notification Channel {bAdded.Description} to the database", ex, silentMode)
          Return False
        End Try

      End Using

    End Function

#End Region

#End Region

#Region " NotificationSubscriptions "

#Region " Reading "

    ''' <summary>
    ''' Passing Nothing for both filters returns every subscription except those removed by the
    ''' fixed NotificationType&gt;0 condition.
    ''' </summary>
    Public Async Function ReadAllSubscriptionsAsync() As Task(Of ObjectResult(Of List(Of Subscription)))
      'calls the more generic read, which can also get filtered reads
      Return Await ReadSubscriptionsAsync(Nothing, Nothing)
    End Function

    ''' <summary>
    ''' A notificationReference of Nothing adds no reference filter, but an empty string does filter
    ''' on the empty value. Rows come back ordered by channel and then by type. All errors are
    ''' reported with silentMode True, and a failure while reading rows discards the rows already
    ''' read.
    ''' </summary>
    Public Async Function ReadSubscriptionsAsync(ByVal notificationClass As NotificationClassEnum?, ByVal notificationReference As String) As Task(Of ObjectResult(Of List(Of Subscription)))
      Try
        Using cn As SqlClient.SqlConnection = Await _MyriadDatabase.GetNewDbConnectionAsync(False)
          Try
            Dim retVal As New List(Of Subscription)

            ' The fixed NotificationType>0 condition lets the optional filters below always be
            ' appended with AND.
            Dim strSQL As String = "SELECT * FROM [NotificationSubscriptions] WHERE NotificationType>0"
            If notificationClass.HasValue Then strSQL &= " AND NotificationClass=@NotificationClass"
            If notificationReference IsNot Nothing Then strSQL &= " AND NotificationReference=@NotificationReference"
            strSQL &= " ORDER BY ChannelReference,NotificationType"

            Using cmd As New SqlClient.SqlCommand(strSQL.ToString, cn)
              If notificationClass.HasValue Then cmd.Parameters.Add("@NotificationClass", SqlDbType.Int).Value = notificationClass
              If notificationReference IsNot Nothing Then cmd.Parameters.Add("@notificationReference", SqlDbType.NVarChar).Value = notificationReference

              Try
                Using dr As SqlClient.SqlDataReader = Await DatabaseFn.ExecuteReaderRetryAsync(cmd, 5, 250)
                  Do While Await dr.ReadAsync
                    'generic
                    Dim newItem As New Subscription
                    With newItem
                      .SubscriptionReference = DatabaseFn.SafeItem(dr, "SubscriptionReference", 0)
                      .NotificationType = DatabaseFn.SafeItem(dr, "NotificationType", NotificationTypeEnum.Unknown)
                      Dim channelReference As Integer = DatabaseFn.SafeItem(dr, "ChannelReference", 0)
                      ' A stored channel reference of 0 or NULL leaves ChannelReference unset,
                      ' which is the reverse of the DBNull that WriteSubscriptionInternalAsync
                      ' saves for a subscription with no channel.
                      If channelReference > 0 Then .ChannelReference = CType(channelReference, Integer?)
                      .NotificationReference = DatabaseFn.SafeItem(dr, "NotificationReference", CType(Nothing, String))
                      .IsEnabled = DatabaseFn.SafeItem(dr, "IsEnabled", False)

                      'load the recipients from the json text
                      Dim recipientsText As String = DatabaseFn.SafeItem(dr, "Recipients", "")
                      ' Recipients are a JSON array of strings. Bad JSON is reported quietly and
                      ' the subscription is still added, without recipients.
                      If recipientsText > "" Then
                        Try
                          Dim recipients As List(Of String) = JsonConvert.DeserializeObject(Of List(Of String))(recipientsText)
                          newItem.Recipients = recipients

                        Catch ex As Exception
                          ___BRDebug.ReportError("reading the recipients for a Notification Subscription", ex, True)
                        End Try

                      End If

                      'load the settings from the json text
                      Dim settingsText As String = DatabaseFn.SafeItem(dr, "Settings", "")
                      If settingsText > "" Then
                        Try
                          newItem.SettingsBase = JsonConvert.DeserializeObject(Of SubscriptionSettings)(settingsText)

                        Catch ex As Exception
                          ___BRDebug.ReportError("reading the settings for a Notification Subscription", ex, True)
                        End Try

                      End If
                    End With

                    'add it
                    retVal.Add(newItem)

                  Loop

                End Using

              Catch ex As Exception
                ' The failed ObjectResult carries both what ReportError returns and the exception
                ' itself.
                Return New ObjectResult(Of List(Of Subscription))(___BRDebug.ReportError("reading the Notification Subscriptions from the Database", ex, True), ex)

              End Try

              'and return it
              Return New ObjectResult(Of List(Of Subscription))(retVal)

            End Using

          Catch ex As Exception
            Return New ObjectResult(Of List(Of Subscription))(___BRDebug.ReportError("reading the Notification Subscriptions from the Database", ex, True), ex)

          End Try

        End Using

      Catch ex As Exception
        Return New ObjectResult(Of List(Of Subscription))(___BRDebug.ReportError("getting a connection to the database to read the Notification Subscriptions", ex, True), ex)

      End Try

    End Function

    Public Async Function ReadEnabledRecipientsAsync(ByVal notificationClass As NotificationClassEnum, ByVal notificationType As NotificationTypeEnum?, ByVal notificationReference As String, ByVal silentMode As Boolean) As Task(Of List(Of String))
      Try
        Using cn As SqlClient.SqlConnection = Await _MyriadDatabase.GetNewDbConnectionAsync(False)
          Try
            Dim strSQL As String = "SELECT Recipients FROM [NotificationSubscriptions] WHERE IsEnabled=1 AND NotificationClass=@NotificationClass"
            If notificationType.HasValue Then strSQL &= " And NotificationType=@NotificationType "
            ' Rows with a NULL reference are general subscriptions for the whole class, so they
            ' match whether or not a reference is given. Without a reference, only those rows
            ' match.
            strSQL &= " And (notificationReference Is NULL "
            If notificationReference IsNot Nothing Then strSQL &= " Or NotificationReference=@NotificationReference"
            strSQL &= ")"

            Using cmd As New SqlClient.SqlCommand(strSQL.ToString, cn)
              cmd.Parameters.Add("@NotificationClass", SqlDbType.Int).Value = notificationClass
              If notificationType.HasValue Then cmd.Parameters.Add("@NotificationType", SqlDbType.Int).Value = notificationType
              If notificationReference IsNot Nothing Then cmd.Parameters.Add("@notificationReference", SqlDbType.NVarChar).Value = notificationReference

              Try
                Dim result As Object = Await DatabaseFn.ExecuteScalarRetryAsync(cmd, 5, 250)
                ' A NULL column or no matching row produces an empty list rather than Nothing, so
                ' callers can tell "no recipients" apart from an error.
                If result > "" Then
                  Return JsonConvert.DeserializeObject(Of List(Of String))(CStr(result))
                Else
                  Return New List(Of String)
                End If

              Catch ex As Exception
                ___BRDebug.ReportError("reading the Notification Recipients from the Database", ex, silentMode)
                Return Nothing
              End Try

            End Using

          Catch ex As Exception
            ___BRDebug.ReportError("reading the Notification Recipients from the Database", ex, silentMode)
            Return Nothing

          End Try

        End Using

      Catch ex As Exception
        ___BRDebug.ReportError("getting a connection to the database to read the Notification Recipients", ex, silentMode)
        Return Nothing

      End Try


    End Function

#End Region

#Region " Writing "

    ''' <summary>
    ''' Guard for WriteSubscriptionsAsync, working the same way as the channel flag, so channel and
    ''' subscription writes can still run side by side.
    ''' </summary>
    Private _WritingSubscriptionsInProgress As Boolean = False
    ''' <summary>
    ''' Each item is either saved or deleted, depending on whether it has any recipients. Example:
    ''' an item with recipients is upserted. An item with no recipients and reference 12 has row 12
    ''' deleted. An item with no recipients and reference 0 is skipped and never stored.
    ''' </summary>
    Public Async Function WriteSubscriptionsAsync(ByVal notificationClass As NotificationClassEnum, ByVal items As List(Of Subscription), ByVal silentMode As Boolean) As Task(Of Boolean)
      ___BRDebug.EnterMethod()

      If items Is Nothing Then
        ___BRDebug.ExitMethod("No items supplied")
        Return False
      End If

      If _WritingSubscriptionsInProgress Then
        ___BRDebug.ExitMethod("already writing Subscriptions")
        Return False
      End If
      _WritingSubscriptionsInProgress = True

      'create a new TransactionScope
      Using transScope As TransactionScope = DatabaseFn.CreateTransactionScope(System.Transactions.IsolationLevel.ReadCommitted)
        Try
          'get a new connection to work with
          Using cn As SqlClient.SqlConnection = Await Me.MyriadDatabase.GetNewDbConnectionAsync(False)

            Dim sql As String = "DELETE FROM [NotificationSubscriptions] WHERE SubscriptionReference=@SubscriptionReference"
            ' One delete command is created per call and reused; only its parameter value changes
            ' for each item, and it runs only for stored subscriptions that now have no
            ' recipients.
            Using cmd As New SqlClient.SqlCommand(sql, cn)
              cmd.Parameters.AddWithValue("@SubscriptionReference", 0)
              'get through all the subscriptions
              For Each subscription In items

                If subscription.AllRecipientsString > "" Then
                  ' A failed upsert has already been reported inside the helper; the loop moves
                  ' on, and the transaction still commits.
                  Dim result As Boolean = Await WriteSubscriptionInternalAsync(cn, subscription, silentMode)
                  If result = False Then
                    Continue For
                  End If
                Else
                  'now remove any old subscriptions that are no longer needed
                  If subscription.SubscriptionReference > 0 Then
                    ' Deletes the row by its reference alone, so items whose reference was never
                    ' saved cannot remove anything.
                    cmd.Parameters("@SubscriptionReference").Value = subscription.SubscriptionReference
                    Dim result As Integer = Await DatabaseFn.ExecuteNonQueryRetryAsync(cmd, 5, 250)
                    If result Then
                      Continue For
                    End If
                  End If

                End If

              Next

              'close the connection. 
              'this closes it now and blocks until its done, otherwise automatic closure might happen at the wrong time...
            End Using

          End Using

          ' Reached only when no exception escaped the loop; the commit then includes every
          ' successful upsert and delete.
          transScope.Complete()
          _WritingSubscriptionsInProgress = False
          ___BRDebug.ExitMethod("success")
          Return True

        Catch ex As System.Exception
          ___BRDebug.ReportError("getting a database connection to write the Notification Subscriptions", ex, silentMode)
          _WritingSubscriptionsInProgress = False
          ___BRDebug.ExitMethod("failed")
          Return False

        End Try

      End Using

    End Function

    ''' <summary>
    ''' Upserts one subscription with an insert-or-update batch on SubscriptionReference and writes
    ''' any new identity back onto the object. Returns False when the batch returns 0 or throws.
    ''' </summary>
    Private Async Function WriteSubscriptionInternalAsync(ByVal cn As SqlClient.SqlConnection, ByVal subscription As Subscription, ByVal silentMode As Boolean) As Task(Of Boolean)

      Dim bAdded As Subscription
      bAdded = subscription

      Dim el As New XElement("sql")
      el.Add("
IF NOT EXISTS(SELECT TOP 1 1 FROM [NotificationSubscriptions] 
WHERE SubscriptionReference=@SubscriptionReference)
  BEGIN 
    INSERT INTO [dbo].[NotificationSubscriptions]
	    ([ChannelReference],[NotificationClass],[NotificationType],[NotificationReference],[IsEnabled],[Recipients],[Settings])
    VALUES                                     
	    (@ChannelReference, @NotificationClass, @NotificationType, @NotificationReference, @IsEnabled, @Recipients, @Settings)
    
    SELECT CAST(SCOPE_IDENTITY() AS int)
  END
ELSE
  BEGIN
    UPDATE [dbo].[NotificationSubscriptions]
       SET [ChannelReference] = @ChannelReference,[NotificationClass]=@NotificationClass,[NotificationType] = @NotificationType,[NotificationReference] = @NotificationReference,[IsEnabled] = @IsEnabled,[Recipients] = @Recipients,[Settings]=@Settings
    WHERE SubscriptionReference=@SubscriptionReference 
    SELECT @SubscriptionReference
  END
")
      ___BRDebug.Append($"Trying to update Notification Subscription '{bAdded.ToString}'")
      Using cmd As New SqlClient.SqlCommand(el.Value, cn) 'updated for parameters
        'work out the params
        cmd.Parameters.Add("@SubscriptionReference", SqlDbType.Int).Value = bAdded.SubscriptionReference
        ' A subscription without a channel is saved with a NULL ChannelReference.
        cmd.Parameters.Add("@ChannelReference", SqlDbType.Int).Value = If(bAdded.ChannelReference.HasValue, bAdded.ChannelReference.Value, DBNull.Value)
        cmd.Parameters.Add("@NotificationClass", SqlDbType.Int).Value = bAdded.NotificationClass
        ' A blank or whitespace reference is saved as NULL, which ReadEnabledRecipientsAsync
        ' treats as a general subscription matching every reference in its class.
        cmd.Parameters.Add("@NotificationReference", SqlDbType.NVarChar).Value = If(String.IsNullOrWhiteSpace(bAdded.NotificationReference), DBNull.Value, bAdded.NotificationReference)
        cmd.Parameters.Add("@NotificationType", SqlDbType.Int).Value = bAdded.NotificationType
        cmd.Parameters.Add("@IsEnabled", SqlDbType.Bit).Value = bAdded.IsEnabled
        ' Recipients are always serialised to a JSON array, the form that both readers deserialise
        ' into List(Of String).
        cmd.Parameters.Add("@Recipients", SqlDbType.NVarChar).Value = JsonConvert.SerializeObject(bAdded.Recipients)
        cmd.Parameters.Add("@Settings", SqlDbType.NVarChar).Value = If(bAdded.SettingsBase IsNot Nothing, JsonConvert.SerializeObject(bAdded.SettingsBase), DBNull.Value)

        'go
        Try
          Dim result As Integer = Await DatabaseFn.ExecuteScalarRetryAsync(cmd, 5, 10)
          ' As with channels, 0 means neither branch produced a reference. Otherwise the returned
          ' value is the new identity after an insert, or the existing reference after an update.
          If result = 0 Then
            'error
            ___BRDebug.Append($"failed to update/insert Subscription somehow")
            'log it
            ___BRDebug.ReportError($"adding the new Notification Subscription {bAdded.NotificationType} to the database", Nothing, silentMode)
            Return False
          Else
            'update the unique id
            If bAdded.SubscriptionReference <> result Then bAdded.SubscriptionReference = result
            'ok, all ok

            Return True

          End If

        Catch ex As Exception
          ___BRDebug.ReportError($"adding the new Notification Subscription {bAdded.NotificationType} to the database", ex, silentMode)
          Return False
        End Try

      End Using

    End Function

    ''' <summary>
    ''' Removes every subscription for one class and reference. A blank reference is refused, so
    ''' rows saved with a NULL reference are never touched here. It runs outside any
    ''' TransactionScope, and it returns True even when no rows matched, because the delete count is
    ''' not checked.
    ''' </summary>
    Public Async Function DeleteSubscriptionsAsync(ByVal notificationClass As NotificationClassEnum, ByVal notificationReference As String, ByVal silentMode As Boolean) As Task(Of Boolean)
      ___BRDebug.EnterMethod()

      If String.IsNullOrWhiteSpace(notificationReference) Then
        ___BRDebug.ExitMethod("No notificationReference supplied")
        Return False
      End If

      Try
        Using cn As SqlClient.SqlConnection = Await Me.MyriadDatabase.GetNewDbConnectionAsync(False)
          Try
            Dim strSQL As String = "DELETE FROM [NotificationSubscriptions] WHERE NotificationClass=@NotificationClass"
            strSQL &= " AND NotificationReference=@NotificationReference"

            Dim cmd As New SqlClient.SqlCommand(strSQL, cn)
            cmd.Parameters.AddWithValue("@NotificationReference", notificationReference)
            cmd.Parameters.Add("@NotificationClass", SqlDbType.Int).Value = notificationClass
            ' The number of deleted rows is not used for the result.
            Dim countDeleted As Integer = Await DatabaseFn.ExecuteNonQueryRetryAsync(cmd, 5, 250)

          Catch ex As Exception
            ___BRDebug.ReportError("removing the Notification Subscriptions from the database", ex, silentMode)
            _WritingSubscriptionsInProgress = False
            ___BRDebug.ExitMethod("Failed to remove old subscriptions from DB")
            Return False

          End Try
          ___BRDebug.ExitMethod("success")
          Return True

        End Using

      Catch ex As Exception
        ___BRDebug.ReportError("getting a database connection to delete the Notification Subscriptions", ex, silentMode)
        ___BRDebug.ExitMethod("failed")
        Return False
      End Try

    End Function

#End Region

#End Region

  End Class
End Namespace
