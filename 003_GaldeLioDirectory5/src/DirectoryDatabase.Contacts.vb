Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Windows
Imports GaldeLio.Common5

Partial Public Class DirectoryDatabase
    Implements INotifyPropertyChanged

#Region "Read Contacts"

    ''' <summary>
    ''' Runs the command (which has no connection yet) on a new connection and fills theContact,
    ''' with its permissions, from the first row. Returns False when no row is found.
    ''' </summary>
    Private Async Function FillContactFromSqlCommandAsync(command As SqlCommand, theContact As Contact, silentMode As Boolean) As Task(Of Boolean)
        ' EnterMethod2 is paired with ExitMethod2 in the Finally block, so the trace is closed on
        ' every exit: a found row, the early Return False, and a rethrown error.
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")
        Try
            Using connection As SqlConnection = Await SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, silentMode)
                ' Callers such as ReadContactAsync build the command without a connection. This
                ' line attaches the new connection, which is disposed when this Using block ends.
                command.Connection = connection
                Using reader As SqlDataReader = Await command.ExecuteReaderAsync()
                    ' Only the first row is used, so any later rows the query returns are ignored.
                    ' Returning here still disposes the reader and the connection, and the Finally
                    ' block logs the exit.
                    If Not Await reader.ReadAsync() Then Return False
                    With theContact
                        .Reference = reader.SafeItem("Reference", 0)
                        ' The fallback is Guid.Empty as text, so a missing GUID parses back to
                        ' Guid.Empty. Stored text that Guid.Parse cannot read throws, and the
                        ' error is logged and rethrown below.
                        .GUID = Guid.Parse(reader.SafeItem("GUID", Guid.Empty.ToString))
                        .ExternalReference = reader.SafeItem("ExternalReference", "")
                        .Category = reader.SafeItem("Category", 1)
                        .Name = reader.SafeItem("Name", "")
                        .CompanyName = reader.SafeItem("Company", "")
                        .JobTitle = reader.SafeItem("JobTitle", "")
                        .Telephone1 = reader.SafeItem("PhoneNumber1", "")
                        .Telephone2 = reader.SafeItem("PhoneNumber2", "")
                        .Mobile = reader.SafeItem("MobileNumber", "")
                        .Fax = reader.SafeItem("FaxNumber", "")
                        .Email1 = reader.SafeItem("Email1", "")
                        .Email2 = reader.SafeItem("Email2", "")
                        .Email3 = reader.SafeItem("Email3", "")
                        .Address = reader.SafeItem("Address", "")
                        .Notes = reader.SafeItem("Notes", "")
                        .Website1 = reader.SafeItem("Website1", "")
                        .Website2 = reader.SafeItem("Website2", "")
                        .LoginName = reader.SafeItem("LoginName", "")
                        ' AllowLogin is not read from a column; it comes from the login name. A
                        ' NULL, empty or all-blank LoginName such as "  " gives False.
                        .AllowLogin = Not String.IsNullOrWhiteSpace(.LoginName)
                        ' The Password column is copied into PasswordMd5 as stored; no hashing is
                        ' done here.
                        .PasswordMd5 = reader.SafeItem("Password", "")
                        .UseADAccountName = reader.SafeItem("UseADAccountName", False)
                        .ADAccountName = reader.SafeItem("ADAccountName", "")
                        .UseLDAPAuth = reader.SafeItem("UseLDAPAuth", False)
                        .LDAPUsername = reader.SafeItem("LDAPUsername", "")
                        .SecurityGroup = reader.SafeItem("SecurityGroup", 1)
                        .UseSecurityGroupDefaults = reader.SafeItem("UseSecurityGroupDefaults", True)
                        .IsSoftwareAccount = reader.SafeItem("SoftwareAccount", False)
                        .PersonalToContact = reader.SafeItem("PersonalToContact", 0)
                        .EditHistory = reader.SafeItem("EditHistory", "")
                        ' Only whether an OTP key exists is kept on the contact; the key text
                        ' itself is not copied.
                        .HasOTPKey = Not String.IsNullOrWhiteSpace(reader.SafeItem("OTPKey", ""))
                        ' CreateDateUtc is assigned only for a non-NULL Created value, so a NULL
                        ' leaves the value the new Contact already holds.
                        If Not IsDBNull(reader("Created")) Then .CreateDateUtc = reader("Created")
                        .LastModifiedDateUtc = reader.SafeItem("LastModified", Date.MinValue)
                        ' CType(Nothing, Date?) makes both branches of If a Date?, so a NULL
                        ' AccessEndDate gives Nothing, meaning no end date, instead of
                        ' Date.MinValue.
                        .AccessEndUtc = If(IsDBNull(reader("AccessEndDate")), CType(Nothing, Date?), CDate(reader("AccessEndDate")))
                        ' The flags go last: setting them after UseADAccountName keeps the stored
                        ' password flags, and CanChangePassword before MustChangePassword.
                        Dim flags As Contact.LoginFlagsEnum = reader.SafeItem("LoginFlags", 0)
                        ' Each flag is a separate bit test on one stored integer. If only the
                        ' Disabled and MustChangePassword bits are set, those two properties
                        ' become True and the other three False.
                        .LoginDisabled = (flags And Contact.LoginFlagsEnum.Disabled) <> 0
                        .LoginAllowAutoLogin = (flags And Contact.LoginFlagsEnum.AllowAutoLogin) <> 0
                        .LoginDisableMFA = (flags And Contact.LoginFlagsEnum.DisableMFA) <> 0
                        .LoginCanChangePassword = (flags And Contact.LoginFlagsEnum.CanChangePassword) <> 0
                        .LoginMustChangePassword = (flags And Contact.LoginFlagsEnum.MustChangePassword) <> 0
                    End With
                End Using
            End Using
            ' Permissions are read after the reader and connection above are closed, using their
            ' own connections and the Reference just read. Group defaults are merged in when the
            ' contact uses them.
            theContact.PermissionsCollection = Await ReadContactPermissionsAsync(theContact.Reference, silentMode)
            ' IsEdited is cleared only after every property, including the permissions, has been
            ' set, so a freshly read contact starts unedited.
            theContact.IsEdited = False
            Return True
        Catch ex As Exception
            ' A bare Throw keeps the original exception and its stack for callers such as
            ' ReadContactsAsync.
            ___BRDebug.Append($"Failed to read contact : {ex.Message}", DebugMode.Normal, DebugIndent.None)
            Throw
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Normal, "")
        End Try
    End Function

    ''' <summary>Reads the contact with this reference, or Nothing when there is none.</summary>
    Public Async Function ReadContactAsync(reference As Integer, silentMode As Boolean) As Task(Of Contact)
        ' The command has no connection here; FillContactFromSqlCommandAsync supplies one. The
        ' Using block disposes the command whether or not a row is found.
        Using command As New SqlCommand("SELECT * FROM [Contacts] WHERE [Reference] = @Reference")
            command.Parameters.AddWithValue("@Reference", reference)
            Dim result As New Contact
            ' The Contact is created before anyone knows whether a row exists, and it is dropped
            ' when none does. Fill errors reach the caller unchanged.
            If Await FillContactFromSqlCommandAsync(command, result, silentMode) Then Return result
            Return Nothing
        End Using
    End Function

    ''' <summary>
    ''' Gives the last successful login of the contact, or Nothing when it has never logged in.
    ''' </summary>
    Public Async Function ReadContactLastLoginAsync(contactReference As Integer, silentMode As Boolean) As Task(Of EventItem)
        ' The value is held as Object because the check below must catch both Nothing, when no row
        ' matches, and DBNull.
        Dim eventReference As Object
        Using connection As SqlConnection = Await SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, silentMode)
            ' TOP 1 with a descending time order picks the newest match. Only successful
            ' ContactLogin events of the directory area count, so failed login attempts are
            ' ignored.
            Using command As New SqlCommand("SELECT TOP 1 [Reference] FROM [Events] WHERE [ContactReference] = @ContactReference AND [ApplicationAreaId] = @ApplicationAreaId AND [EventId] = @EventId AND [Status] = @Status ORDER BY [EventDateTimeUtc] DESC", connection)
                With command.Parameters
                    .AddWithValue("@ContactReference", contactReference)
                    .AddWithValue("@ApplicationAreaId", DIRECTORY_APPAREA_ID)
                    .AddWithValue("@EventId", CInt(DirectoryDatabaseEventsEnum.ContactLogin))
                    .AddWithValue("@Status", CInt(EventItem.DirectoryEventStatusEnum.Success))
                End With
                eventReference = Await DatabaseFn.ExecuteScalarRetryAsync(command, 5, 250)
            End Using
        End Using
        If eventReference Is Nothing OrElse IsDBNull(eventReference) Then Return Nothing
        ' The full event is fetched with a second read, after the first connection has been
        ' disposed.
        Return Await ReadEventAsync(CInt(eventReference), silentMode)
    End Function

