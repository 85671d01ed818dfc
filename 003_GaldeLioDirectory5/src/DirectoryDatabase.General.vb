' Handles the directory database's login flow, settings loading, connection-location dialog, new
' contact defaults, category tree loading, event metrics and default-database opening. A login
' runs through several steps in order: CheckContactCanLogin, a cancellable ContactRequestLogin
' event, setting CurrentUser (which raises PropertyChanged), then an event-log entry and login
' metric, then ContactLogin. ReadSettings opens a connection and hands it to the shared
' ReadSettingsFromConnection, which fills DirectorySettings. TrackLogin and GetOTPLabel later read
' those settings. OpenDefaultDatabaseAsync first probes for a connection, and the result decides
' whether the database may be auto-created.
Imports System.Threading
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics
Imports System.Data.SqlClient
Imports System.Security
Imports System.ComponentModel

Partial Public Class DirectoryDatabase
    Implements INotifyPropertyChanged

#Region "Events"

#End Region

    ''' <summary>
    ''' Adds authentication details to props and sends a "Login" metric, doing nothing for a null
    ''' contact. Only the first matching flag is reported, checked in the order SystemAccount,
    ''' DayCode, AD, LDAP, Password. For example, flags AD and Password together give "AD". If no
    ''' flag matches, no AuthenticationSource key is written. The caller's dictionary is changed in
    ''' place.
    ''' </summary>
    Private Sub TrackLogin(theContact As Contact, props As Dictionary(Of String, String))

        If theContact IsNot Nothing Then
            ' A null props is replaced so callers may pass Nothing.
            If props Is Nothing Then
                props = New Dictionary(Of String, String)
            End If

            With theContact
                If (.AuthenticatedViaMethods And Contact.AuthenticatedViaMethodsEnum.SystemAccount) <> 0 Then
                    props("AuthenticationSource") = "SystemAccount"
                ElseIf (.AuthenticatedViaMethods And Contact.AuthenticatedViaMethodsEnum.DayCode) <> 0 Then
                    props("AuthenticationSource") = "DayCode"
                ElseIf (.AuthenticatedViaMethods And Contact.AuthenticatedViaMethodsEnum.AD) <> 0 Then
                    props("AuthenticationSource") = "AD"
                ElseIf (.AuthenticatedViaMethods And Contact.AuthenticatedViaMethodsEnum.LDAP) <> 0 Then
                    props("AuthenticationSource") = "LDAP"
                ElseIf (.AuthenticatedViaMethods And Contact.AuthenticatedViaMethodsEnum.Password) <> 0 Then
                    props("AuthenticationSource") = "Password"
                End If
                ' CStr of the Boolean gives "True" or "False". When MFA is off, the value is
                ' "Disabled" even if the OTP flag is set.
                If DirectorySettings.IsMFAEnabled Then
                    props("ValidatedByOTP") = CStr((.AuthenticatedViaMethods And Contact.AuthenticatedViaMethodsEnum.OTP) <> 0)
                Else
                    props("ValidatedByOTP") = "Disabled"
                End If
            End With
            MetricsWatcher.TrackEvent("Login", props, Nothing)

        End If

    End Sub

    ''' <summary>
    ''' Returns False only for a null contact. Every other failure is thrown, either rethrown from
    ''' CheckContactCanLogin or as a SecurityException when a handler vetoes the login.
    ''' </summary>
    Public Function LoginContact(ByVal theContact As Contact, ByVal silentMode As Boolean) As Boolean

        DebugFn.EnterMethod(DebugMode.Normal)

        If theContact Is Nothing Then
            DebugFn.ExitMethod(DebugMode.Normal, "No contact Object supplied")
            Return False
        End If

        DebugFn.Append(DebugMode.Normal, String.Format("contact Name/Login '{0}/{1}'", theContact.Name, theContact.LoginName))

        Try
            CheckContactCanLogin(theContact, True)
        Catch ex As Exception
            DebugFn.AppendException(DebugMode.Normal, ex)
            DebugFn.ExitMethod(DebugMode.Normal, "failed CheckContactCanLogin")
            ' Bare Throw keeps the original exception and stack after it has been logged.
            Throw
        End Try

        Dim theLoginArgs As New DirectoryOperationEventArgs(theContact)

        ' Handlers can set Cancel on the args to refuse the login before any state changes.
        RaiseEvent ContactRequestLogin(Me, theLoginArgs)

        If theLoginArgs.Cancel Then
            DebugFn.ExitMethod(DebugMode.Normal, "app refused the login attempt.")
            Throw New SecurityException(String.Format("{0} refused the login attempt.", ProductInfo.ProductName))
        End If

        ' Goes through the property so PropertyChanged fires only when the user actually changes.
        CurrentUser = theContact

        'System Account logins do not appear in the event log
        If _CurrentUser.GUID.Equals(Guid.Parse(GALDELIO_DIRECTORY_CONTACT_GUID)) = False Then
            ' Runs only for contacts whose GUID differs from the directory system contact. Those
            ' contacts get both the audit entry and the TrackLogin metric.
            Dim logEvent = New EventItem(DirectoryEventTypeEnum.CONTACT, DirectoryEventSubTypeEnum.CONTACT_LOGIN)
            logEvent.ContactReference = _CurrentUser.Reference
            logEvent.Notes = String.Format("Login - {0}", _ProductInfo.ProductName)
            logEvent.Status = EventItem.DirectoryEventStatusEnum.Success
            logEvent.IsSystemEvent = False
            AddEventAsync(logEvent)

            Dim props = New Dictionary(Of String, String)
            props("LoginMethod") = "LoginContactMethod"
            TrackLogin(theContact, props)
        End If

        ' Raised for every successful login, including the system contact, after CurrentUser is
        ' set.
        RaiseEvent ContactLogin(Me, EventArgs.Empty)

        DebugFn.ExitMethod(DebugMode.Normal, "Success")
        Return True

    End Function

    ''' <summary>
    ''' Errors are logged and swallowed, so callers never see a failure. Settings assigned before
    ''' the error keep their new values, and the rest keep their old ones.
    ''' </summary>
    Public Sub ReadSettings(Optional silentMode As Boolean = False)

        DebugFn.EnterMethod(DebugMode.Normal)

        Try

            Using sqlConnection As SqlConnection = SqlConnectionSettings.GetDatabaseConnection(DatabaseName, silentMode)
                ReadSettingsFromConnection(DirectorySettings, sqlConnection)
            End Using

        Catch ex As Exception
            DebugFn.Append(DebugMode.Normal, String.Format("Failed to read settings : {0}", ex.Message))
        Finally
            DebugFn.ExitMethod(DebugMode.Normal)
        End Try

    End Sub

    ''' <summary>
    ''' Shared so it can fill any settings object from any open connection. The third argument of
    ''' each read is the fallback value, for example AutoCreateUsers defaults to True and LDAPPort
    ''' to 389, the standard LDAP port.
    ''' </summary>
    Friend Shared Sub ReadSettingsFromConnection(settings As DirectorySettings, conn As SqlConnection)
        settings.CompanyName = ReadSettingFromDatabase(conn, "General.CompanyName", "", False)
        settings.AutomaticallyAddUsers = ReadSettingFromDatabase(Of Boolean)(conn, "Contacts.AutoCreateUsers", True, False)
        settings.AllowLoginViaEmailAddress = ReadSettingFromDatabase(Of Boolean)(conn, "Contacts.AllowLoginViaEmailAddress", False, False)
        settings.AllowBlankPasswords = ReadSettingFromDatabase(Of Boolean)(conn, "Contacts.AllowBlankPasswords", True, False)
        settings.IsMFAEnabled = ReadSettingFromDatabase(Of Boolean)(conn, "Contacts.IsMFAEnabled", False, False)
        settings.IsMFAEnabledLocalAuth = ReadSettingFromDatabase(Of Boolean)(conn, "Contacts.IsMFAEnabledLocalAuth", False, False)
        settings.IsMFAEnabledRemoteAuth = ReadSettingFromDatabase(Of Boolean)(conn, "Contacts.IsMFAEnabledRemoteAuth", False, False)
        settings.IsLDAPEnabled = ReadSettingFromDatabase(Of Boolean)(conn, "Contacts.IsLDAPEnabled", False, False)
        settings.LDAPRoot = ReadSettingFromDatabase(conn, "Contacts.LDAPRoot", "", False)
        settings.LDAPHost = ReadSettingFromDatabase(conn, "Contacts.LDAPHost", "", False)
        settings.LDAPPort = ReadSettingFromDatabase(Of Integer)(conn, "Contacts.LDAPPort", 389, False)

    End Sub

    Public Function ShowLocation(parentElement As FrameworkElement) As Boolean
        ' Uses this instance's own settings object, so accepted changes are written straight into
        ' it.
        Return ShowLocation(parentElement, _SqlConnectionSettings)
    End Function

    Public Function ShowLocation(parentElement As FrameworkElement, sqlSettings As SqlConnectionSettings) As Boolean

        DebugFn.EnterMethod(DebugMode.Normal, "Showing database location settings")

        Dim locationWindow As New DirectoryLocationWindow

        ' The dialog edits a copy built from the connection string, so cancelling leaves
        ' sqlSettings untouched.
        Dim locationSettings As New SqlConnectionSettings(sqlSettings.ConnectionString)

        Dim VM As New DirectoryLocationViewModel(locationSettings)

        locationWindow.ViewModel = VM

        If parentElement Is Nothing Then
            locationWindow.WindowStartupLocation = WindowStartupLocation.CenterScreen
        Else
            ' With no parent the window is centred on the screen, otherwise over the given
            ' element.
            CenterOverElement(locationWindow, parentElement)
        End If

        ' ShowDialog returns a nullable Boolean. Only an accepted dialog copies the edited
        ' connection string back and validates it.
        If locationWindow.ShowDialog.Value Then
            sqlSettings.ConnectionString = VM.SqlConnectionSettings.ConnectionString
            sqlSettings.ValidateConnectionString()
            DebugFn.ExitMethod(DebugMode.Normal, "New settings applied")
            Return True
        Else
            DebugFn.ExitMethod(DebugMode.Normal, "User cancelled settings window")
            Return False
        End If
    End Function

    ''' <summary>
    ''' Builds an unsaved contact with login disabled and auto-login allowed. A system account also
    ''' gets the fixed key name and a blank login name.
    ''' </summary>
    Public Function CreateNewContact(ByVal systemAccount As Boolean) As Contact

        DebugFn.EnterMethod(DebugMode.Normal, String.Format("System Account:{0}", systemAccount))

        Dim theContact As Contact = New Contact()

        With theContact
            .IsSoftwareAccount = False
            .LoginAllowAutoLogin = True
            .LoginDisabled = True
            If systemAccount Then
                .Name = "System Account"  'Do not translate - this is a DB Key value
                .LoginName = ""
            End If
            .IsSystemAccount = systemAccount
            .LoginMustChangePassword = False
            ' Cleared after the other assignments so the new object starts out as not edited.
            .IsEdited = False
        End With

        DebugFn.ExitMethod(DebugMode.Normal)

        Return theContact

    End Function

