Imports System.DirectoryServices.AccountManagement
Imports System.Text.RegularExpressions
Imports System.Windows
Imports Newtonsoft.Json
Imports System.Threading.Tasks
Imports System.Web
Imports System.Windows.Threading
Imports System.IO
Imports SmsTools
Imports System.Drawing
Imports System.Data.SqlClient
Imports QRCoder
Imports System.Security
Imports System.ComponentModel
Imports System.Xml.XPath

Partial Public Class DirectoryDatabase
    Implements INotifyPropertyChanged


#Region "Authentication"

    ''' <summary>
    ''' Checks a login and returns the contact, with an AuthenticatedViaMethods flag added for each
    ''' method that passed. Two special user names return early without the contact lookup, the OTP
    ''' step or CheckContactCanLogin. Any other name is looked up and tried against Active
    ''' Directory, then LDAP, then the stored password hash, stopping at the first success, before
    ''' the OTP and login checks. Every failure throws, so a returned contact has passed.
    ''' </summary>
    Public Async Function ValidateLoginWithOTPAsync(parentElement As FrameworkElement, username As String, passwordPlain As String, verifyUserCode As Boolean, userCode As String, allowSoftwareAccounts As Boolean,
        silentMode As Boolean) As Task(Of Contact)
        ' Paired with ExitMethod2 in the Finally, so the exit is logged on every return and throw,
        ' including the two early returns.
        EnterMethod2(DebugMode.Normal, "")
        Dim user As Contact = Nothing
        Try
            If (String.IsNullOrWhiteSpace(username)) Then Throw New ArgumentException("The Username field cannot be empty or blank.")
            ' A blank or null password gives an empty hash, not the hash of the empty string; the
            ' blank-password branch below accepts either form as stored.
            Dim passwordMd5 As String = If(String.IsNullOrWhiteSpace(passwordPlain), "", DirectoryShared.CreateMd5Hash(passwordPlain))

            ' Find the contact, or create one if authentication is using an outside source
            Select Case username.ToUpper()
                ' The name is compared upper-cased, so any letter case of the name reaches this
                ' branch, which sets a fixed GUID and returns at once.
                Case "GaldeLio".ToUpper() ' underlying account used by GaldeLio5 and/or GaldeLio Client (or any other client)
                    If passwordPlain.ToUpper() <> "<system-account-password>".ToUpper() Then Throw New SecurityException("The Username and Password do not match any user accounts.")
                    user = CreateNewContact(True) : user.Name = "GaldeLio System Account" : user.LoginName = username : user.PasswordMd5 = passwordMd5
                    user.GUID = Guid.Parse(GALDELIO_DIRECTORY_CONTACT_GUID)
                    user.AuthenticatedViaMethods = Contact.AuthenticatedViaMethodsEnum.SystemAccount
                    Return user
                ' The user is returned straight after this call, so rejecting a bad day code
                ' relies on ValidateDayCode throwing.
                Case "DAYCODE" ' check to see if it is a daycode login
                    DayCodeValidator.ValidateDayCode(passwordPlain, Me.ProductInfo.PSquid, Me.ProductInfo.LicenseName, Me._ProductInfo.ProductId)
                    user = CreateNewContact(True) : user.LoginName = username : user.PasswordMd5 = passwordMd5
                    user.AuthenticatedViaMethods = Contact.AuthenticatedViaMethodsEnum.DayCode
                    Return user
                Case Else ' everything else is done against the existing contacts
                    ' The name is passed as typed, not upper-cased; an unknown name gives Nothing,
                    ' which produces the same message as a wrong password.
                    user = Await ReadContactAsync(username, silentMode)
            End Select

            If (user Is Nothing) Then Throw New System.Security.SecurityException("The Username and Password do not match any user accounts.")

            ' checks all the enabled authentication methods to find a match with the user
            Dim errors As New List(Of String) ' record errors that happened if any errors happen then add them to this (only thrown if acctually Raise errors during the validation)
            Dim isAuthenticated As Boolean = False


            ' If the user account has an Active Directory account linked, then lets try and authenticate via Windows authentication domain.
            If (user.UseADAccountName) Then
                Try
                    If String.IsNullOrWhiteSpace(user.ADAccountName) Then Throw New System.Security.SecurityException("The Username or password is not valid for the Active Directory Domain.")
                    ' ADAccountName must be DOMAIN\name: the split gives the domain for the
                    ' PrincipalContext and the account for ValidateCredentials; no backslash or
                    ' more than one fails.
                    Dim strings As String() = user.ADAccountName.Split("\"c)
                    If strings.Count() <> 2 Then Throw New System.Security.SecurityException("The Username or password is not valid for the Active Directory Domain.")

                    Try
                        Using pc As New PrincipalContext(ContextType.Domain, strings(0))
                            isAuthenticated = pc.ValidateCredentials(strings(1), passwordPlain)
                        End Using
                    Catch ex1 As PrincipalServerDownException
                        Throw New Exception(ex1.Message, ex1)
                    Catch ex2 As ArgumentException
                        ' The message names the domain that could not be reached, and it is this
                        ' text that the outer Catch puts into errors.
                        Throw New Exception(String.Format("Could not connect to the Active Directory '{0}'", strings(0)), ex2)
                    End Try

                    If Not isAuthenticated Then Throw New System.Security.SecurityException("The Username and Password do not match any user accounts.")
                    user.AuthenticatedViaMethods = user.AuthenticatedViaMethods Or Contact.AuthenticatedViaMethodsEnum.AD
                Catch ex As Exception
                    ' An AD failure is not final: its message is kept, and LDAP and the password
                    ' are still tried.
                    errors.Add(ex.Message)
                End Try
            End If

            ' Check LDAP authentication
            If Not isAuthenticated AndAlso Me._DirectorySettings.IsLDAPEnabled AndAlso user.UseLDAPAuth Then
                ' LDAP is tried only when AD did not succeed and both the settings and the contact
                ' enable it; Authenticate reports failure by throwing, so reaching the flag line
                ' means success.
                Dim la As New LdapAuthenticator()
                Try
                    la.Authenticate(user, Me._DirectorySettings, passwordPlain)
                    user.AuthenticatedViaMethods = user.AuthenticatedViaMethods Or Contact.AuthenticatedViaMethodsEnum.LDAP
                    isAuthenticated = True
                Catch ex As Exception
                    errors.Add(ex.Message.Trim() & " (response from LDAP Server)")
                End Try
            End If


            ' Checks the users password matches
            If (Not isAuthenticated) Then
                ' Check to see if the user password is set to blank, and someone has tried password as nothing
                If passwordPlain = "" AndAlso (user.PasswordMd5 = "" OrElse user.PasswordMd5.ToLower() = DirectoryShared.CreateMd5Hash("").ToLower()) Then
                    ' A blank attempt passes only if the stored hash is empty or the MD5 of the
                    ' empty string.
                    isAuthenticated = True
                    user.AuthenticatedViaMethods = user.AuthenticatedViaMethods Or Contact.AuthenticatedViaMethodsEnum.Password
                ElseIf (String.Compare(user.PasswordMd5, passwordMd5, StringComparison.CurrentCultureIgnoreCase) <> 0) Then
                    ' Added only when AD or LDAP left no message, so their more specific reasons
                    ' are not buried under a generic one.
                    If errors.Count = 0 Then errors.Add("The Username and Password do not match any user accounts.")
                Else
                    isAuthenticated = True
                    user.AuthenticatedViaMethods = user.AuthenticatedViaMethods Or Contact.AuthenticatedViaMethodsEnum.Password
                End If
            End If

            If Not isAuthenticated Then Throw New SecurityException(Join(errors.ToArray(), Environment.NewLine))

            ' ok so they've passed the username and password, and we're either provided with the OTP code, 
            ' or we need to determine if OTP code is required.
            If (Me.DirectorySettings.IsMFAEnabled AndAlso verifyUserCode AndAlso user.LoginDisableMFA = False) Then
                ' OTP applies only when MFA is on in the settings, the caller asks for it and the
                ' contact is not exempt; a contact with no stored key skips it.
                Dim key As String = Await ReadUserOTPKey(user.Reference)
                If Not String.IsNullOrWhiteSpace(key) Then
                    If String.IsNullOrWhiteSpace(userCode) Then
                        If silentMode Then
                            Append("User is configured for OTP but no code provided", DebugMode.Normal, DebugIndent.None)
                            ' With no window allowed, this exception tells the caller to ask for a
                            ' code and call again with userCode; the first Catch below rethrows it
                            ' without logging it as an error.
                            Throw New OTPCodeNeededException("A One-Time PIN is needed for this account to Login")
                        Else
                            Dim userForm As New OTPCodeWindow(key)
                            If (parentElement IsNot Nothing) Then userForm.Owner = Window.GetWindow(parentElement)
                            If (Not userForm.ShowDialog()) Then Throw New System.Security.SecurityException("User cancelled the Login process")
                            Dim acceptedCode = userForm.Result
                            If Not MFAHandler.VerifyOTPCode(key, acceptedCode) Then
                                Append("User is configured for OTP but the pin code did not verify", DebugMode.Normal, DebugIndent.None)
                                Throw New System.Security.SecurityException("The One-Time PIN number was not valid")
                            End If
                        End If
                    Else
                        If Not MFAHandler.VerifyOTPCode(key, userCode) Then
                            Append("OTP Code does not verify with the User", DebugMode.Normal, DebugIndent.None)
                            Throw New System.Security.SecurityException("The Username, Password and One-Time PIN do not match any user accounts.")
                        End If
                    End If
                    ' Added on top of the method that passed earlier, for example Password
                    ' together with OTP.
                    user.AuthenticatedViaMethods = user.AuthenticatedViaMethods Or Contact.AuthenticatedViaMethodsEnum.OTP
                End If
            End If

            ' The last check, on contacts that passed; software accounts are let through when
            ' either the instance's BypassSoftwareAccountCheck or the caller's flag is set.
            CheckContactCanLogin(user, BypassSoftwareAccountCheck Or allowSoftwareAccounts)

        Catch ex As OTPCodeNeededException
            Throw
        Catch ex As Exception
            ' Other failures are logged and rethrown unchanged, so callers see the original
            ' message text.
            AppendException(___BRDebug.DebugMode, ex)
            Throw
        Finally
            ExitMethod2(DebugMode.Normal, "")
        End Try

        Return user

    End Function

#End Region
End Class
