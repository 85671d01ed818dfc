' Persists permission sets for contacts and security groups into the ContactPermissions and
' SecurityGroupPermissions tables. The contact path first folds the contact's directory
' permissions into its permissions collection. It then either clears every stored row for that
' contact or hands the collection to the internal writer. The security group path compares the
' stored list with the new one, deleting rows that dropped out and upserting the rest inside one
' transaction. Every failure is logged through Append and rethrown, so callers still see the
' original exception.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Transactions
Imports GaldeLio.Common5

Partial Public Class DirectoryDatabase
    Implements INotifyPropertyChanged
#Region "Contacts"

#Region "Permissions"

    ''' <summary>
    ''' Writes the Contact permissions, updating any existing records
    ''' </summary>
    ''' <param name="theContact">The Contact to write</param>
    Public Async Function WriteContactPermissionsAsync(theContact As Contact, silentMode As Boolean) As Task
        Try
            If theContact Is Nothing Then
                Throw New DirectoryException("Contact is null")
            End If
            ' A Reference of zero means the contact has no database row yet, so there is no key to
            ' attach permissions to.
            If theContact.Reference = 0 Then
                Throw New DirectoryException("Contact is not yet saved.")
            End If
            ' Syncing must happen before the emptiness check below, so the choice between clearing
            ' and writing reflects the latest directory permissions.
            theContact.DirectoryPermissions.SyncToPermissions(theContact.PermissionsCollection)

            'Remove all permissions if there are no permissions in the collection
            If theContact.PermissionsCollection Is Nothing OrElse theContact.PermissionsCollection.Items.Count = 0 Then
                Using theConnection As SqlConnection = Await SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, silentMode)
                    Using myCommand As New SqlCommand("DELETE FROM [ContactPermissions] WHERE ContactReference = @ContactRef", theConnection)
                        myCommand.Parameters.AddWithValue("@ContactRef", theContact.Reference)
                        ' The delete goes through the retry helper with 5 and 250 as its
                        ' arguments, whereas the commands in the security group method execute
                        ' once.
                        Await ExecuteNonQueryRetryAsync(myCommand, 5, 250)
                    End Using
                End Using
            Else
                If theContact.PermissionsCollection IsNot Nothing Then
                    ' A non-empty collection is passed on with the contact's key, and that method
                    ' decides how existing rows are updated.
                    Await WriteContactPermissionsInternalAsync(theContact.Reference, theContact.PermissionsCollection, silentMode)
                End If
            End If
        Catch ex As Exception
            Append($"Failed to write Contact permissions : {ex.Message}")
            ' Throw without an argument rethrows the same exception with its stack trace intact,
            ' after the message has been logged.
            Throw
        End Try
    End Function

#End Region 'Permissions
#End Region 'Contacts
#Region "Permissions"

#Region "SecurityGroups"

    ''' <summary>
    ''' Writes the Security Group permissions, updating any existing records
    ''' </summary>
    ''' <param name="securityGroupReference">The reference of the Security Group to write</param>
    ''' <param name="thePermissions">The permissions to write</param>
    Public Async Function WriteSecurityGroupPermissionsAsync(securityGroupReference As Integer, thePermissions As PermissionsList, Optional silentMode As Boolean = False) As Task
        Try
            ' Zero and negative references are rejected before any database work starts.
            If securityGroupReference <= 0 Then
                Throw New ArgumentException("Security Group reference must be greater than zero.")
            End If
            If thePermissions Is Nothing Then
                Throw New ArgumentException("Permissions must be non-null")
            End If
            ' The stored rows are read before the transaction scope opens, so the comparison below
            ' uses the state as of this read.
            Dim currentPermissions As PermissionsList = Await ReadSecurityGroupPermissionsAsync(securityGroupReference, silentMode)
            'Perform the updates using a database transaction
            Try
                Using databaseTransaction As TransactionScope = CreateTransactionScope(Transactions.IsolationLevel.ReadCommitted)
                    ' Opening the connection inside the scope enlists it in the ambient
                    ' transaction, so the deletes and upserts commit or roll back together.
                    Using theConnection As SqlConnection = Await SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, silentMode)
                        If currentPermissions IsNot Nothing Then
                            'Remove permission items that do not exist in the new list
                            For Each item As Permission In currentPermissions.Items
                                ' Rows are matched only on the pair of area and permission id,
                                ' ignoring Data, so a row whose Data changed is kept here and
                                ' updated later. Example: stored (1,A),(1,B) and new (1,B),(2,C)
                                ' deletes only (1,A).
                                If thePermissions.Items.Any(Function(p) p.AppAreaId = item.AppAreaId AndAlso p.PermissionId = item.PermissionId) Then
                                    Continue For
                                End If
                                Dim deleteCommand As String = "DELETE FROM SecurityGroupPermissions WHERE SecurityGroupReference = @SecurityGroupReference AND ApplicationAreaId=@ApplicationAreaId AND PermissionId=@PermissionId"
                                Using myCommand As New SqlCommand(deleteCommand, theConnection)
                                    myCommand.Parameters.AddWithValue("@SecurityGroupReference", securityGroupReference)
                                    myCommand.Parameters.AddWithValue("@ApplicationAreaId", item.AppAreaId)
                                    myCommand.Parameters.AddWithValue("@PermissionId", item.PermissionId)
                                    Await myCommand.ExecuteNonQueryAsync
                                End Using
                            Next
                        End If
                        'Add/update the new permissions
                        For Each item As Permission In thePermissions.Items
                            ' Each row is keyed by group, area and permission; continuing the
                            ' example, (1,B) takes the UPDATE branch with its new Data and (2,C)
                            ' takes the INSERT branch.
                            Dim writeCommand As String = "IF EXISTS(SELECT PermissionId FROM SecurityGroupPermissions 
                    WHERE SecurityGroupReference = @GroupRef AND ApplicationAreaId=@ApplicationAreaId AND PermissionId=@PermissionId) 
                    UPDATE SecurityGroupPermissions SET Data = @Data WHERE SecurityGroupReference = @GroupRef AND ApplicationAreaId=@ApplicationAreaId AND PermissionId=@PermissionId 
                    ELSE 
                    INSERT INTO SecurityGroupPermissions (SecurityGroupReference,ApplicationAreaId, PermissionId, Data) VALUES (@GroupRef,@ApplicationAreaId, @PermissionId, @Data)"
                            Using myCommand As New SqlCommand(writeCommand, theConnection)
                                With myCommand.Parameters
                                    .AddWithValue("@ApplicationAreaId", item.AppAreaId)
                                    .AddWithValue("@PermissionId", item.PermissionId)
                                    .AddWithValue("@GroupRef", securityGroupReference)
                                    .AddWithValue("@Data", item.Data)
                                End With
                                Await myCommand.ExecuteNonQueryAsync
                            End Using
                        Next
                    End Using
                    ' Complete is reached only if every command succeeded; if an exception skips
                    ' it, disposing the scope rolls all changes back.
                    databaseTransaction.Complete()
                End Using
            Catch ex As Exception
                ' A failure here is logged once by this handler and again by the outer handler
                ' after the rethrow.
                Append($"Failed to create a database transaction to write the Security Group permissions : {ex.Message}")
                Throw
            End Try
        Catch ex As Exception
            Append($"Failed to write Security Group permissions : {ex.Message}")
            Throw
        End Try
    End Function

#End Region 'SecurityGroups

#End Region 'Permissions
End Class
