' Removes directory records. A category is deleted only after checks for null, the root,
' sub-categories and assigned contacts. A contact is deleted together with its permission and
' preference rows inside one transaction. Both methods open a connection through
' SqlConnectionSettings for DatabaseName, write entry and exit markers to the debug trace, and
' track a metric only when a row was actually removed. Failures are traced and rethrown.
Imports System.ComponentModel
Imports System.Data.SqlClient

Imports GaldeLio.Common5

Partial Public Class DirectoryDatabase
    Implements INotifyPropertyChanged

#Region "Methods"

#Region "Categories"

    ''' <summary>
    ''' Deletes the Category identified by the <paramref name="theCategory"/>
    ''' </summary>
    ''' <param name="theCategory">The Category to delete</param>
    ''' <param name="silentMode">If set, silence error messages</param>
    ''' <returns>True if Category was removed, otherwise False</returns>
    ''' <exception cref="DirectoryException">thrown if Category could not be deleted</exception>
    Public Async Function DeleteCategoryAsync(theCategory As Category, silentMode As Boolean) As Task(Of Boolean)
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")

        ' A missing category counts as already gone, so the caller gets True without touching the
        ' database.
        If theCategory Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Category is null")
            Return True
        End If

        ' References of zero or below identify the root category, which must always remain.
        If theCategory.Reference <= 0 Then
            Throw New DirectoryException("You cannot delete the root Category.")
        End If

        ' Count is used as the condition, so any non-zero number of child categories blocks the
        ' deletion.
        If theCategory.Categories.Count Then
            Throw New DirectoryException("You cannot delete a Category that has sub-Categories.")
        End If

        Dim wasDeleted As Boolean
        Try

            Using connection = Await SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, silentMode)
                ' Contacts still assigned to this category would be left pointing at nothing, so
                ' they are counted first and any positive count aborts with a message naming it.
                Using command = New SqlCommand("SELECT COUNT([Reference]) FROM [Contacts] WHERE [Category] = @Reference", connection)
                    command.Parameters.AddWithValue("@Reference", theCategory.Reference)
                    Dim userCount = CInt(Await command.ExecuteScalarRetryAsync(5, 250))
                    If userCount > 0 Then
                        Throw New DirectoryException(String.Format("This Category cannot be deleted as there are {0} users assigned to it.", userCount))
                    End If
                End Using

                Using command = New SqlCommand("DELETE FROM [ContactCategories] WHERE [Reference] = @Reference", connection)
                    command.Parameters.AddWithValue("@Reference", theCategory.Reference)
                    ' Success means exactly one row was affected; zero rows, for example when the
                    ' category is already gone, yields False.
                    wasDeleted = (Await command.ExecuteNonQueryRetryAsync(5, 250) = 1)
                End Using
            End Using

            ' Raised whether or not a row was removed, so listeners can refresh their category
            ' lists.
            RaiseEvent ContactCategoriesChanged(Me, EventArgs.Empty)

        Catch e As Exception
            ___BRDebug.Append(String.Format("Failed to delete category : {0}", e.Message), DebugMode.Normal, DebugIndent.None)
            ' Rethrowing keeps the original stack, and the Finally block still writes the exit
            ' trace.
            Throw
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Normal, "")
        End Try

        ' The metric is tracked after the Try block, so a thrown exception never records a
        ' deletion.
        If wasDeleted Then
            MetricsWatcher.TrackEvent("CategoryDeleted")
        End If

        Return wasDeleted

    End Function


#End Region

#Region "Contact"

    ''' <summary>
    ''' Deletes the <see cref="Contact"/> identified by the contactReference reference from the database
    ''' </summary>
    ''' <param name="reference">The references of the <see cref="Contact"/> to be removed from the database</param>
    ''' <param name="silentMode">Specifies whether exceptions are displayed to the user or not</param>
    ''' <returns>True if the account was deleted, False otherwise</returns>
    Public Async Function DeleteContactAsync(reference As Integer, silentMode As Boolean) As Task(Of Boolean)
        ___BRDebug.EnterMethod2(DebugMode.Normal, $"Reference = {reference}")
        ' A non-positive reference cannot name a stored contact, so the call returns False without
        ' writing an audit event.
        If reference <= 0 Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Reference not set")
            Return False
        End If

        Dim wasDeleted = True
        Dim theUser As Contact
        Dim theTransaction As SqlTransaction = Nothing
        Try
            Using connection = Await SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, silentMode)
                ' The contact is read before anything is deleted so the audit notes can still
                ' describe it afterwards.
                theUser = Await ReadContactAsync(reference, silentMode)
                theTransaction = connection.BeginTransaction
                Using command = New SqlCommand
                    command.Connection = connection
                    command.Transaction = theTransaction
                    ' One command and one parameter are reused for all four statements, with only
                    ' CommandText changing, so every delete targets the same reference within the
                    ' transaction.
                    command.Parameters.AddWithValue("@Reference", reference)

                    ' delete the User from the database
                    command.CommandText = "DELETE FROM [Contacts] WHERE [Reference] = @Reference"
                    ' Only the Contacts delete decides the result; the later deletes may affect
                    ' zero rows without changing it.
                    wasDeleted = (Await command.ExecuteNonQueryAsync > 0)

                    command.CommandText = "DELETE FROM [ContactPermissions] WHERE [ContactReference] = @Reference"
                    Await command.ExecuteNonQueryAsync

                    command.CommandText = "DELETE FROM [Preferences] WHERE [ContactReference] = @Reference"
                    Await command.ExecuteNonQueryAsync

                    command.CommandText = "DELETE FROM [Permissions] WHERE [ContactReference] = @Reference"
                    Await command.ExecuteNonQueryAsync

                    ' Committing only after all four statements makes the removal all-or-nothing.
                    theTransaction.Commit()
                End Using

            End Using
        Catch e As Exception
            ___BRDebug.Append(String.Format("Failed to delete contact : {0}", e.Message), DebugMode.Normal, DebugIndent.None)
            wasDeleted = False
            ' A rollback failure is only traced, so the original exception is the one rethrown.
            Try
                theTransaction.Rollback()

            Catch ex As Exception
                ___BRDebug.Append(String.Format("Failed to rollback transaction : {0}", ex.Message), DebugMode.Normal, DebugIndent.None)
            End Try
            Throw
        End Try

        ' The audit entry is reached only when no exception escaped, and it records the acting
        ' user when one is set.
        Dim item As New EventItem With {
                .EventId = EventItem.DirectoryEventEnum.DeleteContact,
                .ApplicationAreaId = EventItem.DirectoryApplicationAreaEnum.Contact
                }
        If _CurrentUser IsNot Nothing Then
            item.ContactReference = _CurrentUser.Reference
        End If
        ' Without a readable contact the notes fall back to the bare reference, such as
        ' "Reference: 42"; otherwise they hold the contact's text plus its login name when
        ' present.
        If theUser Is Nothing Then
            item.Notes = $"Reference: {reference}"
        Else
            item.Notes = theUser.ToString
            If Not String.IsNullOrWhiteSpace(theUser.LoginName) Then
                item.Notes &= $" - Login: '{theUser.LoginName}'"
            End If
        End If
        ' Failure here means the Contacts delete matched no row, since exceptions leave the method
        ' before this point.
        item.Status = If(wasDeleted, EventItem.DirectoryEventStatusEnum.Success, EventItem.DirectoryEventStatusEnum.Failure)
        Await AddEventAsync(item)

        If wasDeleted Then
            MetricsWatcher.TrackEvent("ContactDeleted")
            ' The event carries the deleted reference but no contact object.
            RaiseEvent ContactDeleted(Me, New DirectoryEventArgs(Nothing, reference))
        End If

        ___BRDebug.ExitMethod2(DebugMode.Normal, "")

        Return wasDeleted

    End Function

#End Region

#End Region

End Class
