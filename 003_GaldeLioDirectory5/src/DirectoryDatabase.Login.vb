Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports System.DirectoryServices.AccountManagement
Imports Microsoft.Win32
Imports Prism.Commands
Imports GaldeLio.Common5
Imports System.Security
Imports System.IO
Imports System.Windows
Imports System.Xml.Serialization
Imports Newtonsoft.Json

Partial Public Class DirectoryDatabase
    Implements INotifyPropertyChanged



#Region "Login and Logout"

    ''' <summary>
    ''' Tries each way of finding a contact in turn: Windows auto-login, then a sole guest account,
    ''' then a "No Users" placeholder, then the login window. Whichever contact is found goes
    ''' through ContactRequestLogin and becomes CurrentUser. Result is True only when CurrentUser
    ''' ends up set. In silent mode exceptions are rethrown; otherwise they are shown and False is
    ''' returned. The code after the Try records a login or failure event, may prompt for a password
    ''' change, and raises ContactLogin.
    ''' </summary>
    Public Async Function LoginAsync(parentElement As FrameworkElement, checkWindowsLogin As Boolean, defaultLoginWindowLoginName As String, silentMode As Boolean) As Task(Of Boolean)
        Const METHOD_NAME As String = "LoginAsync"
        EnterMethod2(DebugMode.Normal, "", NameOf(LoginAsync))

        Dim Result As Boolean = False
        Dim contact As Contact = Nothing
        Dim IsGuestUser As Boolean
        Dim AutoLogin As Boolean
        Dim ChangePasswordAfterLogin As Boolean

        Try

            ' A user who is already logged in is logged out first. If that logout fails, Exit Try
            ' leaves Result False with contact still Nothing, so no failure event is recorded
            ' below.
            If _CurrentUser IsNot Nothing Then
                If Not Await Me.LogoutAsync(silentMode) Then
                    Result = False
                    Exit Try
                End If
            End If

            ' This exception is handled by the Catch below like any other failure: it is rethrown
            ' in silent mode and shown in a message box otherwise.
            If (ProductInfo Is Nothing) OrElse (String.IsNullOrWhiteSpace(ProductInfo.ProductName)) Then
                Throw New DirectoryException("This application cannot be used with the GaldeLio Contacts and Users Directory.  Please contact GaldeLio for more information.")
            End If

            ' Each successful lookup path stores its own LoginMethod value here, and TrackLogin
            ' sends it with the login metric.
            Dim AutoLoginReason As New Dictionary(Of String, String)

            'If windows login then create a contact for that windows user log.
            If checkWindowsLogin Then
                ' When the count is zero, a contact is created for the Windows login before
                ' looking up a contact by the Windows user name. The created contact is not used
                ' directly.
                If Await Me.ReadContactCountAsync(silentMode) = 0 Then
                    Await Me.CreateContactForWindowsLoginAsync(True, silentMode)
                End If
                contact = Await Me.ReadContactAsync(Environment.UserName, silentMode)

                'Check if settings have been loaded.
                If contact Is Nothing Then
                    ' The creation prompt needs a message box, so it is only offered outside
                    ' silent mode, after the stored settings have been reloaded.
                    If silentMode = False Then
                        ReadSettings(silentMode)

                        'Check for login with current windows user.
                        Try
                            ' The per-profile subkey under the 32-bit view of HKCU is created if
                            ' missing. AutoCreatePrompt reads as 0 when absent. It is set to 1
                            ' after the question whatever the answer, so the question is not asked
                            ' again for this profile.
                            Using Win32Base As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.CurrentUser, RegistryView.Registry32)
                                If Win32Base IsNot Nothing Then
                                    Using RegSub As RegistryKey = Win32Base.CreateSubKey($"SOFTWARE\GaldeLio\Directory v5\{ProfileName}", True)
                                        Const AUTO_CREATE_KEY = "AutoCreatePrompt"
                                        Dim AutoCreateRegistrySettingFound As Boolean = Convert.ToBoolean(RegSub.GetValue(AUTO_CREATE_KEY, 0))

                                        If (DirectorySettings.AutomaticallyAddUsers = True) AndAlso (AutoCreateRegistrySettingFound = False) Then
                                            If MessageBox.Show($"{ProductInfo.ProductName} uses the GaldeLio Contacts and Users Directory and this is the first time that the username '{WindowsUserFullName}' has been used with this Directory.{Environment.NewLine}{Environment.NewLine}Do you want a Directory User to be created with this username ?", GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                                                contact = Await Me.CreateContactForWindowsLoginAsync(True, silentMode)
                                            End If
                                            RegSub.SetValue(AUTO_CREATE_KEY, 1)

                                        End If
                                    End Using
                                End If
                            End Using
                        Catch ex As Exception
                            ' Registry or creation failures are only logged, so the login falls
                            ' through to the guest, placeholder or login-window paths.
                            Append($"Automatic creation of the Windows user contact failed: {ex.Message}", DebugMode.Normal, DebugIndent.None)
                        End Try
                    End If
                End If

                'Check if the contact impacted found with a windows username (env) or by the silentmode reading the settings XML can be logged into using auto login.
                If contact IsNot Nothing Then
                    ' A Windows-matched contact is kept only if it allows auto-login, is not a
                    ' software account, and passes CheckContactCanLogin. A refusal drops the
                    ' contact instead of failing the login.
                    If contact.LoginAllowAutoLogin AndAlso contact.IsSoftwareAccount = False Then
                        'Yes sounds like a go.   Confirm it can logon
                        Try
                            Me.CheckContactCanLogin(contact, False)
                            AutoLogin = True
                        Catch ex As Exception
                            contact = Nothing
                        End Try
                    Else
                        contact = Nothing
                    End If

                End If

                If contact IsNot Nothing Then AutoLoginReason("LoginMethod") = "AutoLogin"
            End If

            'If we have not managed to get the contact through its windows username, use the guest user if it is the only contact with a username.
            If contact Is Nothing Then
                ' At most two login names are read. One row "GUEST" (matched case-insensitively)
                ' whose contact is enabled selects the guest. If any other name is read, the guest
                ' choice is cleared and the loop stops. For example, rows GUEST then another name
                ' end with contact Nothing. Any row at all sets IsGuestUser, which rules out the
                ' placeholder path below.
                Using Cn As SqlConnection = Await SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, silentMode)
                    Using Cmd As New SqlCommand("SELECT TOP 2 [LoginName] FROM [Contacts] WHERE LEN([LoginName]) > 0", Cn)
                        Using Dtr As SqlDataReader = Await Cmd.ExecuteReaderAsync()
                            While Await Dtr.ReadAsync()
                                IsGuestUser = True
                                If (Dtr("LoginName") & "").ToString.ToUpper = "GUEST" Then
                                    Dim SystemGuestContact As Contact = Await Me.ReadContactAsync("GUEST", silentMode)
                                    If (SystemGuestContact IsNot Nothing) AndAlso (SystemGuestContact.LoginDisabled = False) Then
                                        contact = SystemGuestContact
                                        AutoLoginReason("LoginMethod") = "GuestUser"
                                        AutoLogin = True
                                    End If
                                Else
                                    contact = Nothing
                                    AutoLogin = False
                                    Exit While
                                End If

                            End While
                        End Using
                    End Using
                End Using
            End If

            'If there are no contacts with username, create a contact for this user.
            If (IsGuestUser = False) AndAlso (contact Is Nothing) Then
                ' The placeholder is built in memory as a system account and is not written to the
                ' database here. Because AutoLogin is set, no password change is offered for it.
                contact = Me.CreateNewContact(True)
                contact.Name = "No Users"
                contact.LoginName = "NOUSER"
                AutoLogin = True
                AutoLoginReason("LoginMethod") = "NoUsers"
            End If


            'If we have no contact at this stage then prompt the user to enter a username password / login.
            Dim EnteredLoginUsername As String
            ' Reached only when no automatic path produced a contact. The user-entered name is
            ' kept apart from the contact's own login name.
            If contact Is Nothing Then
                Dim LoginViewModel As New LoginViewModel With {
                    .DirectoryDatabase = Me,
                    .Username = defaultLoginWindowLoginName,
                    .Params = New LoginViewModel.LoginParams With {
                        .ProductInfo = _ProductInfo
                    }
                }
                Dim LoginWindow As New LoginWindow With {
                    .ViewModel = LoginViewModel
                }

                ' Only a Window can own the dialog, but any element, including Nothing, is passed
                ' on for centring.
                If TypeOf (parentElement) Is Window Then
                    LoginWindow.Owner = parentElement
                End If

                HelperWpf.CenterOverElement(LoginWindow, parentElement)

                HelperWpf.CenterOverElement(LoginWindow, parentElement)
                ' A False dialog result ends the attempt with Result False, without raising
                ' ContactRequestLogin or showing an error.
                If LoginWindow.ShowDialog <> True Then
                    Result = False
                    Exit Try
                End If

                EnteredLoginUsername = LoginViewModel.Username   'This is the username entered by the user.   The user may log in with the username but the contact record may have another username.
                ChangePasswordAfterLogin = LoginViewModel.ChangePasswordAfterLogin

                'This is the actualy found contact
                contact = LoginWindow.ViewModel.Contact
                If (contact IsNot Nothing) AndAlso (contact.UseADAccountName = True) Then
                    'Change password does not work for AD accounts
                    ChangePasswordAfterLogin = False
                End If


                ' The window can still return no contact. In that case ContactRequestLogin below
                ' is raised with Nothing and Result ends False.
                If contact IsNot Nothing Then AutoLoginReason("LoginMethod") = "LoginWindow"

            Else
                EnteredLoginUsername = contact.LoginName
            End If


            ' Every path that reaches here raises ContactRequestLogin, the placeholder included. A
            ' Cancel becomes a SecurityException, handled by the Catch below.
            Dim Args As New DirectoryOperationEventArgs(contact)
            RaiseEvent ContactRequestLogin(Me, Args)
            If Args.Cancel = True Then
                Throw New SecurityException($"{ProductInfo.ProductName} refused the login attempt.")
            End If

            ' TrackLogin does nothing for a Nothing contact. Unlike LoginContact, the metric here
            ' is sent whatever the contact's GUID.
            TrackLogin(contact, AutoLoginReason)
            CurrentUser = contact
            Result = (_CurrentUser IsNot Nothing)

        Catch ex As Exception
            Append($"Directory login failed: {ex.Message}", DebugMode.Normal, DebugIndent.None)
            ' Any failure clears CurrentUser. When rethrown in silent mode, the event logging and
            ' ExitMethod2 after the Try do not run.
            CurrentUser = Nothing
            If silentMode Then
                Throw
            Else
                MessageBox.Show($"Login failed:{Environment.NewLine}{Environment.NewLine}{ex.Message}", $"Directory Login failed", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If
        End Try

        'If the user can login but must change the password.
        'If we have an "autologin" then they user has not been asked to login so must not ask to change the password.
        'If the directory is run in silentmode then no change password needs valid username and password loign.
        If (Result = True) Then

            'Register the event the User has logged in.
            If _CurrentUser.GUID.Equals(Guid.Parse(GALDELIO_DIRECTORY_CONTACT_GUID)) = False Then
                ' The success event is skipped for the directory's own system contact GUID,
                ' matching LoginContact.
                Dim NewEventItem As New EventItem(DIRECTORY_APPAREA_ID, DirectoryDatabaseEventsEnum.ContactLogin) With {
                    .ContactReference = _CurrentUser.Reference,
                    .Notes = $"Login - {_ProductInfo.ProductName}",
                    .Status = EventItem.DirectoryEventStatusEnum.Success,
                    .IsSystemEvent = False
                }
                Await AddEventAsync(NewEventItem)
            End If

            ' A password change is offered only after an interactive, non-automatic login, when it
            ' is required or was requested. Declining a required change only shows a reminder, and
            ' the login still succeeds.
            If _CurrentUser.LoginCanChangePassword = True Then
                If (silentMode = False) AndAlso (AutoLogin = False) Then
                    If (_CurrentUser.LoginMustChangePassword = True) Or (ChangePasswordAfterLogin = True) Then
                        If Await ChangePasswordAsync(parentElement) = False Then
                            If _CurrentUser.LoginMustChangePassword = True Then
                                MessageBox.Show("You must change your password the next time you log in.", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                            End If
                        End If
                    End If
                End If
            Else
                If (ChangePasswordAfterLogin = True) And (silentMode = False) Then
                    MessageBox.Show("You selected to change your password after login, but your System Administrator has not allowed you to change your password.", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                End If
            End If

            'Raise the login event to go to the plugin
            RaiseEvent ContactLogin(Me, EventArgs.Empty)

        Else
            ' A failed attempt is recorded only when a contact was identified. For example, a
            ' ContactRequestLogin cancel outside silent mode logs LoginFailed for that contact,
            ' while a cancelled login window logs nothing.
            If contact IsNot Nothing Then
                If contact.GUID.Equals(Guid.Parse(GALDELIO_DIRECTORY_CONTACT_GUID)) = False Then
                    Dim SecEvent As New EventItem(DIRECTORY_APPAREA_ID, DirectoryDatabaseEventsEnum.LoginFailed) With {
                    .ContactReference = contact.Reference,
                    .Notes = $"Login - {_ProductInfo.ProductName}",
                    .Status = EventItem.DirectoryEventStatusEnum.Failed,
                    .IsSystemEvent = False
                }
                    Await AddEventAsync(SecEvent)
                End If
            End If
        End If

        ' Reached on every path except a rethrow in silent mode.
        ExitMethod2(DebugMode.Normal, "", METHOD_NAME)

        Return Result


    End Function


#End Region

End Class
