' Shows the directory settings dialog and, when it is accepted with edits, saves the general,
' sign-in, MFA and LDAP settings along with the security group changes to the Directory database.
' The current settings and every security group, with its permissions, are read into a
' DirectorySettingsViewModel before the DirectorySettingsWindow opens. After the dialog closes,
' the setting values are written one by one. Group deletes, inserts and updates run together in
' one TransactionScope, and group permissions are written afterwards outside it. The settings are
' read again at the end so that this object reflects what was stored.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.Common5.SqlClientFn
Imports GaldeLio.Common5.General
Imports GaldeLio.Common5.ModGeneral
Imports System.Transactions
Imports System.ComponentModel
Imports System.Data.Common
Imports System.DirectoryServices.AccountManagement
Imports System.DirectoryServices
Imports System.DirectoryServices.Protocols


Partial Public Class DirectoryDatabase
	Implements INotifyPropertyChanged

#Region "Settings Window"
	''' <summary>
	''' The caller receives True only when the dialog was accepted and the write path did not fail
	''' at one of the points that return False or clear settingsChanged. The caller's
	''' editPermissionsDelegate is handed to the window unchanged.
	''' </summary>
	Public Async Function ShowSettingsAsync(parentElement As FrameworkElement, editPermissionsDelegate As DirectorySettingsWindow.EditPermissionDelegate) As Task(Of Boolean)


		' The settings are read first so that the view model built on the next line starts from
		' the stored values, not from values left over from an earlier session.
		ReadSettings()

		Dim viewModel As New DirectorySettingsViewModel(Me)


		' Populate the security groups
		Dim securityGroupViewModels As New TrulyObservableCollection(Of SecurityGroupViewModel)
		For Each securityGroup As SecurityGroup In Await ReadSecurityGroupsAsync()
			Dim sgvm As New SecurityGroupViewModel(securityGroup)
			Try
				' If a group's permissions cannot be read, the error is dropped and the group is
				' still listed. GroupPermissions keeps whatever value the constructor gave it, so
				' the Nothing check at the end may skip the permission write for that group.
				sgvm.GroupPermissions = Await ReadSecurityGroupPermissionsAsync(securityGroup.Reference)
			Catch ex As Exception

			End Try
			securityGroupViewModels.Add(sgvm)
		Next
		viewModel.SecurityGroups = securityGroupViewModels

		Dim window As New DirectorySettingsWindow
		window.EditPermissionsDelegate = editPermissionsDelegate
		window.ViewModel = viewModel

		HelperWpf.CenterOverElement(window, parentElement)

		Dim settingsChanged As Boolean = window.ShowDialog()
		If settingsChanged = True Then

			' An accepted dialog with no edits writes nothing, but the settings are still re-read
			' below.
			If viewModel.IsEdited = True Then
				' Write the security group changes
				Dim saveContacts As Boolean

				' The transaction is opened only when at least one group was deleted, added or
				' edited. For example, when only the company name changed, saveContacts stays
				' False and just the setting writes run.
				If viewModel.DeletedSecurityGroups.Count > 0 Then
					saveContacts = True
				End If
				If saveContacts = False Then
					For Each securityGroup As SecurityGroupViewModel In viewModel.SecurityGroups
						If securityGroup.IsNew = True Then
							saveContacts = True
							Exit For
						ElseIf securityGroup.IsEdited = True Then
							saveContacts = True
							Exit For
						End If
					Next
				End If

				' Write the database settings
				Try
					Using connection As SqlConnection = Await SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName)
						' A missing connection is raised here so that it reaches the outer
						' handler, which logs it and turns the result into False.
						If connection Is Nothing Then Throw New ArgumentException("A new connection to the database could not be created")

						' These setting writes run on the plain connection before any transaction
						' exists, so they stay stored even if the group transaction later rolls
						' back.
						DatabaseFn.WriteSettingToDatabase(connection, "General.CompanyName", viewModel.Model.CompanyName)

						DatabaseFn.WriteSettingToDatabase(connection, "Contacts.AutoCreateUsers", viewModel.Model.AutomaticallyAddUsers, True)
						DatabaseFn.WriteSettingToDatabase(connection, "Contacts.AllowBlankPasswords", viewModel.Model.AllowBlankPasswords, True)
						DatabaseFn.WriteSettingToDatabase(connection, "Contacts.AllowLoginViaEmailAddress", viewModel.Model.AllowLoginViaEmailAddress)

						DatabaseFn.WriteSettingToDatabase(connection, "Contacts.IsMFAEnabled", viewModel.Model.IsMFAEnabled)
						DatabaseFn.WriteSettingToDatabase(connection, "Contacts.IsMFAEnabledLocalAuth", viewModel.Model.IsMFAEnabledLocalAuth)
						DatabaseFn.WriteSettingToDatabase(connection, "Contacts.IsMFAEnabledRemoteAuth", viewModel.Model.IsMFAEnabledRemoteAuth)


						DatabaseFn.WriteSettingToDatabase(connection, "Contacts.IsLDAPEnabled", viewModel.Model.IsLDAPEnabled)
						DatabaseFn.WriteSettingToDatabase(connection, "Contacts.LDAPRoot", viewModel.Model.LDAPRoot)
						DatabaseFn.WriteSettingToDatabase(connection, "Contacts.LDAPHost", viewModel.Model.LDAPHost)
						DatabaseFn.WriteSettingToDatabase(connection, "Contacts.LDAPPort", viewModel.Model.LDAPPort, 389)

						If saveContacts = True Then

							Try
								Using transaction As TransactionScope = DatabaseFn.CreateTransactionScope(System.Transactions.IsolationLevel.ReadCommitted)
									' The connection was opened before the scope was created, so
									' it has to be enlisted explicitly. Otherwise the group
									' commands would run outside the transaction and would not be
									' rolled back.
									connection.EnlistTransaction(System.Transactions.Transaction.Current)

									' Write deleted Security Groups
									For Each securityGroup As SecurityGroupViewModel In viewModel.DeletedSecurityGroups
										Try
											Using sqlCommand As New SqlCommand("DELETE FROM [SecurityGroups] WHERE [Reference] = @Reference", connection)
												sqlCommand.Parameters.AddWithValue("@Reference", securityGroup.Model.Reference)
												Await sqlCommand.ExecuteNonQueryAsync()
											End Using

											Using sqlCommand As New SqlCommand("DELETE FROM [SecurityGroupPermissions] WHERE [SecurityGroupReference] = @Reference", connection)
												sqlCommand.Parameters.AddWithValue("@Reference", securityGroup.Model.Reference)
												Await sqlCommand.ExecuteNonQueryAsync()
											End Using

											' Delete the existing Permissions
											Using sqlCommand As New SqlCommand("DELETE FROM [Permissions] WHERE [ContactReference] = @Reference", connection)
												' A group's permission rows are keyed by its
												' reference negated, so group 4 is matched as
												' ContactReference -4.
												sqlCommand.Parameters.AddWithValue("@Reference", securityGroup.Model.Reference * -1)
												Await sqlCommand.ExecuteNonQueryAsync()
											End Using


										Catch ex As Exception
											Dim debugMessage As String

											debugMessage = String.Format("Failed to delete Security Group : {0}", ex.Message)
											Debug.Append(debugMessage)
											' The rethrow ends the whole loop. The scope is then
											' disposed without Complete, which rolls back every
											' group statement, and the handler near the end of the
											' transaction block returns False.
											Throw
										End Try

									Next

									' Write new and edited Security Groups
									For Each securityGroup As SecurityGroupViewModel In viewModel.SecurityGroups
										Try

											If securityGroup.IsNew = True Then

												Dim maxReference As Integer
												' The reference is worked out again for each new
												' group on the same enlisted connection, so the
												' select sees earlier inserts. For example, with a
												' stored maximum of 5, two new groups get 6 and then
												' 7.
												Using cmd As New SqlCommand("SELECT MAX(Reference) FROM [SecurityGroups]", connection)
													Dim result = Await cmd.ExecuteScalarRetryAsync(8)
													' An empty table gives DBNull, so the first group
													' gets reference 1.
													If IsDBNull(result) = True Then
														maxReference = 1
													Else
														maxReference = CInt(ToRange(Val(result), 1, Integer.MaxValue) + 1)
													End If
												End Using


												Using sqlCommand As New SqlCommand("INSERT INTO [SecurityGroups] (Reference,ParentReference,SortKey,Description) VALUES (@Reference,@ParentReference,@SortKey,@Description)", connection)

													With sqlCommand.Parameters
														.AddWithValue("@Reference", maxReference)
														' ParentReference and SortKey are always written as
														' 0, and the update at the next branch also resets
														' them to 0.
														.AddWithValue("@ParentReference", 0)
														.AddWithValue("@SortKey", 0)
														.AddWithValue("@Description", securityGroup.Model.Description)
													End With

													Await sqlCommand.ExecuteNonQueryAsync()
												End Using

												' The generated reference is stored back on the
												' model so that the permission write after the
												' transaction uses the new row's key.
												securityGroup.Model.Reference = maxReference

											ElseIf securityGroup.IsEdited = True Then

												Using sqlCommand As New SqlCommand("UPDATE [SecurityGroups] SET ParentReference=@ParentReference,SortKey=@SortKey,Description=@Description WHERE Reference = @Reference", connection)

													With sqlCommand.Parameters
														.AddWithValue("@Reference", securityGroup.Model.Reference)
														.AddWithValue("@ParentReference", 0)
														.AddWithValue("@SortKey", 0)
														.AddWithValue("@Description", securityGroup.Model.Description)
													End With

													Await sqlCommand.ExecuteNonQueryAsync()
												End Using

											End If

										Catch ex As Exception
											Dim debugMessage As String

											debugMessage = String.Format("Failed to write Security Group : {0}", ex.Message)
											Debug.Append(debugMessage)
										End Try
									Next

									Try

										' The write loop above logs and swallows per-group failures, so
										' the scope still completes and keeps whatever statements
										' did succeed.
										transaction.Complete()

									Catch ex As Exception
										' When Complete throws, this path returns before the final
										' ReadSettings.
										ReportError("updating the Security Groups in the Directory database", ex)
										ExitMethod("failed")

										Return False
									End Try
								End Using

							Catch ex As Exception
								ReportError("creating a transaction to save the database settings ", ex)
								ExitMethod("Failed")


								Return False
							End Try
						End If


						' Permissions are written per group outside the transaction. A failure for
						' one group is logged and the loop moves on to the next group.
						For Each securityGroup As SecurityGroupViewModel In viewModel.SecurityGroups
							Try
								' Write the Security Group Permissions
								If securityGroup.GroupPermissions Is Nothing = False Then
									Await WriteSecurityGroupPermissionsAsync(securityGroup.Model.Reference, securityGroup.GroupPermissions)
								End If

							Catch ex As Exception
								Dim debugMessage As String

								debugMessage = String.Format("Failed to write Security Group permissions : {0}", ex.Message)
								Debug.Append(debugMessage)
							End Try
						Next

					End Using


				Catch ex As Exception
					Dim debugMessage As String

					debugMessage = String.Format("Failed to write settings : {0}", ex.Message)
					Debug.Append(debugMessage)
					' Any failure that escapes to here, including the missing connection, makes
					' the method return False.
					settingsChanged = False
				End Try

			End If
		End If

		' On every path that reaches this point, including a cancelled dialog, the settings are
		' reloaded next, so values kept by this object always match the database afterwards.
		window = Nothing

		' Update the settings
		ReadSettings()

		' This is the dialog's own result; database write failures above are only logged, except
		' in the transaction block and when the database cannot be reached or the writes throw
		' outside their own handlers, which give False.
		Return settingsChanged
	End Function
#End Region

End Class
