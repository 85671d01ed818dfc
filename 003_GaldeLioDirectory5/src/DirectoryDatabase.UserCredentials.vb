Imports System.ComponentModel
Imports System.Web
Imports GaldeLio.Common5.Logging
Imports GaldeLio.Directory5.Logging
Imports Newtonsoft.Json

Partial Public Class DirectoryDatabase
    Implements INotifyPropertyChanged

#Region "Change User Password"
    ''' <summary>
    '''     Change the password of a user
    ''' </summary>
    Public Async Function ChangeUserPasswordAsync(reference As Integer, newPassword As String) As Task(Of Boolean)
        _Logger.EnterMethod(NameOf(ChangeUserPasswordAsync))
        ' These lookup and permission checks run before the Try, so their exceptions reach the
        ' caller and no event is recorded.
        Dim contact = Await ReadContactAsync(reference, True)
        If contact Is Nothing Then Throw New DirectoryException("The user cannot be found")
        If contact.IsSystemAccount Then Throw New DirectoryException("You cannot change the password for the current GaldeLio Contacts and Users Directory Account because it is a System Account.")
        If Not contact.LoginCanChangePassword Then Throw New DirectoryException($"You do not have the required permissions to change your password.")

        ' The view model receives the AllowBlankPasswords setting before SetPassword. Its
        ' PasswordMd5 is the value written to the database.
        Dim VM As New ChangePasswordViewModel(contact) With {.AllowBlankPasswords = DirectorySettings.AllowBlankPasswords}
        VM.SetPassword(newPassword)
        Dim result As Boolean = False
        Try
            Using connection = Await SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, False)
                Dim outcome As Integer
                Using command As New SqlClient.SqlCommand($"UPDATE [Contacts] SET [Password] = @NewPassword WHERE [Reference] = @Reference", connection)
                    command.Parameters.AddWithValue("@NewPassword", VM.PasswordMd5)
                    command.Parameters.AddWithValue("@Reference", contact.Reference)
                    outcome = Await command.ExecuteNonQueryAsync
                End Using
                ' The date and flag updates run only when exactly one row took the new password.
                If outcome = 1 Then
                    ' The timestamp comes from the database server's UTC clock, not from the local
                    ' machine.
                    Using setDateCommand As New SqlClient.SqlCommand($"UPDATE [Contacts] SET [LastPasswordSetDate] = GETUTCDATE() WHERE [Reference] = @Reference", connection)
                        setDateCommand.Parameters.AddWithValue("@Reference", contact.Reference)
                        Await setDateCommand.ExecuteNonQueryAsync
                    End Using

                    ' Unset the Must Change password flag, keeping the other flags
                    If contact.LoginMustChangePassword Then
                        Using setFlagsCommand As New SqlClient.SqlCommand($"UPDATE [Contacts] SET [LoginFlags] = @LoginFlags WHERE [Reference] = @Reference", connection)
                            setFlagsCommand.Parameters.AddWithValue("@Reference", contact.Reference)
                            ' The flags are rebuilt from Empty, adding back the four other flags
                            ' the contact has. This leaves out only MustChangePassword. For
                            ' example, a contact with CanChangePassword and MustChangePassword is
                            ' saved with CanChangePassword alone.
                            Dim newFlags As Contact.LoginFlagsEnum = Contact.LoginFlagsEnum.Empty
                            If contact.LoginDisabled Then newFlags += Contact.LoginFlagsEnum.Disabled
                            If contact.LoginCanChangePassword Then newFlags += Contact.LoginFlagsEnum.CanChangePassword
                            If contact.LoginAllowAutoLogin Then newFlags += Contact.LoginFlagsEnum.AllowAutoLogin
                            If contact.LoginDisableMFA Then newFlags += Contact.LoginFlagsEnum.DisableMFA
                            setFlagsCommand.Parameters.AddWithValue("@LoginFlags", newFlags)
                            Await setFlagsCommand.ExecuteNonQueryAsync
                        End Using
                    End If
                End If
                ' Success depends only on the password update affecting exactly one row. Zero rows
                ' counts as failure.
                result = (outcome = 1)
            End Using
        Catch ex As Exception
            ' Database errors are logged and turned into a False result rather than thrown.
            result = False
            _Logger.ReportError($"changing the user password", ex)
        End Try
        ' The event is recorded for both success and failure, and its status is set below.
        Dim myEvent As New EventItem(DirectoryObjectTypesEnum.LoginChangePassword, EventItem.DirectoryEventTypeEnum.Modify) With {
            .IsSystemEvent = False,
            .ContactReference = contact.Reference,
            .Notes = $"{_ProductInfo.ProductName}"
            }
        If result = True Then
            ' The in-memory contact takes the new hash only after a successful write.
            contact.PasswordMd5 = VM.PasswordMd5
            myEvent.Status = EventItem.DirectoryEventStatusEnum.Success
            MetricsWatcher.TrackEvent("UserPasswordChanged")
        Else
            myEvent.Status = EventItem.DirectoryEventStatusEnum.Failed
        End If
        Await AddEventAsync(myEvent)
        _Logger.ExitMethod(NameOf(ChangeUserPasswordAsync))
        Return result
    End Function
#End Region

#Region "OTP"

    Public Async Function ChangeUserOTPKeyAsync(reference As Integer, otpKey As String) As Task(Of Boolean)
        _Logger.EnterMethod(NameOf(ChangeUserOTPKeyAsync))
        Dim contact = Await ReadContactAsync(reference, True)
        If contact Is Nothing Then Throw New DirectoryException("The user cannot be found")
        ' Unlike a password change, this method does not check LoginCanChangePassword.
        If contact.IsSystemAccount Then Throw New DirectoryException("You cannot change the OTP information for the current GaldeLio Contacts and Users Directory Account because it is a System Account.")

        Dim result As Boolean = False
        Try
            Using connection = Await SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, False)
                Dim outcome As Integer
                ' Changing the OTP key also resets LastPasswordSetDate, in the same statement.
                Using command As New SqlClient.SqlCommand($"UPDATE [Contacts] SET [OTPKey] = @newOTPKey,[LastPasswordSetDate] = GETUTCDATE()  WHERE [Reference] = @Reference", connection)
                    ' A null, empty or whitespace key is stored as NULL, which clears the key.
                    command.Parameters.AddWithValue("@newOTPKey", If(Not String.IsNullOrWhiteSpace(otpKey), CObj(otpKey), DBNull.Value))
                    command.Parameters.AddWithValue("@Reference", contact.Reference)
                    outcome = Await command.ExecuteNonQueryAsync
                End Using
                result = (outcome = 1)
            End Using
        Catch ex As Exception
            result = False
            _Logger.ReportError($"changing the user OTP information", ex)
        End Try
        ' The same LoginChangePassword event type as a password change is used. The notes are what
        ' mark it as an OTP change.
        Dim myEvent As New EventItem(DirectoryObjectTypesEnum.LoginChangePassword, EventItem.DirectoryEventTypeEnum.Modify) With {
            .IsSystemEvent = False,
            .ContactReference = contact.Reference,
            .Notes = $"Changed OTP information via {_ProductInfo.ProductName}"
            }
        If result = True Then
            myEvent.Status = EventItem.DirectoryEventStatusEnum.Success
            MetricsWatcher.TrackEvent("UserPasswordOTPChanged")
        Else
            myEvent.Status = EventItem.DirectoryEventStatusEnum.Failed
        End If
        Await AddEventAsync(myEvent)
        _Logger.ExitMethod(NameOf(ChangeUserOTPKeyAsync))
        Return result
    End Function

    Public Async Function VerifyUserOTPCodeAsync(contactReference As Integer, code As String) As Task(Of VerifyUserOTPCodeResult)
        _Logger.EnterMethod(NameOf(VerifyUserOTPCodeAsync))
        ' A missing or blank key returns NoOTPKey without calling MFAHandler, so callers can tell
        ' this apart from a wrong code.
        Dim key As String = Await ReadUserOTPKey(contactReference)
        If String.IsNullOrWhiteSpace(key) Then
            _Logger.ExitMethod(NameOf(VerifyUserOTPCodeAsync), "No OTPKey found")
            Return VerifyUserOTPCodeResult.NoOTPKey
        End If
        ' Checking the code is left entirely to MFAHandler. Its Boolean result is mapped to
        ' Success or Fail.
        Dim result As Boolean = MFAHandler.VerifyOTPCode(key, code)
        _Logger.ExitMethod(NameOf(VerifyUserOTPCodeAsync), $"Result: {result}")
        Return If(result, VerifyUserOTPCodeResult.Success, VerifyUserOTPCodeResult.Fail)
    End Function

#End Region

End Class
