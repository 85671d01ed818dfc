' Counts directory contacts, creates a directory contact for the signed-in Windows account, and
' logs the current user out. Creation first looks for a contact with the Windows login name and
' returns it if found. Otherwise it may prompt for a full name, writes a new contact and reads it
' back. When no login-enabled contacts exist yet, the new contact gets the first security group
' whose name contains "Admin". Logout lets ContactRequestLogout listeners veto, records an audit
' event, then clears CurrentUser and raises ContactLogout.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.DirectoryServices.AccountManagement
Imports System.Security
Imports System.Transactions
Imports Newtonsoft.Json
Imports QRCoder
Imports GaldeLio.Common5

Partial Public Class DirectoryDatabase
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Returns 0 both for an empty table and for a failed connection or query, because the
    ''' exception is only logged; callers cannot tell these apart.
    ''' </summary>
    Public Async Function ReadContactCountAsync(silentMode As Boolean) As Task(Of Integer)
        ___BRDebug.EnterMethod2()
        Dim rv As Integer = 0
        Try
            Using cn = Await SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, silentMode)
                Using com As New SqlCommand("SELECT COUNT(Reference) FROM [Contacts]", cn)
                    ' COUNT(Reference) skips rows whose Reference is NULL.
                    rv = CType(Await com.ExecuteScalarAsync, Integer)
                End Using
            End Using
        Catch ex As Exception
            ___BRDebug.Append($"Failed to read contact count : {ex.Message}")
        Finally
            ___BRDebug.ExitMethod2()
        End Try
        Return rv
    End Function

    Public Async Function CreateContactForWindowsLoginAsync(promptForFullName As Boolean, silentMode As Boolean) As Task(Of Contact)
        ___BRDebug.EnterMethod2()
        Dim windowsUser As String = Environment.UserName
        ' just check to see if exists
        Using com As New SqlCommand("SELECT * FROM [Contacts] WHERE [LoginName] = @LoginName")
            com.Parameters.AddWithValue("@LoginName", windowsUser)
            Dim tmp As New Contact
            ' When a row matches the login name, the filled contact is returned as is and nothing
            ' new is written.
            Dim contactExists As Boolean = Await FillContactFromSqlCommandAsync(com, tmp, silentMode)
            If contactExists Then
                ___BRDebug.ExitMethod2(DebugMode.Normal, $"Contact {windowsUser} already in Database.")
                Return tmp
            End If
        End Using
        Dim fullName As String = WindowsUserFullName
        Dim contact As New Contact
        Try
            Dim ok As Boolean = False
            ' The prompt is shown only when not silent and a prompt was asked for; otherwise the
            ' Windows full name is used unchanged. Cancelling leaves ok False, so the method
            ' returns Nothing.
            If Not silentMode And promptForFullName Then
                ok = GoodInputBox.Show("What is your full name?", fullName, fullName, "Create Login for Windows User", Nothing)
            Else
                ok = True
            End If
            If ok Then
                ' The count is read before the write, so 0 means this will be the first
                ' login-enabled contact.
                Dim userCount As Integer = Await ReadNumberLoginEnabledContactsAsync(True, False)
                ___BRDebug.Append($"Creating Contact {fullName}")
                With contact
                    .LoginName = windowsUser
                    .Name = fullName
                    .LoginAllowAutoLogin = True
                    .LoginMustChangePassword = False
                    .LoginCanChangePassword = True
                    If userCount = 0 Then
                        Try
                            ' The match is partial and ignores case, so "Administrators" also
                            ' qualifies, and the first match in read order wins. Any failure here
                            ' is swallowed, and the contact is then created without a security
                            ' group.
                            Dim sg = Await FindSecurityGroupsByNameAsync("Admin", True)
                            If sg?.Any Then
                                .SecurityGroup = sg.FirstOrDefault.Reference
                            End If
                        Catch ex As Exception
                            ' do nothing
                        End Try
                    End If
                End With
                Dim ok2 As Boolean = Await WriteContactAsync(contact, silentMode)
                If ok2 Then
                    ' Reading back by Reference returns the stored record rather than the
                    ' in-memory object.
                    contact = Await ReadContactAsync(contact.Reference, silentMode)
                Else
                    contact = Nothing
                End If
            Else
                contact = Nothing
            End If
        Catch ex As Exception
            ' The exception is rethrown unchanged, but Finally still logs the method exit.
            Throw
        Finally
            ___BRDebug.ExitMethod2()
        End Try
        ' If the prompt is cancelled or the write fails, it is Nothing.
        Return contact
    End Function

    ''' <summary>
    ''' Returns Nothing rather than an empty list when no groups are read. Both sides are
    ''' upper-cased, so "admin" matches "ADMIN"; with partialMatch, "Admin" also matches "SysAdmin".
    ''' </summary>
    Private Async Function FindSecurityGroupsByNameAsync(groupName As String, Optional partialMatch As Boolean = True) As Task(Of List(Of SecurityGroup))
        Dim observableSecurityGroups = Await ReadSecurityGroupsAsync(False)
        If observableSecurityGroups?.Any Then
            If partialMatch Then
                Return observableSecurityGroups.Where(Function(q) q.Name.ToUpper.IndexOf(groupName.ToUpper) >= 0).ToList
            Else
                Return observableSecurityGroups.Where(Function(q) q.Name.ToUpper = groupName.ToUpper).ToList
            End If
        End If
        Return Nothing
    End Function

    Public Async Function LogoutAsync(silentMode As Boolean) As Task(Of Boolean)
        Dim rv As Boolean = False
        ___BRDebug.EnterMethod2()
        Try
            If _CurrentUser Is Nothing Then
                GoTo EndOfSub
            End If
            ' The application's own contact is never logged out; the method returns False and
            ' CurrentUser stays set.
            If _CurrentUser.GUID.Equals(Guid.Parse(GALDELIO_DIRECTORY_CONTACT_GUID)) Then
                ' can never logout the Application User
                Return rv
            End If
            Dim args As New DirectoryOperationEventArgs(_CurrentUser)
            RaiseEvent ContactRequestLogout(Me, args)
            ' The SecurityException is caught below, so a veto is logged, the method returns False
            ' and the user remains logged in.
            If args.Cancel Then
                Throw New SecurityException($"{ProductInfo.ProductName} refused the logout attempt.")
            End If
            Dim ei As New EventItem(DIRECTORY_APPAREA_ID, DirectoryDatabaseEventsEnum.ContactLogout)
            ei.Notes = $"Logout - {ProductInfo.ProductName}"
            ei.Status = EventItem.DirectoryEventStatusEnum.Success
            ei.ContactReference = _CurrentUser.Reference
            ei.IsSystemEvent = False
            Await AddEventAsync(ei)
' The no-user exit jumps here, so CurrentUser is cleared and ContactLogout raised without the
' cancel check or the audit event.
EndOfSub:
            ' Assigns through the property rather than the field _CurrentUser, so any setter logic
            ' runs.
            CurrentUser = Nothing
            RaiseEvent ContactLogout(Me, EventArgs.Empty)
            rv = True
        Catch ex As Exception
            ___BRDebug.Append($"Failed to logout : {ex.Message}")
        Finally
            ___BRDebug.ExitMethod2()
        End Try
        Return rv
    End Function

End Class
