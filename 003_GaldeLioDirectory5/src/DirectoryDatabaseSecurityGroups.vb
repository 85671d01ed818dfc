' Saves a security group to the SecurityGroups table. It inserts the group when its Reference is 0
' and updates the matching row when the Reference is positive, then tracks a metric and raises
' SecurityGroupsChanged. The caller gets a new SecurityGroup copied from the input, with Reference
' set to the allocated number after a successful insert. A negative Reference skips the database,
' the metric and the event, and returns the copy unchanged.
Imports System.Data.SqlClient
Imports GaldeLio.Common5.SharedDatabaseConnectionSettings
Imports GaldeLio.Common5.SqlClient.Retry

Partial Public Class DirectoryDatabase

    Public Async Function WriteSecurityGroupAsync(group As SecurityGroup, silentMode As Boolean) As Task(Of SecurityGroup)
        ' Copying into result leaves the caller's group untouched. A Nothing group fails here,
        ' before the Try, so that exception does reach the caller.
        Dim result As New SecurityGroup With {
            .Description = group.Description,
            .Reference = group.Reference,
            .ParentReference = group.ParentReference,
            .SortKey = group.SortKey
        }
        ' Exceptions are not passed on; the caller gets Nothing when the save fails.
        Try
            If group.Reference > -1 Then
                Using theConnection As SqlConnection = Await SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, 4, silentMode)
                    If group.Reference = 0 Then
                        Dim maxRef As Integer
                        ' The new Reference is one past the current maximum, so a maximum of 7
                        ' gives 8. On an empty table MAX yields NULL, the scalar is DBNull,
                        ' IsNumeric fails and 1 is used.
                        Dim maxSelectCommand As New SqlCommand("SELECT MAX([Reference]) + 1 FROM [SecurityGroups]", theConnection)
                        Using maxSelectCommand
                            Dim maxResult As Object = Await maxSelectCommand.ExecuteScalarAsync
                            maxRef = If(IsNumeric(maxResult), CInt(maxResult), 1)
                        End Using
                        Dim insert As New SqlCommand("INSERT INTO [SecurityGroups] ([Reference],[ParentReference],[SortKey],[Description]) VALUES (@Reference, @ParentReference, @SortKey, @Description)", theConnection)
                        Using insert
                            insert.Parameters.AddWithValue("@Reference", maxRef)
                            insert.Parameters.AddWithValue("@ParentReference", group.ParentReference)
                            insert.Parameters.AddWithValue("@SortKey", group.SortKey)
                            insert.Parameters.AddWithValue("@Description", group.Description)
                            Dim iResult As Integer = Await insert.ExecuteNonQueryAsync
                            If iResult > 0 Then
                                result.Reference = maxRef
                            End If
                        End Using
                        ' The metric and the later change event fire even when the insert reported
                        ' zero rows, in which case result keeps Reference 0.
                        MetricsWatcher.TrackEvent("SecurityGroupCreated")
                    Else
                        'update, values known
                        Dim updateSql As String
                        updateSql = "UPDATE [SecurityGroups] SET Description = @Description, ParentReference = @ParentReference, SortKey = @SortKey WHERE Reference = @Reference"

                        Dim SP As New SqlCommand(updateSql, theConnection)
                        Using SP
                            SP.Parameters.AddWithValue("@Reference", group.Reference)
                            SP.Parameters.AddWithValue("@ParentReference", group.ParentReference)
                            SP.Parameters.AddWithValue("@SortKey", group.SortKey)
                            SP.Parameters.AddWithValue("@description", group.Description)
                            ' Rows affected are not checked, so updating a Reference that matches
                            ' no row still counts as edited.
                            Await SP.ExecuteNonQueryAsync()
                        End Using
                        MetricsWatcher.TrackEvent("SecurityGroupEdited")
                    End If
                    ' This is raised inside the connection's Using after either branch, so
                    ' listeners hear of a save only when the write did not throw.
                    RaiseEvent SecurityGroupsChanged(Me, EventArgs.Empty)
                End Using
            End If
        Catch
            result = Nothing
        End Try
        Return result
    End Function


End Class
