Imports System.DirectoryServices


Public Class LdapAuthenticator

	''' <summary>
	''' Succeeds silently; bad credentials or an unreachable server surface as the exception from
	''' the directory lookup, which is logged and rethrown.
	''' </summary>
	Public Sub Authenticate(contact As Contact, settings As DirectorySettings, password As String)
        Const methodName As String = "Authenticate"
		___BRDebug.EnterMethod2(DebugMode.Normal, String.Format("Trying to validate user '{0}' via LDAP server", contact.LDAPUsername), methodName, "D:\Developer\Repos\Directory5\Directory5\Security\LdapAuthenticator.vb", 23)

        Try
            Dim username = contact.LDAPUsername
            ' Checked up front because an LDAP simple bind with an empty password can be accepted
            ' as an unauthenticated bind without verifying the user.
            If String.IsNullOrEmpty(password) Then Throw New UnauthorizedAccessException("A password is required for LDAP authentication.")
            Using directoryEntry As New DirectoryEntry(String.Format("LDAP://{0}:{1}/{2}", settings.LDAPHost, settings.LDAPPort, settings.LDAPRoot), username, password, AuthenticationTypes.None)
                Using searcher As New DirectorySearcher(directoryEntry)
                    ' DirectoryEntry binds lazily; FindOne forces the bind with these credentials,
                    ' and the search result itself is not needed.
                    searcher.FindOne()
                End Using
            End Using
        Catch ex As Exception
            ___BRDebug.AppendException2(ex)
            Throw
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Normal, "", methodName, "D:\Developer\Repos\Directory5\Directory5\Security\LdapAuthenticator.vb", 39)
        End Try
    End Sub
End Class