#Region "Contact Category Related Functions"

    ''' <summary>
    ''' Returns the category's reference followed by all descendants depth first. For example, A
    ''' with children B and C, where B has child D, gives A, B, D, C. Nothing gives an empty list.
    ''' </summary>
    Private Function GetChildCategoriesReferenceList(ByRef category As Category) As List(Of String)

        Dim aList As New List(Of String)

        If category IsNot Nothing Then

            aList.Add(category.Reference)

            For Each cat In category.Categories
                aList.AddRange(GetChildCategoriesReferenceList(cat))
            Next

        End If

        Return aList

    End Function

    ''' <summary>
    ''' Loads the children of theCategory whose ParentReference matches, then recurses into each
    ''' one, so the whole subtree is filled. Each child's IndentLevel is its parent's plus one. Any
    ''' error is silently ignored, which can leave the tree partly loaded.
    ''' </summary>
    Private Sub ReadCategoryFromDatabase(ByRef theCategory As Category, ByVal indentLevel As Integer, ByVal silentMode As Boolean)

        Dim newCategory As Category

        Try
            Using sqlConnection As SqlConnection = SqlConnectionSettings.GetDatabaseConnection(DatabaseName, silentMode)

                Using command As New SqlClient.SqlCommand("SELECT * FROM [ContactCategories] WHERE [ParentReference] = @Ref ORDER BY [Description]", sqlConnection) ' we must return the categories in alphabetical order.

                    command.Parameters.AddWithValue("@Ref", theCategory.Reference)

                    Using reader As SqlClient.SqlDataReader = command.ExecuteReader

                        While reader.Read
                            ' Appending "" turns a DBNull description into an empty string.
                            newCategory = New Category With {.Reference = reader("Reference"),
                                                             .SortKey = reader("SortKey"),
                                                             .IndentLevel = indentLevel + 1,
                                                             .Description = reader("Description") & ""}
                            theCategory.Categories.Add(newCategory)
                        End While
                    End Using
                End Using
            End Using

            'Set the next level of sub category objects
            For Each tCategory In theCategory.Categories
                ' Recursion happens after the connection is disposed, so the levels do not hold
                ' their connections open at the same time.
                ReadCategoryFromDatabase(tCategory, tCategory.IndentLevel, silentMode)
            Next

        Catch ex As Exception

        End Try

    End Sub

#End Region

#Region "Profiles"

    ''' <summary>
    ''' Sends one metric per event type without sharedProps, then the total with sharedProps. When
    ''' clearing, Interlocked.Exchange reads and zeroes the total in one atomic step, and the
    ''' per-type counts are cleared after sending.
    ''' </summary>
    Public Sub SendMetrics(clearCounters As Boolean, sharedProps As Dictionary(Of String, String))

        For Each item In _EventItemsAddedByTypeCount
            MetricsWatcher.TrackMetric($"EventItemsAddedCount.{item.Key.ToString}", item.Value, Nothing)
        Next
        MetricsWatcher.TrackMetric("EventItemsAddedCount", If(clearCounters, Interlocked.Exchange(_EventItemsAddedCount, 0), _EventItemsAddedCount), sharedProps)
        If clearCounters Then
            _EventItemsAddedByTypeCount.Clear()
        End If

    End Sub

