' Keeps a contact's rows in the ContactPermissions table in line with a given permission list, and
' reads contact reference and name pairs. The write path first reads the contact's current
' permissions. It then opens a read-committed transaction scope and deletes the stored rows that
' are no longer wanted. Next it upserts each personal permission and each inherited permission
' from the always-written set. All of these commands run on one connection, and they are committed
' only when the scope completes. The read path logs its errors instead of throwing, so it always
' returns a list.
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Services
Imports DevComponents.WpfRibbon
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.DirectoryServices
Imports System.Drawing
Imports System.Net.Mail
Imports System.Security.AccessControl
Imports System.Security.Permissions
Imports System.Transactions
Partial Public Class DirectoryDatabase
    Implements INotifyPropertyChanged


#Region "Write Permissions"

    ''' <summary>
    ''' Write all contact specific perimssions.
    ''' </summary>
    Private Async Function WriteContactPermissionsInternalAsync(ByVal contactReference As Integer, ByVal thePermissions As PermissionsList, ByVal silentMode As Boolean) As Task

        Try
            ' A zero or negative reference means the contact has no stored row yet, so nothing
            ' touches the database; the outer catch logs this exception and rethrows it.
            If contactReference <= 0 Then
                Throw New ArgumentException("Contact must be saved first.")
            End If

            ' The current rows are read before the transaction scope opens, so this read is not
            ' part of that transaction.
            Dim currentPermissions As PermissionsList = Await ReadContactPermissionsAsync(contactReference, silentMode)

            Try
                ' If any command below throws, Complete is skipped, and disposing the scope rolls
                ' back every delete and write made so far.
                Using scope As TransactionScope = DatabaseFn.CreateTransactionScope(System.Transactions.IsolationLevel.ReadCommitted)

                    ' The connection is obtained inside the scope so that it can enlist in the
                    ' ambient transaction.
                    Using conn As SqlConnection = Await SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, silentMode)

                        If currentPermissions IsNot Nothing Then
                            For Each existing As Permission In currentPermissions.Items

                                ' A stored row is deleted when the new list is Nothing, when no
                                ' new item has the same AppAreaId and PermissionId, or when the
                                ' matching item is inherited from a security group. For example, a
                                ' stored (3, 7) with an inherited (3, 7) in the new list is
                                ' deleted; if the (3, 7) is personal, the row stays and its Data
                                ' is updated below.
                                Dim deletePermission As Boolean = False

                                If thePermissions Is Nothing Then
                                    deletePermission = True
                                Else
                                    Dim match As Permission = thePermissions.Items.FirstOrDefault(Function(p) p.AppAreaId = existing.AppAreaId AndAlso p.PermissionId = existing.PermissionId)
                                    If match IsNot Nothing Then
                                        If match.IsInheritedFromSecurityGroup Then
                                            deletePermission = True
                                        End If
                                    Else
                                        deletePermission = True
                                    End If
                                End If

                                If deletePermission Then
                                    Dim deleteSql As String = "DELETE FROM ContactPermissions WHERE ContactReference = @ContactReference AND ApplicationAreaId=@ApplicationAreaId AND PermissionId=@PermissionId"
                                    Using deleteCmd As New SqlCommand(deleteSql, conn)
                                        deleteCmd.Parameters.AddWithValue("@ContactReference", contactReference)
                                        deleteCmd.Parameters.AddWithValue("@ApplicationAreaId", existing.AppAreaId)
                                        deleteCmd.Parameters.AddWithValue("@PermissionId", existing.PermissionId)
                                        Await deleteCmd.ExecuteNonQueryAsync()
                                    End Using
                                End If
                            Next
                        End If

                        ' Holds (AppAreaId, PermissionId) tuples; Contains works on them because
                        ' Tuple compares its items by value.
                        Dim alwaysWritten = GetAlwaysWrittenPersonalPermissions()

                        If thePermissions IsNot Nothing Then
                            ' Writes only personal permissions plus inherited ones in the
                            ' always-written set, so an inherited row deleted above can be
                            ' inserted again here.
                            For Each perm As Permission In thePermissions.Items.Where(Function(p) Not p.IsInheritedFromSecurityGroup OrElse alwaysWritten.Contains(Tuple.Create(p.AppAreaId, p.PermissionId)))

                                ' Updates Data when a row for this contact, area and permission
                                ' already exists, and inserts one otherwise, so repeated saves do
                                ' not add duplicate keys.
                                Dim writeSql As String = "IF EXISTS(SELECT PermissionId FROM ContactPermissions " & vbCrLf &
                                    "                    WHERE ContactReference = @ContactReference AND ApplicationAreaId=@ApplicationAreaId AND PermissionId=@PermissionId) " & vbCrLf &
                                    "                    UPDATE ContactPermissions SET Data = @Data WHERE ContactReference = @ContactReference AND ApplicationAreaId=@ApplicationAreaId AND PermissionId=@PermissionId " & vbCrLf &
                                    "                    ELSE " & vbCrLf &
                                    "                    INSERT INTO ContactPermissions (ContactReference,ApplicationAreaId, PermissionId, Data) VALUES (@ContactReference,@ApplicationAreaId, @PermissionId, @Data)"

                                Using writeCmd As New SqlCommand(writeSql, conn)
                                    With writeCmd.Parameters
                                        .AddWithValue("@ApplicationAreaId", perm.AppAreaId)
                                        .AddWithValue("@PermissionId", perm.PermissionId)
                                        .AddWithValue("@ContactReference", contactReference)
                                        .AddWithValue("@Data", perm.Data)
                                    End With
                                    Dim rowsAffected As Integer = Await writeCmd.ExecuteNonQueryAsync()
                                End Using
                            Next
                        End If

                    End Using

                    ' Commits only after every delete and upsert has succeeded and the connection
                    ' has been disposed.
                    scope.Complete()
                End Using

            Catch ex As System.Exception
                Throw
            End Try

        Catch ex As System.Exception
            ' The failure is logged and then rethrown, so the caller still sees the error.
            Debug.Append(String.Format("Failed to write Contact Specific permissions : {0}", ex.Message), DebugMode.Normal)
            Throw
        End Try

    End Function

#End Region

#Region "CRM Contacts"

    ''' <summary>
    ''' Returns the (Reference, Name) pair of every contact, ordered by name.
    ''' </summary>
    Public Async Function ReadContactNamesAsync(ByVal silentMode As Boolean) As Task(Of List(Of KeyValuePair(Of Integer, String)))

        Dim res As New List(Of KeyValuePair(Of Integer, String))

        Try
            Using conn As SqlConnection = Await SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, silentMode)

                Using select1 As New SqlCommand("SELECT [Reference],[Name] FROM [Contacts] ORDER BY [Name]", conn)

                    Using rdr As SqlDataReader = Await select1.ExecuteReaderAsync()
                        Do While Await rdr.ReadAsync
                            ' The Reference column is converted implicitly to Integer, and
                            ' concatenating with an empty string turns the Name value into a
                            ' string.
                            res.Add(New KeyValuePair(Of Integer, String)(rdr("Reference"), rdr("Name") & ""))
                        Loop
                    End Using
                End Using
            End Using

        Catch ex As System.Exception
            ' The exception is swallowed here, so the caller gets only the pairs read before the
            ' failure, which may be an empty list.
            Debug.Append(String.Format("Failed to read contact names : {0}", ex.Message), DebugMode.Normal)
        End Try

        Return res
    End Function

#End Region

End Class
