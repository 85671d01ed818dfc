#Region " Imports "

Imports System
Imports System.IO
Imports System.Data
Imports System.Text
Imports System.Security.Cryptography
Imports System.ComponentModel
Imports System.DirectoryServices.AccountManagement
Imports Newtonsoft.Json
Imports Microsoft.Win32
Imports System.Windows.Threading

Imports GaldeLio.Common5.XmlSettingsFile
Imports GaldeLio.Common5.XmlSettingsFile.Helper
Imports System.Windows

#End Region ' Imports

Partial Public Class DirectoryDatabase
    Implements INotifyPropertyChanged

#Region " Directory Database - Public Methods "

#Region " Login "

    ''' <summary>Open a Software Account.</summary>
    Public Async Function LoginSoftwareAccountAsync(parentElement As FrameworkElement, defaultLoginNamePrefix As String, regHive As RegistryHive, regKey As String, silentMode As Boolean) As Task

        ___BRDebug.EnterMethod2()

        ' Any session that is already open is closed first, so the rest of the method always
        ' starts with no current user.
        If Me.IsLoggedIn Then Await LogoutAsync(silentMode)

        ' Despite its name, this flag chooses the branch at the end. The direct login runs only
        ' when it is False. True opens the login window. It also tells the Catch block whether to
        ' return after the message box.
        Dim _Success As Boolean = True

        Dim _LoginName As String = ""
        Dim _Password As String = ""
        Dim _NewPassword As String = ""
        Dim _ContactToLogin As Contact = Nothing

        Try
            ' Each precondition check sets the flag to False before throwing. In non-silent mode
            ' the Catch then shows the message and returns without logging anyone in.
            If Not _IsOpen Then
                _Success = False

                Throw New DirectoryException("Login requires an open Directory Database.")
            End If
            If String.IsNullOrWhiteSpace(defaultLoginNamePrefix) Then
                _Success = False

                Throw New DirectoryException(String.Format("{0} has not supplied a valid Username to the {1}.", ProductInfo?.ProductName, "GaldeLio Contacts and Users Directory"))
            End If
            If String.IsNullOrWhiteSpace(regKey) Then
                _Success = False

                Throw New DirectoryException(String.Format("{0} has not supplied valid registration information to the {1}.", ProductInfo?.ProductName, "GaldeLio Contacts and Users Directory"))
            End If
            If ProductInfo?.ProductName Is Nothing Then
                _Success = False

                Throw New DirectoryException(String.Format("{0} has not supplied valid information about itself to the {1}.", ProductInfo?.ProductName, "GaldeLio Contacts and Users Directory"))
            End If

            ' The fallback login name is the prefix joined to the computer name with a dot. For
            ' example, the prefix "Sales" on computer "PC1" gives "Sales.PC1".
            Dim _DefaultLoginName As String = String.Format("{0}.{1}", defaultLoginNamePrefix, Me.ComputerName)

            ' The 32-bit registry view is used for both reading and writing, so this read finds
            ' the values that the end of this method saves.
            Using _RegistryBase As RegistryKey = RegistryKey.OpenBaseKey(regHive, RegistryView.Registry32)
                If _RegistryBase IsNot Nothing Then
                    ' CreateSubKey with writable False opens the key if it exists or creates it
                    ' otherwise. Missing values fall back to empty strings.
                    Using _RegistryKey As RegistryKey = _RegistryBase.CreateSubKey(regKey & "\Directory", False)
                        _LoginName = CStr(_RegistryKey.GetValue("LoginName", ""))
                        _Password = CStr(_RegistryKey.GetValue("Password", ""))
                    End Using
                End If

                If String.IsNullOrWhiteSpace(_LoginName) Then _LoginName = _DefaultLoginName

                ' With no stored password, a random one is generated. Each of its 12 characters is
                ' 65 plus a random byte mod 26, so it is an uppercase letter. For example, byte
                ' 200 gives 200 mod 26 = 18, and 65 + 18 = 83, which is "S".
                If String.IsNullOrEmpty(_Password) Then
                    Using _Rng As RandomNumberGenerator = RandomNumberGenerator.Create()
                        Dim _Range As Integer = 26
                        Dim _Start As Integer = 65
                        Dim _Bytes(0) As Byte

                        For i As Integer = 1 To 12
                            _Rng.GetBytes(_Bytes)
                            _NewPassword &= Chr(_Start + (_Bytes(0) Mod _Range))
                        Next
                    End Using
                    ' _Password always holds an MD5 hash, the same form as the value stored in the
                    ' registry. It is compared with and written to PasswordMd5 as is.
                    _Password = DirectoryShared.CreateMd5Hash(_NewPassword)
                End If
            End Using

            ' Read the contact directly. Unless a Server has been designated, we do not want to login here even though it can be enabled.
            ' There is no Login Form for a software account. LinkedServer logins occur deeper in.
            _ContactToLogin = Await Me.ReadContactAsync(_LoginName, silentMode)

            ' An unknown login name gets a new software account. It is created with the current
            ' login name and _Password and named after the product. Any creation error is caught
            ' only so its message can go into the exception below.
            If _ContactToLogin Is Nothing Then
                Dim _Message As String = ""
                Try
                    _ContactToLogin = Await Me.CreateSoftwareAccountAsync(_LoginName, _Password, ProductInfo.ProductName, silentMode)
                Catch exAdd As Exception
                    _Message = exAdd.Message
                End Try
                If _ContactToLogin Is Nothing Then
                    _Success = False

                    Throw New DirectoryException(String.Format("{0} could not create a new Software Account with the Username '{1}' : {2}", ProductInfo.ProductName, _LoginName, _Message))
                End If
            End If

            ' Contact to Login Checks.

            If _ContactToLogin.IsSystemAccount Then
                _Success = False

                Throw New DirectoryException("A System Account cannot login as a Software Account.")
            End If

            If Not _ContactToLogin.IsSoftwareAccount Then
                _Success = False

                Throw New DirectoryException(String.Format("The Username that {0} tried to use to login to the GaldeLio Directory is not configured as a Software Account.", ProductInfo.ProductName))
            End If

            ' The flag is False while CheckContactCanLogin runs. If that call throws, the Catch
            ' returns early in non-silent mode.
            _Success = False
            Me.CheckContactCanLogin(_ContactToLogin, True)
            _Success = True

            ' A contact with no stored password accepts the hash computed above, and the contact
            ' is saved. The flag is left True, so the login window opens afterwards.
            If Not _ContactToLogin.ValidatePassword(_Password) Then
                If String.IsNullOrWhiteSpace(_ContactToLogin.PasswordMd5) Then
                    ' As this account does not have a password set on it I will assume that it is a new Default Account and write the password to it
                    ' Effectively updated an old default account to use a password
                    _ContactToLogin.PasswordMd5 = _Password
                    Await Me.WriteContactAsync(_ContactToLogin, silentMode)

                    _Success = True
                Else
                    Throw New DirectoryException(String.Format("The Username and Password that {0} tried to use with the GaldeLio Directory are not valid.", ProductInfo.ProductName))
                End If
            Else
                ' A matching password leaves the flag False, which takes the direct login branch
                ' below with no window.
                _Success = False
            End If

        Catch ex As Exception
            ___BRDebug.Append(String.Format("Failed to login software account : {0}", ex.Message), DebugMode.Normal, DebugIndent.None)

            ' Silent callers get the exception rethrown. Others see a message box and return,
            ' unless the flag is True and a contact exists; in that case execution carries on to
            ' the login window.
            If silentMode Then
                Throw
            Else
                MessageBox.Show(ex.Message, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                If Not _Success OrElse _ContactToLogin Is Nothing Then
                    ___BRDebug.ExitMethod2()
                    Return
                End If
            End If
        End Try

        If Not _Success Then

            ' Setting CurrentUser comes before the event, because the event takes its contact
            ' reference from _CurrentUser.
            Me.CurrentUser = _ContactToLogin

            Dim _EventItem As New EventItem(DIRECTORY_APPAREA_ID, DirectoryDatabaseEventsEnum.ContactLogin)
            _EventItem.Notes = String.Format("Software Login - {0}", Me._ProductInfo.ProductName)
            _EventItem.Status = EventItem.DirectoryEventStatusEnum.Success
            _EventItem.IsSystemEvent = False
            _EventItem.ContactReference = Me._CurrentUser.Reference
            Await Me.AddEventAsync(_EventItem)

            ' Save installation settings to the registry

            Using _RegistryBase As RegistryKey = RegistryKey.OpenBaseKey(regHive, RegistryView.Registry32)
                If _RegistryBase IsNot Nothing Then
                    Using _RegistryKey As RegistryKey = _RegistryBase.CreateSubKey(regKey & "\Directory", True)
                        _RegistryKey.SetValue("LoginName", _LoginName, RegistryValueKind.String)
                        ' The current user's password hash is saved to the registry, so the next
                        ' call reads it back and validates directly.
                        _RegistryKey.SetValue("Password", Me._CurrentUser.PasswordMd5, RegistryValueKind.String)
                    End Using
                End If
            End Using
            RaiseEvent ContactLogin(Me, System.EventArgs.Empty)

            ___BRDebug.ExitMethod2()

        Else
            ' Launch a login window

            Try

                ' Create a new view model and window that will display the current terminal and user 
                ' and ask for a login and password

                Dim _LoginViewModel As New LoginViewModel With
                {
                    .DirectoryDatabase = Me
                }
                ' This flag stays True only while the login window is in use. The Finally block
                ' always resets it, including on cancel or error.
                Me.BypassSoftwareAccountCheck = True
                _LoginViewModel.Params = New LoginViewModel.LoginParams With
                {
                    .ProductInfo = _ProductInfo
                }

                _LoginViewModel.Username = _LoginName
                _LoginViewModel.ChangePasswordAfterLoginIsEnabled = False
                ' The username is fixed to the resolved login name, so the window only collects
                ' the password.
                _LoginViewModel.UsernameIsLocked = True

                _LoginViewModel.Contact = _ContactToLogin

                Dim _LoginWindow As New LoginWindow With
                {
                    .ViewModel = _LoginViewModel
                }

                With _LoginWindow

                    ' An owner is set only when the parent element is itself a Window.
                    If TypeOf parentElement Is Window Then .Owner = DirectCast(parentElement, Window)

                    HelperWpf.CenterOverElement(_LoginWindow, parentElement)

                    HelperWpf.CenterOverElement(_LoginWindow, parentElement)

                    ' Cancelling the dialog returns with no user set, no event and no registry
                    ' write. Finally still runs.
                    If Not .ShowDialog() Then Return
                End With

                ' The hash entered in the window is copied onto the contact before it becomes the
                ' current user. The registry write below then saves this new hash.
                _LoginViewModel.Contact.PasswordMd5 = _LoginViewModel.PasswordMd5

                Me.CurrentUser = _LoginViewModel.Contact

                Dim _EventItem As New EventItem(DIRECTORY_APPAREA_ID, DirectoryDatabaseEventsEnum.ContactLogin)
                _EventItem.Notes = String.Format("Software Login - {0}", Me._ProductInfo.ProductName)
                _EventItem.Status = EventItem.DirectoryEventStatusEnum.Success
                _EventItem.IsSystemEvent = False
                _EventItem.ContactReference = Me._CurrentUser.Reference
                Await Me.AddEventAsync(_EventItem)

                ' Save installation settings to the registry

                Using _RegistryBase As RegistryKey = RegistryKey.OpenBaseKey(regHive, RegistryView.Registry32)
                    If _RegistryBase IsNot Nothing Then
                        Using _RegistryKey As RegistryKey = _RegistryBase.CreateSubKey(regKey & "\Directory", True)
                            _RegistryKey.SetValue("LoginName", _LoginName, RegistryValueKind.String)
                            _RegistryKey.SetValue("Password", Me._CurrentUser.PasswordMd5, RegistryValueKind.String)
                        End Using
                    End If
                End Using
                RaiseEvent ContactLogin(Me, System.EventArgs.Empty)

            Catch ex As Exception
                ___BRDebug.Append(String.Format("Failed to login software account from UI : {0}", ex.Message), DebugMode.Normal, DebugIndent.None)

                ' Errors from the window path are logged and then always rethrown, whatever
                ' silentMode is.
                Throw

            Finally
                Me.BypassSoftwareAccountCheck = False
                ___BRDebug.ExitMethod2()
            End Try
        End If
    End Function

    ''' <summary>Login as a Software Account from Windows Login (Method Overload).</summary>
    Public Async Function LoginAsync(parentElement As FrameworkElement, checkWindowsLogin As Boolean, silentMode As Boolean) As Task(Of Boolean)

        ' This overload passes an empty string as the third argument to the four-argument
        ' LoginAsync and returns its result.
        Return Await LoginAsync(parentElement, checkWindowsLogin, "", silentMode)

    End Function

#End Region ' Login

#End Region ' Directory Database - Public Methods

End Class