#End Region

#Region "Read Permissions"

    ''' <summary>
    ''' Reads the permissions stored for a Security Group, or Nothing when they cannot be read.
    ''' </summary>
    Public Async Function ReadSecurityGroupPermissionsAsync(securityGroupReference As Integer, Optional silentMode As Boolean = False) As Task(Of PermissionsList)
        Try
            ' Passing inherited False means these rows are the group's own and carry no inherited
            ' mark.
            Return Await ReadPermissionsAsync("SELECT [ApplicationAreaId],[PermissionId],[Data] FROM [SecurityGroupPermissions] WHERE [SecurityGroupReference] = @Reference", securityGroupReference, False, silentMode)
        Catch ex As Exception
            ___BRDebug.Append($"Failed to read Security Group permissions : {ex.Message}", DebugMode.Normal, DebugIndent.None)
            ' Unlike the contact read below, a failure here is swallowed, so callers must handle a
            ' Nothing result.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the contact's own permissions and, when the contact uses its Security Group's
    ''' defaults, the group's permissions that the contact does not hold itself, marked as
    ''' inherited.
    ''' </summary>
    Public Async Function ReadContactPermissionsAsync(contactReference As Integer, silentMode As Boolean) As Task(Of PermissionsList)
        ' The contact's own rows are read first, so they take priority over group rows with the
        ' same AppAreaId and PermissionId in the merge below.
        Dim result As PermissionsList = Await ReadPermissionsAsync("SELECT [ApplicationAreaId],[PermissionId],[Data] FROM [ContactPermissions] WHERE [ContactReference] = @Reference", contactReference, False, silentMode)
        Using connection As SqlConnection = Await SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, silentMode)
            ' UseSecurityGroupDefaults is tested in the query itself. A contact that does not use
            ' group defaults, or does not exist, returns no row, and its own permissions are
            ' returned alone.
            Using command As New SqlCommand("SELECT [SecurityGroup] FROM [Contacts] WHERE [Reference] = @Reference AND [UseSecurityGroupDefaults] = 1", connection)
                command.Parameters.AddWithValue("@Reference", contactReference)
                Dim groupReference = Await DatabaseFn.ExecuteScalarRetryAsync(command, 5, 250)
                If groupReference Is Nothing OrElse IsDBNull(groupReference) Then Return result
                ' Group rows are marked inherited; WriteContactPermissionsInternalAsync uses that
                ' mark to skip or delete rows. These Permission objects carry the group's
                ' reference, because entityReference is the group here.
                Dim groupPermissions = Await ReadPermissionsAsync("SELECT [ApplicationAreaId],[PermissionId],[Data] FROM [SecurityGroupPermissions] WHERE [SecurityGroupReference] = @Reference", CInt(groupReference), True, silentMode)
                For Each groupPermission In groupPermissions.Items
                    ' For example, if the contact holds (3,7) and the group holds (3,7) and (3,8),
                    ' only (3,8) is added, marked inherited, and the list ends with two items.
                    If result.Find(groupPermission.AppAreaId, groupPermission.PermissionId) Is Nothing Then result.Items.Add(groupPermission)
                Next
            End Using
        End Using
        Return result
    End Function

    Private Async Function ReadPermissionsAsync(query As String, entityReference As Integer, inherited As Boolean, silentMode As Boolean) As Task(Of PermissionsList)
        Dim result As New PermissionsList
        Using connection As SqlConnection = Await SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, silentMode)
            Using command As New SqlCommand(query, connection)
                command.Parameters.AddWithValue("@Reference", entityReference)
                Using reader As SqlDataReader = Await command.ExecuteReaderAsync()
                    While Await reader.ReadAsync()
                        ' Data falls back to "" through SafeItem, while the two id columns are
                        ' passed to Permission as raw reader values.
                        result.Items.Add(New Permission(entityReference, reader("ApplicationAreaId"), reader("PermissionId"), reader.SafeItem("Data", ""), inherited))
                    End While
                End Using
            End Using
        End Using
        Return result
    End Function

