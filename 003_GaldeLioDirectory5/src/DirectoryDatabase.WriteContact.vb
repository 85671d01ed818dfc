Imports GaldeLio.Common5.Logging.LoggingFn
Imports GaldeLio.Common5.Logging
Imports GaldeLio.Common5.Collections
Imports GaldeLio.Common5.Serial
Imports System.Data.SqlClient
Imports GaldeLio.Common5
Imports System.Net.NetworkInformation
Imports System.Management
Imports GaldeLio.Common5.Printing
Imports System.Net.Mail
Imports System.Web
Imports GaldeLio.Common5.Licensing
Imports GaldeLio.Common5.Collections.ObjectModel
Imports GaldeLio.Common5.Collections.Generic
Imports System.Threading.Tasks
Imports GaldeLio.Common5.Extensions
Imports System.ComponentModel
Imports GaldeLio.Common5.PagedBindingList
Imports GaldeLio.Common5.Authentication
Imports GaldeLio.Common5.Encryption
Imports Newtonsoft.Json
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports Otp.NET
Imports GaldeLio.Common5.Controls

Partial Public Class DirectoryDatabase
    Implements INotifyPropertyChanged

	''' <summary>
	''' Asynchronously writes the details of the specified <see cref="Contact"/> to the database.
	''' </summary>
	''' <param name="theContact">The Contact.</param>
	''' <param name="silentMode">True to not show any errors.</param>
	Public Async Function WriteContactAsync(theContact As Contact, silentMode As Boolean) As Task(Of Boolean)

		___BRDebug.EnterMethod2(DebugMode.Normal, "")

		' Validation runs before any connection is opened, so a null contact or a system account
		' fails without touching the database.
		If theContact Is Nothing Then Throw New ArgumentNullException("The Contact could not saved becuase it is null")

		' Check if we are trying to save a System Account
		If theContact.IsSystemAccount Then Throw New ArgumentException("The Contact cannot be saved becuase it is marked as a system account")

		___BRDebug.Append($"Writing contact '{theContact.Name}' to db", DebugMode.Normal, DebugIndent.None)

		' Overwritten by the row count at the insert or update below; every failure before that
		' throws instead of returning, so this initial value is never returned on its own.
		Dim isUpdated As Boolean = True
		' One timestamp serves as both Created and LastModified on an insert, so a new row's two
		' dates are equal; it is taken as UTC before being stored.
		Dim actionTime = Now.ToUniversalTime
		' Captured before the new reference is read back, because that read makes the reference
		' non-zero and the audit event and metrics below still need to know this was a create.
		Dim isNew As Boolean = (theContact.Reference = 0)

		' A blank name is replaced on the caller's object itself, so the caller sees the stored
		' name after the call.
		If String.IsNullOrWhiteSpace(theContact.Name) Then theContact.Name = "Untitled Contact"

		If String.IsNullOrWhiteSpace(theContact.GUID.ToString) Then theContact.GUID = Guid.NewGuid

		Try

			Using cn = Await SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, silentMode)

				' Checked before any command is built, so no query runs without a connection.
				If cn Is Nothing Then
					Throw New ArgumentException("A new connection to the database could not be created")
				End If

				' Check that the LoginName is unique
				If Not theContact.AllowLogin Then
					' A contact that may not log in loses its login name; the uniqueness check is
					' then skipped and the column is written as an empty string.
					theContact.LoginName = Nothing
				End If

				If Not String.IsNullOrWhiteSpace(theContact.LoginName) Then
					' Excluding the contact's own reference lets an update keep its existing login
					' name; on an insert the reference is 0.
					Dim strSelect = "SELECT COUNT([Reference]) FROM [Contacts] WHERE [LoginName] = @LoginName AND [Reference] <> @Ref"

					Using selectCmd As New SqlClient.SqlCommand(strSelect, cn)

						selectCmd.Parameters.AddWithValue("@LoginName", theContact.LoginName)
						selectCmd.Parameters.AddWithValue("@Ref", theContact.Reference)

						Dim nCount = Await DatabaseFn.ExecuteScalarRetryAsync(selectCmd, 5, 250)
						' Any other row holding the same login name stops the save before anything
						' is written.
						If nCount > 0 Then Throw New DirectoryException("A Contact with the specified Username already exists")

					End Using

				End If

				Dim strSql As String

				' A reference of 0 marks an unsaved contact, so it is inserted; any other value
				' updates the row with that reference.
				If theContact.Reference = 0 Then

					' Insert
					strSql = "INSERT INTO [Contacts] (GUID,ExternalReference,Category,Name,Company,JobTitle,PhoneNumber1,PhoneNumber2,MobileNumber,"
					strSql = strSql & "FaxNumber,PhoneNumberKey,Email1,Email2,Email3,Address,Notes,LoginName,Password,UseADAccountName,ADAccountName,SecurityGroup,UseSecurityGroupDefaults,"
					strSql = strSql & "SoftwareAccount,Created,LastModified,AccessEndDate,LastNetworkName,Website1, Website2,"
					strSql = strSql & "PersonalToContact,LoginFlags,Status,EditHistory,UseLDAPAuth,LDAPUsername) "
					strSql = strSql & "VALUES (@GUID,@ExternalReference,@Category,@Name,@Company,@JobTitle,@PhoneNumber1,@PhoneNumber2,@MobileNumber,"
					strSql = strSql & "@FaxNumber,@PhoneNumberKey,@Email1,@Email2,@Email3,@Address,@Notes,@LoginName,@Password,@UseADAccountName,@ADAccountName,@SecurityGroup,@UseSecurityGroupDefaults,"
					strSql = strSql & "@SoftwareAccount,@Created,@LastModified,@AccessEndDate,@LastNetworkName,@Website1, @Website2,"
					strSql = strSql & "@PersonalToContact,@LoginFlags,@Status,@EditHistory,@UseLDAPAuth,@LDAPUsername)"

				Else

					' Update
					strSql = "UPDATE [Contacts] SET "
					' The update list has no Created column, so an existing row keeps its original
					' creation time.
					strSql = strSql + "GUID = @GUID,"
					strSql = strSql + "ExternalReference = @ExternalReference,"
					strSql = strSql + "Category = @Category,"
					strSql = strSql + "Name = @Name,"
					strSql = strSql + "Company = @Company,"
					strSql = strSql + "JobTitle = @JobTitle,"
					strSql = strSql + "PhoneNumber1 = @PhoneNumber1,"
					strSql = strSql + "PhoneNumber2 = @PhoneNumber2,"
					strSql = strSql + "MobileNumber = @MobileNumber,"
					strSql = strSql + "FaxNumber = @FaxNumber,"
					strSql = strSql + "PhoneNumberKey = @PhoneNumberKey,"
					strSql = strSql + "Email1 = @Email1,"
					strSql = strSql + "Email2 = @Email2,"
					strSql = strSql + "Email3 = @Email3,"
					strSql = strSql + "Address = @Address,"
					strSql = strSql + "Notes = @Notes,"
					strSql = strSql + "LoginName = @LoginName,"
					strSql = strSql + "Password = @Password,"
					strSql = strSql + "UseADAccountName=@UseADAccountName,"
					strSql = strSql + "ADAccountName=@ADAccountName,"
					strSql = strSql + "SecurityGroup = @SecurityGroup,"
					strSql = strSql + "UseSecurityGroupDefaults = @UseSecurityGroupDefaults,"
					strSql = strSql + "SoftwareAccount = @SoftwareAccount,"
					strSql = strSql + "LastModified = @LastModified,"
					strSql = strSql + "AccessEndDate = @AccessEndDate,"
					strSql = strSql + "LastNetworkName = @LastNetworkName,"
					strSql = strSql + "PersonalToContact = @PersonalToContact,"
					strSql = strSql + "LoginFlags = @LoginFlags,"
					strSql = strSql + "Status = @Status,"
					strSql = strSql + "EditHistory = @EditHistory, "
					strSql = strSql + "Website1 = @Website1, "
					strSql = strSql + "Website2 = @Website2, "
					strSql = strSql + "UseLDAPAuth = @UseLDAPAuth, "
					strSql = strSql + "LDAPUsername = @LDAPUsername "
					strSql = strSql + $" WHERE [Reference] = {theContact.Reference}"

				End If

				Using sqlCmd As New SqlClient.SqlCommand(strSql, cn)

					With sqlCmd.Parameters

						' The GUID is stored as upper-case text.
						.AddWithValue("@GUID", theContact.GUID.ToString.ToUpper)
						.AddWithValue("@ExternalReference", theContact.ExternalReference)
						.AddWithValue("@Category", theContact.Category)
						.AddWithValue("@Name", theContact.Name)
						.AddWithValue("@Company", theContact.CompanyName)
						.AddWithValue("@JobTitle", theContact.JobTitle)
						.AddWithValue("@PhoneNumber1", theContact.Telephone1)
						.AddWithValue("@PhoneNumber2", theContact.Telephone2)
						.AddWithValue("@MobileNumber", theContact.Mobile)
						.AddWithValue("@FaxNumber", theContact.Fax)
						.AddWithValue("@PhoneNumberKey", theContact.TelephoneNumberKey)
						.AddWithValue("@Email1", theContact.Email1)
						.AddWithValue("@Email2", theContact.Email2)
						.AddWithValue("@Email3", theContact.Email3)
						.AddWithValue("@Address", theContact.Address)
						.AddWithValue("@Notes", theContact.Notes)
						' A cleared login name is written as an empty string rather than NULL,
						' unlike the AD and LDAP names below.
						.AddWithValue("@LoginName", If(theContact.LoginName, ""))
						.AddWithValue("@Password", theContact.PasswordMd5)
						.AddWithValue("@UseADAccountName", theContact.UseADAccountName)
						' A blank AD account name is stored as NULL; otherwise the name is trimmed
						' first. LDAPUsername follows the same rule.
						.AddWithValue("@ADAccountName", If(Not String.IsNullOrWhiteSpace(theContact.ADAccountName), theContact.ADAccountName.Trim, DBNull.Value))
						.AddWithValue("@UseLDAPAuth", theContact.UseLDAPAuth)
						.AddWithValue("@LDAPUsername", If(Not String.IsNullOrWhiteSpace(theContact.LDAPUsername), theContact.LDAPUsername.Trim, DBNull.Value))
						.AddWithValue("@SecurityGroup", theContact.SecurityGroup)
						.AddWithValue("@UseSecurityGroupDefaults", theContact.UseSecurityGroupDefaults)
						.AddWithValue("@SoftwareAccount", theContact.IsSoftwareAccount)

						' @Created is added only for an insert, which is the only statement that
						' references it.
						If theContact.Reference = 0 Then
							' Insert
							theContact.CreateDateUtc = actionTime
							.AddWithValue("@Created", theContact.CreateDateUtc) ' <-- The UTC time
						End If

						theContact.LastModifiedDateUtc = actionTime
						.AddWithValue("@LastModified", theContact.LastModifiedDateUtc) ' <-- The UTC time

						' Nullable Date
						If theContact.AccessEndUtc > Date.MinValue Then
							.AddWithValue("@AccessEndDate", theContact.AccessEndUtc)
						Else
							.AddWithValue("@AccessEndDate", DBNull.Value)
						End If

						' Records the computer performing the save, not a property of the contact.
						.AddWithValue("@LastNetworkName", ComputerName)
						.AddWithValue("@PersonalToContact", theContact.PersonalToContact)

						' Each true login setting adds its enum member's value to Empty. For
						' example, a contact that can change its password and allows auto-login is
						' stored as Empty plus CanChangePassword plus AllowAutoLogin.
						Dim flags As Contact.LoginFlagsEnum = Contact.LoginFlagsEnum.Empty
						If theContact.LoginDisabled Then flags += Contact.LoginFlagsEnum.Disabled
						If theContact.LoginAllowAutoLogin Then flags += Contact.LoginFlagsEnum.AllowAutoLogin
						If theContact.LoginDisableMFA Then flags += Contact.LoginFlagsEnum.DisableMFA
						If theContact.LoginCanChangePassword Then flags += Contact.LoginFlagsEnum.CanChangePassword
						If theContact.LoginMustChangePassword Then flags += Contact.LoginFlagsEnum.MustChangePassword
						.AddWithValue("@LoginFlags", flags)

						' Status is written as 0 on every insert and update.
						.AddWithValue("@Status", 0)
						' Each save appends one more line to the existing edit history, so the
						' column keeps growing with every save.
						.AddWithValue("@EditHistory", $"{theContact.EditHistory}{DirectoryShared.CreateEditHistoryText()}{Environment.NewLine}")
						.AddWithValue("@Website1", theContact.Website1)
						.AddWithValue("@Website2", theContact.Website2)

					End With

					' A non-zero count of affected rows counts as saved. An update whose reference
					' matches no row affects zero rows, so the method returns False without
					' throwing.
					isUpdated = (Await DatabaseFn.ExecuteNonQueryRetryAsync(sqlCmd, 8, 250) <> 0)

					If isUpdated Then

						' If new then get the reference
						If theContact.Reference = 0 Then

							' The insert returns no key, so the new reference is read back by the
							' GUID that was just written.
							strSql = "SELECT [reference] FROM [Contacts] WHERE GUID = @Guid"
							Using selectCmd As New SqlCommand(strSql, cn)
								selectCmd.Parameters.AddWithValue("@Guid", theContact.GUID.ToString)
								theContact.Reference = CInt(Await selectCmd.ExecuteScalarAsync)
							End Using

						End If

					End If

					' Write Contact Permissions
					If isUpdated Then
						' WriteContactPermissionsAsync throws on a reference of 0, so it must run
						' after the new reference has been read back.
						Await WriteContactPermissionsAsync(theContact, silentMode)
					End If

					' Contact is saved so no longer edited
					If isUpdated Then

						' Marked unedited and ContactSaved raised only after the row and its
						' permissions are written; a permissions failure throws before this point,
						' leaving IsEdited unchanged.
						theContact.IsEdited = False
						RaiseEvent ContactSaved(Me, EventArgs.Empty)

					End If

				End Using

			End Using

		Catch ex As Exception
			' The exception passes to the caller unchanged, so a failed save adds no audit event
			' and tracks no metric.
			Throw
		End Try

		If isUpdated Then

			' Add event to the event log
			Dim anEvent = New EventItem(EventItem.EventCodes.ContactUpdated, If(isNew, EventItem.EventActionCodes.Created, EventItem.EventActionCodes.Modified)) With {
				.Notes = theContact.ToString,
				.Status = If(isUpdated, EventItem.DirectoryEventStatusEnum.Successful, EventItem.DirectoryEventStatusEnum.Failed),
				.IsSystemEvent = False
			}

			' The event is attributed to the logged-in user, not to the contact being saved; with
			' no user logged in, the contact reference is left unset.
			If _CurrentUser IsNot Nothing Then
				anEvent.ContactReference = _CurrentUser.Reference
			End If

			Await AddEventAsync(anEvent)

			If isNew Then
				' Uses the isNew value captured at the start, because the contact's reference is
				' no longer 0 by this point.
				MetricsWatcher.TrackEvent("ContactCreated")
			Else
				MetricsWatcher.TrackEvent("ContactEdited")
			End If

		End If

		___BRDebug.ExitMethod2(DebugMode.Normal, $"{isUpdated.ToString}")

		' True means the row was written and its permissions saved; False means the insert or
		' update affected no rows.
		Return isUpdated

	End Function

End Class