#End Region

    Public Property CurrentUser As Contact
        Get
            Return _CurrentUser
        End Get
        Set(value As Contact)
            ' When no user is set yet, the value is always assigned and notified, even if it is
            ' Nothing.
            If _CurrentUser Is Nothing OrElse _CurrentUser.Equals(value) = False Then
                _CurrentUser = value
                NotifyPropertyChanged("CurrentUser")
            End If
        End Set
    End Property

    Public ReadOnly Property ProfileName As String
        Get
            Return _ProfileName
        End Get
    End Property

    Public Property SqlConnectionSettings As SqlConnectionSettings
        Get
            Return _SqlConnectionSettings
        End Get
        Set(value As SqlConnectionSettings)
            ' Same change check as CurrentUser: notifies only on a real change or when no settings
            ' were set before.
            If _SqlConnectionSettings Is Nothing OrElse _SqlConnectionSettings.Equals(value) = False Then
                _SqlConnectionSettings = value
                NotifyPropertyChanged("SqlConnectionSettings")
            End If
        End Set
    End Property

    Public ReadOnly Property ProductInfo As ProductInfo
        Get
            Return _ProductInfo
        End Get
    End Property

    ''' <summary>
    ''' Each tuple is a (module, permission) pair of enum values stored as Integer.
    ''' </summary>
    Friend Function GetAlwaysWrittenPersonalPermissions() As List(Of Tuple(Of Integer, Integer))

        'Returns a list of permission keys that the basic user has write access to by default
        Return New List(Of Tuple(Of Integer, Integer)) From {
            New Tuple(Of Integer, Integer)(ModuleEnum.DIRECTORY, DirectoryPermissionEnum.DIRECTORY_FNKEY),
            New Tuple(Of Integer, Integer)(ModuleEnum.DIRECTORY, DirectoryPermissionEnum.DIRECTORY_SPEEDDIALS),
            New Tuple(Of Integer, Integer)(ModuleEnum.DIRECTORY, DirectoryPermissionEnum.DIRECTORY_SHORTCODE),
            New Tuple(Of Integer, Integer)(ModuleEnum.EVENTS, EventsPermissionEnum.EVENTS_RECEPT_INCOMING_CALL),
            New Tuple(Of Integer, Integer)(ModuleEnum.EVENTS, EventsPermissionEnum.EVENTS_RECEPT_OUTGOING_CALL)
        }
    End Function

    Public Function GetOTPIssuer() As String
        Return "Myriad Login"
    End Function

    ''' <summary>
    ''' Non-empty userName with a company gives "&lt;sanitised userName&gt; - &lt;CompanyName&gt;",
    ''' for example "user1 - Company". Without a company the userName is returned unsanitised. With
    ''' no userName the company name is returned, or Nothing if DirectorySettings is Nothing.
    ''' </summary>
    Public Function GetOTPLabel(userName As String) As String

        'OTP Secret Follows this format in the authenticator apps
        'Label:account :andLabel:issuer

        'issuer should be your company, userName here would be the User Account Name
        If userName > "" Then
            ' The > "" test is False for both Nothing and empty, so it acts as a non-empty check.
            If DirectorySettings?.CompanyName > "" Then
                Return String.Format("{0} - {1}", ModGeneral.SanitiseString(userName), DirectorySettings.CompanyName)
            Else
                Return userName
            End If
        Else
            Return DirectorySettings?.CompanyName
        End If

    End Function

    ''' <summary>
    ''' A successful probe means the database exists, so its settings are validated and it is opened
    ''' without creating. A failed or Nothing probe allows auto-create, except in silent mode, which
    ''' returns False without trying.
    ''' </summary>
    Public Async Function OpenDefaultDatabaseAsync(silentMode As Boolean) As Task(Of Boolean)

        'reload the new database file if user wants to use one
        DebugFn.EnterMethod(DebugMode.Normal)

        Dim autoCreate As Boolean = True
        Try
            Using SelectDBConnection = Await SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, 4, True)
                If SelectDBConnection IsNot Nothing Then
                    autoCreate = False
                End If
            End Using
        Catch ex As Exception
            DebugFn.Append(DebugMode.Normal, $"Failed to open db connection : {ex.Message}")
        End Try

        Try

            If autoCreate Then
                ' This early return still passes through the Finally, so ExitMethod is logged on
                ' every path.
                If silentMode Then Return False
            Else
                Await ValidateSqlServerSettingsAsync(SqlConnectionSettings, silentMode)
            End If

            Return Await OpenDatabaseAsync(DatabaseName, If(autoCreate, AutoCreateEnum.AutoCreate, AutoCreateEnum.DoNotCreate), silentMode)

        Catch ex As Exception
            ' Errors from validating or opening are logged and rethrown, unlike probe errors,
            ' which only decide autoCreate.
            DebugFn.AppendException(DebugFn.DebugMode, ex)
            Throw
        Finally
            DebugFn.ExitMethod(DebugMode.Normal)
        End Try

    End Function

End Class