#End Region

#Region "Accounts"

    ''' <summary>
    ''' Creates the Software Account a program logs in with (see LoginSoftwareAccountAsync).
    ''' </summary>
    ''' <param name="passwordMd5">The MD5 hash of the account's password.</param>
    Private Async Function CreateSoftwareAccountAsync(loginName As String, passwordMd5 As String, productName As String, silentMode As Boolean) As Task(Of Contact)
        ' Name and Notes include ComputerName, so each computer's account is told apart. Automatic
        ' login and password changes are turned off.
        Dim account As New Contact With {
            .Name = $"{productName} ({ComputerName})",
            .LoginName = loginName,
            .PasswordMd5 = passwordMd5,
            .IsSoftwareAccount = True,
            .LoginDisabled = False,
            .LoginAllowAutoLogin = False,
            .LoginCanChangePassword = False,
            .Notes = $"Software Account of {productName} on {ComputerName}"
        }
        ' A failed write returns Nothing before the metric is tracked.
        If Not Await WriteContactAsync(account, silentMode) Then Return Nothing
        MetricsWatcher.TrackEvent("SoftwareAccountCreated")
        ' The stored row is read back by account.Reference, so the caller gets the database's
        ' values and permissions rather than the in-memory object.
        Return Await ReadContactAsync(account.Reference, silentMode)
    End Function

    ''' <summary>
    ''' Asks the current user for their current and a new password and stores the new one.
    ''' Returns False when the user cancels or the change is not stored.
    ''' </summary>
    Public Async Function ChangePasswordAsync(parentElement As FrameworkElement) As Task(Of Boolean)
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")
        Try
            ' This exception is caught below and reported, so with nobody logged in the method
            ' returns False instead of throwing.
            If _CurrentUser Is Nothing Then Throw New DirectoryException("Nobody is logged in to the Directory.")
            Dim viewModel As New ChangePasswordViewModel(_CurrentUser) With {.AllowBlankPasswords = DirectorySettings.AllowBlankPasswords}
            Dim window As New ChangePasswordWindow With {.ViewModel = viewModel}
            ' Owner is set only when the parent is a Window; for any other element the dialog is
            ' just centred over it.
            If TypeOf parentElement Is Window Then window.Owner = DirectCast(parentElement, Window)
            HelperWpf.CenterOverElement(window, parentElement)
            ' ShowDialog returns a Nullable Boolean, so both False and Nothing count as a cancel.
            If window.ShowDialog() <> True Then Return False
            ' The cached user is changed only after the store reports success, so a failed change
            ' leaves _CurrentUser as it was.
            If Not Await ChangeUserPasswordAsync(_CurrentUser.Reference, viewModel.NewPassword) Then Return False
            ' The cached user takes the new hash from the view model and loses the must-change
            ' flag. IsEdited is then cleared because these values have already been stored.
            _CurrentUser.PasswordMd5 = viewModel.PasswordMd5
            _CurrentUser.LoginMustChangePassword = False
            _CurrentUser.IsEdited = False
            Return True
        Catch ex As Exception
            ___BRDebug.ReportError("changing your password", ex, False)
            Return False
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Normal, "")
        End Try
    End Function

