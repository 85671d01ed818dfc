''' <summary>
''' Keeps a SQL Server query notification alive for one command and raises NotificationTriggered
''' when the server reports a data or schema change. A setup call stores the command text and
''' parameters, and a start path registers a SqlDependency by running the command once. When the
''' notification fires, DependencyOnChangeHandler either re-registers (after a timeout or isolation
''' notice) or raises the event and leaves the subscription cleared. Failed starts are counted in
''' _StartFailCreationCount so that errors stay silent until ten failures, and some failures
''' schedule a retry through the single-shot _DelayStartTimer. StopNotification detaches the handler
''' and stops that timer.
''' </summary>
Public Class SqlNotification
    ''' <summary>
    ''' Private so that every instance is built with an area description and a connection string.
    ''' </summary>
    Private Sub New()
    End Sub
    ''' <summary>
    ''' SilentMode stays False and TimeoutOverrideSeconds stays Nothing, so error reports may be
    ''' shown and the timeout comes from the registry.
    ''' </summary>
    Public Sub New(ByVal productAreaDescription As String, ByVal connString As String)
        ___BRDebug.EnterMethod2(DebugMode.Normal, $"area:'{productAreaDescription}', connString:'{connString}")
        Me._ProductAreaDescription = productAreaDescription
        Me._ConnectionString = connString
        ___BRDebug.ExitMethod2(DebugMode.Normal, "")
    End Sub

    ''' <summary>
    ''' Same as the two-argument form, but it also sets whether errors reported while starting the
    ''' notification are shown or only logged.
    ''' </summary>
    Public Sub New(ByVal productAreaDescription As String, ByVal connString As String, ByVal silentMode As Boolean)
        ___BRDebug.EnterMethod2(DebugMode.Normal, $"area:'{productAreaDescription}', connString:'{connString}, silentMode:{silentMode}")
        Me._ProductAreaDescription = productAreaDescription
        Me._ConnectionString = connString
        Me.SilentMode = silentMode
        ___BRDebug.ExitMethod2(DebugMode.Normal, "")
    End Sub

    ''' <summary>
    ''' A non-null timeout here replaces the registry lookup that each start would otherwise make.
    ''' </summary>
    Public Sub New(ByVal productAreaDescription As String, ByVal connString As String, ByVal timeoutSeconds As Integer, ByVal silentMode As Boolean)
        ___BRDebug.EnterMethod2(DebugMode.Normal, $"area:'{productAreaDescription}', connString:'{connString}, timeoutSecs:{timeoutSeconds}, silentMode:{silentMode}")
        Me._ProductAreaDescription = productAreaDescription
        Me._ConnectionString = connString
        Me.TimeoutOverrideSeconds = timeoutSeconds
        Me.SilentMode = silentMode
        ___BRDebug.ExitMethod2(DebugMode.Normal, "")
    End Sub


    ''' <summary>
    ''' Used only as text in debug and error messages, so the code can tell one area's notification
    ''' from another's.
    ''' </summary>
    Private ReadOnly _ProductAreaDescription As String = ""
    Private ReadOnly _ConnectionString As String = ""
    ''' <summary>
    ''' Set after the first successful registration. After that, errors raised while opening the
    ''' connection are reported silently.
    ''' </summary>
    Private _HasStartedAtLeastOnce As Boolean = False
    Private _SilentMode As Boolean
    ''' <summary>
    ''' Nothing means each start reads the timeout from the registry. A value, for example 30, is
    ''' passed straight to the SqlDependency as its timeout in seconds.
    ''' </summary>
    Private _TimeoutOverrideSeconds As Integer?
    ''' <summary>
    ''' The only dependency whose OnChange this instance acts on. Setting it to Nothing makes any
    ''' later callback from an older dependency be ignored.
    ''' </summary>
    Private _DependencyObject As SqlClient.SqlDependency = Nothing
    Public Property SilentMode As Boolean
        Get
            Return Me._SilentMode
        End Get
        Set
            Me._SilentMode = Value
        End Set
    End Property
    Public Property TimeoutOverrideSeconds As Integer?
        Get
            Return Me._TimeoutOverrideSeconds
        End Get
        Set
            Me._TimeoutOverrideSeconds = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns an already opened connection. The caller owns it and disposes it through a Using
    ''' block.
    ''' </summary>
    Private Function GetNewDbConnection() As SqlClient.SqlConnection
        Dim db As New SqlClient.SqlConnection(Me._ConnectionString)
        Try
            db.Open()
            Return db
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' A SqlDependency fires at most once, so each notification ends the current subscription, and
    ''' this handler decides whether a new one is registered.
    ''' </summary>
    Private Sub DependencyOnChangeHandler(ByVal sender As Object, ByVal e As SqlClient.SqlNotificationEventArgs)
        Dim dependency = DirectCast(sender, SqlClient.SqlDependency)
        ' Detached first so that this dependency object no longer holds a reference back to this
        ' instance once it has fired.
        RemoveHandler dependency.OnChange, AddressOf Me.DependencyOnChangeHandler

        ' Drops callbacks from a dependency that was replaced by a newer start or cleared by
        ' StopNotification, so a stale notification cannot raise the event or re-register.
        If Me._DependencyObject Is Nothing OrElse Not dependency.Id.Equals(Me._DependencyObject.Id) Then
            Return
        End If

        ' Cleared before any branch runs, so SetupNotification's same-notification check no longer
        ' blocks a new setup with the same command.
        Me._DependencyObject = Nothing

        ' Timeout means no change happened within the timeout period, so the subscription is
        ' renewed at once to keep watching without gaps.
        If e.Source = SqlClient.SqlNotificationSource.Timeout Then
            Me.StartNotificationInternal(StartNotificationReasonEnum.Timeout)
            Return
        End If

        ' Notifications that carry no changes end here without re-registering. The watch then
        ' stays inactive until a start or setup method is called again.
        If dependency.HasChanges = False Then
            Return
        End If
        Select Case e.Info
            ' An isolation notice is treated like a timeout and the subscription is renewed,
            ' without raising the event.
            Case SqlClient.SqlNotificationInfo.Isolation
                ___BRDebug.Append($"Calling StartNotificationInternal for '{Me._ProductAreaDescription}' due to Isolation error ", DebugMode.Maximum, DebugIndent.None)
                Me.StartNotificationInternal(StartNotificationReasonEnum.Timeout)
            ' Data or schema changes raise the event. No new subscription is made on this branch,
            ' so a listener that wants further notices must start one, for example through
            ' SetupNotification or StartNotificationAsync.
            Case SqlClient.SqlNotificationInfo.Truncate, SqlClient.SqlNotificationInfo.Insert, SqlClient.SqlNotificationInfo.Update, SqlClient.SqlNotificationInfo.Delete, SqlClient.SqlNotificationInfo.Drop, SqlClient.SqlNotificationInfo.Alter
                Try
                    ___BRDebug.Append($"Raising NotificationTriggered for '{Me._ProductAreaDescription}' due to {e.Info}, source {e.Source} ", DebugMode.Maximum, DebugIndent.None)
                    ' Exceptions thrown by event handlers are caught and discarded, so a faulty
                    ' listener cannot break the notification callback.
                    RaiseEvent NotificationTriggered(Me, e)
                Catch ex As Exception
                End Try
            ' Any other info value, for example Invalid or Error, ends the watch without raising
            ' the event or re-registering.
            Case Else
                Return
        End Select

    End Sub

    '*====================================================================================================*
    'NotificationTriggered
    '*====================================================================================================*
    Public Event NotificationTriggered(ByVal sender As SqlNotification, ByVal e As SqlClient.SqlNotificationEventArgs)
    '#############################################################################################################################################################################################################################################
    Const MAX_STARTFAILCOUNT As Integer = 10
    ''' <summary>
    ''' Consecutive failed starts. A successful synchronous start resets it to zero, and so does an
    ''' error report made non-silent once the count reaches MAX_STARTFAILCOUNT.
    ''' </summary>
    Dim _StartFailCreationCount As Integer = 0
    Private _SqlCommandString As String
    ''' <summary>
    ''' Parameters added to the command on every start, in list order. Nothing or an empty list
    ''' means the command runs without parameters.
    ''' </summary>
    Private _SqlParameters As List(Of NotificationParameter)
    ''' <summary>
    ''' Holds one name and value pair. It is used both to build the command and to decide whether a
    ''' new setup repeats the current one.
    ''' </summary>
    Public Class NotificationParameter
        Public ParameterName As String
        Public Value As Object

        Public Sub New()
        End Sub

        Public Sub New(ByVal parameterName As String, ByVal value As Object)
            Me.ParameterName = parameterName
            Me.Value = value
        End Sub

        Public Function IsSame(ByVal paramValue As NotificationParameter) As Boolean
            If paramValue?.ParameterName Is Nothing Then
                Return False
            End If

            With paramValue
                If Not (.ParameterName).Equals(Me.ParameterName, StringComparison.InvariantCultureIgnoreCase) Then
                    Return False
                End If


                ' Both values being Nothing counts as a match.
                If .Value Is Nothing AndAlso Me.Value Is Nothing Then
                    Return True
                End If
                ' DBNull in the argument matches Nothing in this instance. Only that order is
                ' handled here, so Nothing in the argument with DBNull in this instance falls
                ' through to False.
                If .Value Is DBNull.Value AndAlso Me.Value Is Nothing Then
                    Return True
                End If
                ' Uses the argument's Equals, so a boxed Integer 5 does not match a Long 5.
                If .Value IsNot Nothing AndAlso .Value.Equals(Me.Value) Then
                    Return True
                End If
                Return False
            End With
        End Function
    End Class
    ''' <summary>
    ''' Bundles a command string with its parameter list so that both setup forms share a single
    ''' path.
    ''' </summary>
    Public Class NotificationParams
        Public CommandString As String
        Public Params As List(Of NotificationParameter)
        Public Sub New()

        End Sub
        Public Sub New(ByVal cmdString As String, ByVal newParams As List(Of NotificationParameter))
            Me.CommandString = cmdString
            Me.Params = newParams
        End Sub
    End Class

    ''' <summary>
    ''' Wraps the arguments in a NotificationParams and passes on the startImmediately flag
    ''' unchanged.
    ''' </summary>
    Public Function SetupNotification(ByVal sqlCommandString As String, ByVal sqlCommandParams As List(Of SqlNotification.NotificationParameter), ByVal startImmediately As Boolean) As Boolean
        Return Me.SetupNotification(New NotificationParams(sqlCommandString, sqlCommandParams), startImmediately)
    End Function
    ''' <summary>
    ''' Returns False for missing input and when an active subscription already uses the same
    ''' command and parameters. Otherwise it stores them, and either starts at once and returns that
    ''' result, or returns True without starting.
    ''' </summary>
    Public Function SetupNotification(ByVal params As NotificationParams, ByVal startImmediately As Boolean) As Boolean
        ' Stops a pending retry so that it cannot fire while the command is being replaced.
        ' Nothing restarts it on the paths below.
        If Me._DelayStartTimer IsNot Nothing Then Me._DelayStartTimer.Stop()

        ___BRDebug.EnterMethod2(DebugMode.Normal, $"area:'{Me._ProductAreaDescription}', connString:'{Me._ConnectionString}")
        If params Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No params")
            Return False
        End If
        With params
            ___BRDebug.Append($" cmd:{ .CommandString}, startImmediately:{startImmediately.ToString}", DebugMode.Normal, DebugIndent.None)
            If String.IsNullOrWhiteSpace(.CommandString) Then
                ___BRDebug.ExitMethod2(DebugMode.Normal, "sqlCommandString was empty")
                Return False
            End If
            ' The duplicate check only applies while a dependency is active. After a fire, a
            ' failure or a stop, the same command is accepted again.
            If Me._DependencyObject IsNot Nothing AndAlso Not Me.IsNotificationDifferent(.CommandString, .Params) Then
                ___BRDebug.ExitMethod2(DebugMode.Normal, "Already has same notification")
                Return False
            End If
            ' Stored before starting because StartNotificationInternal, the timer and the OnChange
            ' handler all read these fields rather than taking arguments.
            Me._SqlCommandString = .CommandString
            Me._SqlParameters = .Params

            Dim result As Boolean
            ' With False, the stored command waits until a later start, such as
            ' StartNotificationDelayed or StartNotificationAsync.
            If startImmediately Then
                result = Me.StartNotificationInternal(StartNotificationReasonEnum.InitialSetup)
            Else
                result = True
            End If
            ___BRDebug.ExitMethod2(DebugMode.Normal, $"result:{result.ToString}")
            Return result
        End With
    End Function

    ''' <summary>
    ''' Opens the connection without blocking. ConfigureAwait(False) lets the code after the await
    ''' continue on a thread-pool thread.
    ''' </summary>
    Private Async Function GetNewDbConnectionAsync() As Task(Of SqlClient.SqlConnection)
        Dim db As New SqlClient.SqlConnection(Me._ConnectionString)
        Try
            Await db.OpenAsync().ConfigureAwait(False)

            Return db
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Async Function SetupNotificationAsync(ByVal sqlCommandString As String, ByVal sqlCommandParams As List(Of SqlNotification.NotificationParameter)) As Task(Of Boolean)

        Return Await Me.SetupNotificationAsync(New NotificationParams(sqlCommandString, sqlCommandParams))
    End Function
    ''' <summary>
    ''' Follows the same checks as the synchronous setup, but it always starts at once, through
    ''' StartNotificationAsync.
    ''' </summary>
    Public Async Function SetupNotificationAsync(ByVal params As NotificationParams) As Task(Of Boolean)
        If Me._DelayStartTimer IsNot Nothing Then Me._DelayStartTimer.Stop()

        ___BRDebug.EnterMethod2(DebugMode.Normal, $"area:'{Me._ProductAreaDescription}', connString:'{Me._ConnectionString}")
        If params Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No params")
            Return False
        End If
        With params
            ___BRDebug.Append($" cmd:{ .CommandString}", DebugMode.Normal, DebugIndent.None)
            If String.IsNullOrWhiteSpace(.CommandString) Then
                ___BRDebug.ExitMethod2(DebugMode.Normal, "sqlCommandString was empty")
                Return False
            End If
            If Me._DependencyObject IsNot Nothing Then
                If Not Me.IsNotificationDifferent(.CommandString, .Params) Then
                    ___BRDebug.ExitMethod2(DebugMode.Normal, "Already has same notification")
                    Return False
                End If
            End If
            Me._SqlCommandString = .CommandString
            Me._SqlParameters = .Params

            ' Any result, including a failure that has already scheduled a retry, is passed
            ' straight back to the caller.
            Dim result = Await Me.StartNotificationAsync
            ___BRDebug.ExitMethod2(DebugMode.Normal, $"result:{result.ToString}")
            Return result
        End With
    End Function

    ''' <summary>
    ''' Expects newCmdString to be non-null, which both callers ensure by rejecting blank command
    ''' strings first. The command text is compared case-insensitively.
    ''' </summary>
    Private Function IsNotificationDifferent(ByVal newCmdString As String, ByVal sqlParams As List(Of NotificationParameter)) As Boolean
        If Not newCmdString.Equals(Me._SqlCommandString, StringComparison.InvariantCultureIgnoreCase) Then
            Return True
        End If

        ' Two null lists are treated as identical. A null list and an empty list are not: the null
        ' list makes the next check return True.
        If Me._SqlParameters Is Nothing AndAlso sqlParams Is Nothing Then
            Return False
        End If
        If Me._SqlParameters Is Nothing OrElse sqlParams Is Nothing Then
            Return True
        End If
        ' Different counts are enough to call the lists different. For example, stored [@a]
        ' against new [@a, @b] returns True here.
        If Me._SqlParameters.Count <> sqlParams.Count Then
            Return True
        End If
        For Each sqlParam As NotificationParameter In sqlParams
            ' Looks up by name only, taking the first stored parameter with that name, so order
            ' does not matter and duplicate names are all matched against that first entry.
            Dim foundParam = (From ep In Me._SqlParameters Where ep.ParameterName.Equals(sqlParam.ParameterName, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault
            If foundParam Is Nothing Then Return True
            If Not sqlParam.IsSame(foundParam) Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Passed in by each caller of StartNotificationInternal. The method body does not use it to
    ''' choose a branch.
    ''' </summary>
    Private Enum StartNotificationReasonEnum
        Timeout
        InitialSetup
        DelayStart
    End Enum

    ''' <summary>
    ''' Registers a new SqlDependency by running the stored command. It returns True on success and
    ''' False on every handled failure, and some failures schedule a retry through
    ''' StartNotificationDelayed.
    ''' </summary>
    Private Function StartNotificationInternal(ByVal reason As StartNotificationReasonEnum) As Boolean
        ' VB string equality treats Nothing as equal to an empty string, so this also stops a
        ' start before any setup has stored a command.
        If Me._SqlCommandString = "" Then
            Return False
        End If

        Try
            ' The connection is opened inside a read-committed transaction scope, and the scope is
            ' completed only after the command has run successfully.
            Using transactionScope = DatabaseFn.CreateTransactionScope(Transactions.IsolationLevel.ReadCommitted)

                Using newDbConn = Me.GetNewDbConnection

                    Using cmd As New SqlClient.SqlCommand(Me._SqlCommandString, newDbConn)
                        If Me._SqlParameters IsNot Nothing AndAlso Me._SqlParameters.Count > 0 Then
                            For Each Param As NotificationParameter In Me._SqlParameters
                                cmd.Parameters.AddWithValue(Param.ParameterName, Param.Value)
                            Next
                        End If


                        ' 60 is used only if neither branch below assigns a value. The registry
                        ' read itself passes 60 as the fallback argument.
                        Dim timeOutSeconds As Integer = 60
                        If Me.TimeoutOverrideSeconds IsNot Nothing Then
                            timeOutSeconds = Me.TimeoutOverrideSeconds
                        Else
                            timeOutSeconds = BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE_WOW, "SOFTWARE\GaldeLio\GlobalOverrides\DatabaseConnections", "SQLNotificationTimeoutSeconds", 60)
                        End If

                        Dim dependency As SqlClient.SqlDependency
                        Try
                            ' The dependency must be created on the command before it runs,
                            ' because running that command is what registers the subscription on
                            ' the server.
                            dependency = New SqlClient.SqlDependency(cmd, Nothing, timeOutSeconds)
                        Catch ex As Exception
                            ___BRDebug.ReportError(Nothing, $"creating the request to the SQL Server to be notified of changes to the '{Me._ProductAreaDescription}' ('{cmd.CommandText}')", ex, Me._SilentMode, True)
                            Return False
                        End Try
                        ' Recorded before execution so that the OnChange handler's Id check
                        ' accepts callbacks from this dependency.
                        Me._DependencyObject = dependency
                        ' Attached before the reader runs, so a notification that arrives right
                        ' after registration is not missed.
                        AddHandler dependency.OnChange, AddressOf Me.DependencyOnChangeHandler
                        Try
                            ' The rows are not needed. Opening and disposing the reader is enough
                            ' to register the query notification.
                            Using dr = cmd.ExecuteReader()
                            End Using

                            ' Success clears the failure count, so the next failure starts
                            ' counting from one again.
                            _StartFailCreationCount = 0
                            Me._HasStartedAtLeastOnce = True
                            transactionScope.Complete()

                            Return True

                        Catch ex As SqlClient.SqlException When newDbConn.State <> Data.ConnectionState.Open
                            'THIS IS RAISED FROM KILLING THE SQL SERVER
                            Me._DependencyObject = Nothing
                            ' A closed connection after a SqlException signals that the server
                            ' connection was lost. A retry is scheduled 1250 ms ahead, and the
                            ' error is reported silently whatever SilentMode says.
                            _StartFailCreationCount += 1
                            StartNotificationDelayed()
                            ___BRDebug.ReportError(Nothing, $"executing the request to the SQL Server to be notified of changes to the '{Me._ProductAreaDescription}' ('{cmd.CommandText}')", ex, True, False)
                            Return False
                        Catch ex As SqlClient.SqlException
                            ' Other SQL errors are not retried. Reports stay silent until the
                            ' count reaches MAX_STARTFAILCOUNT. For example, failures one to nine
                            ' are silent, and the tenth uses SilentMode.
                            Me._DependencyObject = Nothing
                            _StartFailCreationCount += 1

                            Dim isSilent = Me._SilentMode
                            If Me._StartFailCreationCount < MAX_STARTFAILCOUNT Then
                                isSilent = True
                            End If
                            ___BRDebug.ReportError(Nothing, $"(at least {Me._StartFailCreationCount} times) executing the request to the SQL Server to be notified of changes to the '{Me._ProductAreaDescription}' ('{cmd.CommandText}')", ex, isSilent, False)
                            ' Once a non-silent report has been made, the count restarts, so the
                            ' next nine failures are silent again.
                            If Not isSilent Then _StartFailCreationCount = 0
                            Return False
                        Catch ex As TimeoutException
                            ' _DependencyObject is not cleared on this branch, and a retry is
                            ' scheduled in 1250 ms.
                            _StartFailCreationCount += 1
                            StartNotificationDelayed()
                            ___BRDebug.ReportError(Nothing, $"executing the request to the SQL Server to be notified of changes to the '{Me._ProductAreaDescription}' ('{cmd.CommandText}')", ex, True, False)
                            Return False
                        Catch ex As Exception
                            ' This branch does not increment the count, so it only becomes
                            ' non-silent if earlier failures have already pushed the count to ten.
                            Dim isSilent = Me._SilentMode
                            If Me._StartFailCreationCount < MAX_STARTFAILCOUNT Then
                                isSilent = True
                            End If
                            ___BRDebug.ReportError(Nothing, $"(at least {Me._StartFailCreationCount} times) executing the request to the SQL Server to be notified of changes to the '{Me._ProductAreaDescription}' ('{cmd.CommandText}')", ex, isSilent, True)
                            If Not isSilent Then _StartFailCreationCount = 0
                            Return False
                        End Try
                    End Using
                End Using
            End Using

        Catch ex As Transactions.TransactionAbortedException
            'ISOLATION LEVEL SNAPSHOT
            Dim isSilent = Me._SilentMode
            ' Uses the same silencing rule as the execution errors: silent while fewer than ten
            ' failures have been counted.
            If Me._StartFailCreationCount < MAX_STARTFAILCOUNT Then
                isSilent = True
            End If
            ___BRDebug.ReportError(Nothing, $"(at least {Me._StartFailCreationCount} times) opening a connection to the database to request a Sql Notification of changes to the '{Me._ProductAreaDescription}' ('{Me._SqlCommandString}')", ex, isSilent, False)
            If Not isSilent Then _StartFailCreationCount = 0
            Return False
        Catch ex As SqlClient.SqlException
            Dim isSilent = Me._SilentMode
            ' Connection errors are always silent after the first successful registration. Before
            ' that, SilentMode decides.
            If Me._HasStartedAtLeastOnce Then isSilent = True
            ___BRDebug.ReportError(Nothing, $"opening a connection to the database to request a Sql Notification of changes to the '{Me._ProductAreaDescription}'", ex, isSilent, True)
            Return False
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, $"opening a connection to the database to request a Sql Notification of changes to the '{Me._ProductAreaDescription}'", ex, Me._SilentMode, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Clears the dependency so that any late OnChange from it is ignored, then discards the retry
    ''' timer. A later StartNotificationDelayed creates a new timer.
    ''' </summary>
    Public Sub StopNotification()
        If Me._DependencyObject IsNot Nothing Then
            Try
                ' Errors raised while detaching are ignored. The Finally block still clears the
                ' field.
                RemoveHandler Me._DependencyObject.OnChange, AddressOf Me.DependencyOnChangeHandler
            Catch
            Finally
                Me._DependencyObject = Nothing
            End Try
        End If
        ' The timer is set to Nothing as well as stopped, so a queued Elapsed event finds no timer
        ' to work with.
        If Me._DelayStartTimer IsNot Nothing Then
            Try
                Me._DelayStartTimer?.Stop()
                Me._DelayStartTimer = Nothing

            Catch
            End Try
        End If

    End Sub
    '================================================================================================================================================================================
    'TIMER IF NOTIFICATION STOPPED/NOT STARTED AND WE SHOULD TRY AGAIN
    '================================================================================================================================================================================
    Private WithEvents _DelayStartTimer As System.Timers.Timer
    ''' <summary>
    ''' Fires once per StartNotificationDelayed call because AutoReset is False. System.Timers.Timer
    ''' raises this event on a thread-pool thread.
    ''' </summary>
    Private Sub _DelayStartTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _DelayStartTimer.Elapsed
        ' Stopped before the start attempt, because a failure inside StartNotificationInternal may
        ' schedule another retry and restart this same timer.
        Me._DelayStartTimer.Stop()
        ___BRDebug.Append($"Calling StartNotification for area:'{Me._ProductAreaDescription}' due to Timer elapse", DebugMode.Maximum, DebugIndent.None)
        Me.StartNotificationInternal(StartNotificationReasonEnum.DelayStart)
    End Sub

    ''' <summary>
    ''' Always returns True. Calling it again before the timer fires restarts the countdown. For
    ''' example, two calls 500 ms apart lead to one start 1250 ms after the second call.
    ''' </summary>
    Public Function StartNotificationDelayed(Optional ByVal delayms As Double = 1250) As Boolean
        If Me._DelayStartTimer Is Nothing Then
            Me._DelayStartTimer = New System.Timers.Timer(delayms)
            ' Single-shot, so a retry happens only when a failure or a caller asks for one again.
            Me._DelayStartTimer.AutoReset = False
        Else
            Me._DelayStartTimer.Stop()
            Me._DelayStartTimer.Interval = delayms
        End If
        Me._DelayStartTimer.Start()
        Return True
    End Function

    ''' <summary>
    ''' Mirrors StartNotificationInternal using asynchronous open and execute. Unlike the
    ''' synchronous path, it never reads or changes _StartFailCreationCount, and its error reports
    ''' are silenced only by SilentMode or _HasStartedAtLeastOnce.
    ''' </summary>
    Public Async Function StartNotificationAsync() As Task(Of Boolean)
        ___BRDebug.EnterMethod2(DebugMode.Maximum, "")
        If Me._SqlCommandString = "" Then
            ___BRDebug.ExitMethod2(DebugMode.Maximum, "No command string")
            Return False
        End If

        Try
            Using transactionScope = DatabaseFn.CreateTransactionScope(Transactions.IsolationLevel.ReadCommitted)

                ' The await is awaited inside the transaction scope. ConfigureAwait(False) lets
                ' the code continue on a thread-pool thread.
                Using newDbConn = Await Me.GetNewDbConnectionAsync.ConfigureAwait(False)

                    Using cmd As New SqlClient.SqlCommand(Me._SqlCommandString, newDbConn)
                        If Me._SqlParameters IsNot Nothing AndAlso Me._SqlParameters.Count > 0 Then
                            For Each Param As NotificationParameter In Me._SqlParameters
                                cmd.Parameters.AddWithValue(Param.ParameterName, Param.Value)
                            Next
                        End If

                        Dim timeOutSeconds As Integer = 60
                        If Me.TimeoutOverrideSeconds IsNot Nothing Then
                            timeOutSeconds = Me.TimeoutOverrideSeconds
                        Else
                            timeOutSeconds = BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE_WOW, "SOFTWARE\GaldeLio\GlobalOverrides\DatabaseConnections", "SQLNotificationTimeoutSeconds", 60)
                        End If

                        Dim dependency As SqlClient.SqlDependency
                        Try
                            dependency = New SqlClient.SqlDependency(cmd, Nothing, timeOutSeconds)
                        Catch ex As Exception
                            ___BRDebug.ReportError($"creating the request to the SQL Server to be notified of changes to the '{Me._ProductAreaDescription}' ('{cmd.CommandText}')", ex, Me._SilentMode)
                            ___BRDebug.ExitMethod2(DebugMode.Maximum, "failed to create SQL Dependency Object")
                            Return False
                        End Try
                        ' Recorded before execution so that the OnChange handler's Id check
                        ' accepts this dependency.
                        Me._DependencyObject = dependency
                        AddHandler dependency.OnChange, AddressOf Me.DependencyOnChangeHandler
                        Try
                            ' Registers the subscription. The returned rows are not read.
                            Using dr = Await cmd.ExecuteReaderAsync().ConfigureAwait(False)
                            End Using

                            ' Success marks the first start, but it does not reset the failure
                            ' counter used by the synchronous path.
                            Me._HasStartedAtLeastOnce = True
                            transactionScope.Complete()

                            ___BRDebug.ExitMethod2(DebugMode.Maximum, "Success")
                            Return True

                        Catch ex As SqlClient.SqlException When newDbConn.State <> Data.ConnectionState.Open
                            'THIS IS RAISED FROM KILLING THE SQL SERVER
                            Me._DependencyObject = Nothing
                            ' A lost server connection schedules the same 1250 ms retry as the
                            ' synchronous path, with a silent report.
                            Me.StartNotificationDelayed()
                            ___BRDebug.ReportError($"executing the request to the SQL Server to be notified of changes to the '{Me._ProductAreaDescription}' ('{cmd.CommandText}')", ex, True)
                            ___BRDebug.ExitMethod2(DebugMode.Maximum, "failed to execute readCommand (SqlException-timeout) - marked to retry")
                            Return False
                        Catch ex As SqlClient.SqlException
                            ' Other SQL errors are not retried, and SilentMode alone decides
                            ' whether they are shown.
                            Me._DependencyObject = Nothing
                            ___BRDebug.ReportError($"executing the request to the SQL Server to be notified of changes to the '{Me._ProductAreaDescription}' ('{cmd.CommandText}')", ex, Me._SilentMode)
                            ___BRDebug.ExitMethod2(DebugMode.Maximum, "failed to execute readCommand (SQLException)")
                            Return False
                        Catch ex As TimeoutException
                            ' The timeout branch keeps _DependencyObject and schedules a retry.
                            Me.StartNotificationDelayed()
                            ___BRDebug.ReportError($"executing the request to the SQL Server to be notified of changes to the '{Me._ProductAreaDescription}' ('{cmd.CommandText}')", ex, True)
                            ___BRDebug.ExitMethod2(DebugMode.Maximum, "failed to execute readCommand (timeoutException) - marked to retry")
                            Return False
                        Catch ex As Exception
                            ___BRDebug.ReportError($"executing the request to the SQL Server to be notified of changes to the '{Me._ProductAreaDescription}' ('{cmd.CommandText}')", ex, Me._SilentMode)
                            ___BRDebug.ExitMethod2(DebugMode.Maximum, "failed to execute readCommand (Exception)")
                            Return False
                        End Try
                    End Using
                End Using
            End Using

        Catch ex As SqlClient.SqlException
            ' Once a registration has succeeded, connection errors are reported silently.
            Dim isSilent = Me._SilentMode
            If Me._HasStartedAtLeastOnce Then isSilent = True
            ___BRDebug.ReportError($"opening a connection to the database to request a Sql Notification of changes to the '{Me._ProductAreaDescription}'", ex, isSilent)
            ___BRDebug.ExitMethod2(DebugMode.Maximum, "Failed to open connection")
            Return False
        Catch ex As Exception
            ___BRDebug.ReportError($"opening a connection to the database to request a Sql Notification of changes to the '{Me._ProductAreaDescription}'", ex, Me._SilentMode)
            ___BRDebug.ExitMethod2(DebugMode.Maximum, "Failed to open connection")
            Return False
        End Try
    End Function


End Class