#End Region

#Region "Categories"

    ''' <summary>
    ''' Adds to parentCategory, depth first, every row of the ContactCategories table whose
    ''' ParentReference is its Reference.
    ''' </summary>
    Private Sub FillCategoriesFromDataTableEx(categoriesTable As DataTable, parentCategory As Category, indentLevel As Integer)
        ' Every row is scanned again at each level, so building n categories takes about n squared
        ' row checks. Children keep the table's row order.
        For Each row As DataRow In categoriesTable.Rows
            ' Rows of other parents are skipped, and so is a row that names itself as its parent,
            ' which would otherwise recurse forever. For example, with a root of Reference 0, row
            ' (1, parent 0) is added, then row (5, parent 1) is added beneath it.
            If CInt(row("ParentReference")) <> parentCategory.Reference OrElse CInt(row("Reference")) = parentCategory.Reference Then Continue For
            Dim child As New Category With {
                .Reference = row("Reference"),
                .ParentReference = row("ParentReference"),
                .SortKey = If(IsDBNull(row("SortKey")), 0, row("SortKey")),
                .Description = row("Description") & "",
                .IndentLevel = indentLevel
            }
            parentCategory.Categories.Add(child)
            ' Each child is filled before the next sibling is added, so the recursion depth equals
            ' the depth of the category tree.
            FillCategoriesFromDataTableEx(categoriesTable, child, indentLevel + 1)
        Next
    End Sub

#End Region

End Class
