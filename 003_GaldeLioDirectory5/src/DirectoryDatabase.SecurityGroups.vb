' Reads security groups with their member counts, and looks up a contact's name by login, from the
' directory database named by DatabaseName. Each method opens its own connection through
' SqlConnectionSettings.GetDatabaseConnectionAsync and runs a parameterized query, with Using
' blocks disposing the connection, command and reader. The group readers swallow errors and return
' Nothing or a possibly partial list, while the name lookup logs and rethrows. An outer
' Try/Finally pairs every EnterMethod2 trace with its ExitMethod2 call, even when an exception
' escapes.
Imports GaldeLio.Common5
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient

Partial Public Class DirectoryDatabase
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "Read"

#Region "Security Groups"
    ''' <summary>
    ''' The LEFT JOIN keeps a group with no contacts, and COUNT(Contacts.Reference) then yields 0
    ''' because it counts only non-null values. So a group with three contacts gives MemberCount 3,
    ''' and an empty group gives 0. The result is Nothing when no group has that reference or when
    ''' the read fails.
    ''' </summary>
    Friend Async Function ReadSecurityGroupAsync(ByVal reference As Integer, ByVal silentMode As Boolean) As Task(Of SecurityGroup)
        ___BRDebug.EnterMethod2(DebugMode.Normal, "", "ReadSecurityGroupAsync", "D:\Developer\Repos\Directory5\Directory5\Database\DirectoryDatabase.vb", 2516)
        Dim group As SecurityGroup = Nothing
        Try
            Try
                Using SqlConnection = Await SqlConnectionSettings.GetDatabaseConnectionAsync(Me.DatabaseName, silentMode)
                    Dim qry As String = "SELECT SecurityGroups.Reference, SecurityGroups.Description AS GROUPNAME, COUNT(Contacts.Reference) AS MEMBERCOUNT "
                    qry += " FROM SecurityGroups LEFT JOIN Contacts ON SecurityGroups.Reference = Contacts.SecurityGroup WHERE SecurityGroups.Reference = @Reference"
                    qry += " GROUP BY SecurityGroups.Reference,SecurityGroups.Description"
                    Using SqlCommand As New SqlCommand(qry, SqlConnection)
                        SqlCommand.Parameters.AddWithValue("@Reference", reference)
                        Using dataReader As SqlDataReader = Await SqlCommand.ExecuteReaderAsync
                            If Await dataReader.ReadAsync Then
                                group = New SecurityGroup
                                group.Reference = dataReader("Reference")
                                ' Concatenating with "" turns a DBNull description into an empty
                                ' string instead of failing the assignment.
                                group.Description = dataReader("GROUPNAME") & ""
                                group.MemberCount = dataReader("MEMBERCOUNT")
                            End If
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                ___BRDebug.Append($"Failed to read Security Group : {ex.Message}", DebugMode.Normal, DebugIndent.None)
                ' Clearing the group means a half-filled object is never returned if a conversion
                ' fails after it was created.
                group = Nothing
            End Try
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Normal, "", "ReadSecurityGroupAsync", "D:\Developer\Repos\Directory5\Directory5\Database\DirectoryDatabase.vb", 2550)
        End Try
        Return group
    End Function

    ''' <summary>
    ''' Returns every group with its member count, in no set order because the query has no ORDER
    ''' BY. On failure the error is only logged, so callers get the groups added before the error,
    ''' possibly none, and cannot tell this from a full result.
    ''' </summary>
    Public Async Function ReadSecurityGroupsAsync(Optional ByVal silentMode As Boolean = False) As Task(Of ObservableCollection(Of SecurityGroup))
        ___BRDebug.EnterMethod2(DebugMode.Normal, "", "ReadSecurityGroupsAsync", "D:\Developer\Repos\Directory5\Directory5\Database\DirectoryDatabase.vb", 2559)
        Dim list As New ObservableCollection(Of SecurityGroup)
        Try
            Try
                Using SqlConnection = Await SqlConnectionSettings.GetDatabaseConnectionAsync(Me.DatabaseName, silentMode)
                    Dim qry As String = "SELECT SecurityGroups.Reference, SecurityGroups.Description AS GROUPNAME, COUNT(Contacts.Reference) AS MEMBERCOUNT "
                    qry += " FROM SecurityGroups LEFT JOIN Contacts ON SecurityGroups.Reference = Contacts.SecurityGroup "
                    qry += " GROUP BY SecurityGroups.Reference,SecurityGroups.Description"
                    Using SqlCommand As New SqlCommand(qry, SqlConnection)
                        Using dataReader As SqlDataReader = Await SqlCommand.ExecuteReaderAsync
                            Do While Await dataReader.ReadAsync
                                Dim group As New SecurityGroup With {
                                    .Reference = dataReader("Reference"),
                                    .Description = dataReader("GROUPNAME") & "",
                                    .MemberCount = dataReader("MEMBERCOUNT")
                                    }
                                list.Add(group)
                            Loop
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                ___BRDebug.Append($"Failed to read Security Group : {ex.Message}", DebugMode.Normal, DebugIndent.None)
            End Try
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Normal, "", "ReadSecurityGroupsAsync", "D:\Developer\Repos\Directory5\Directory5\Database\DirectoryDatabase.vb", 2593)
        End Try
        Return list
    End Function
#End Region

    Public Async Function ReadContactNameByLoginNameAsync(ByVal loginName As String, ByVal silentMode As Boolean) As Task(Of String)
        ___BRDebug.EnterMethod2(DebugMode.Normal, "", "ReadContactNameByLoginNameAsync", "D:\Developer\Repos\Directory5\Directory5\Database\DirectoryDatabase.vb", 2696)
        ' An empty result stands both for "no matching contact" and for a contact whose Name is
        ' null.
        Dim name As String = ""
        Try
            Try
                Using SqlConnection = Await SqlConnectionSettings.GetDatabaseConnectionAsync(Me.DatabaseName, silentMode)
                    Dim qry As String = "SELECT [Name] FROM [Contacts] WHERE [LoginName] = @LoginName"
                    If loginName.IndexOf("@", StringComparison.InvariantCultureIgnoreCase) > 0 AndAlso
                            DirectorySettings.AllowLoginViaEmailAddress Then
                        ' The same parameter is compared with Email1. Requiring Email1 > '' stops
                        ' contacts with an empty email from matching. If a login name and an email
                        ' match different contacts, the first row read wins.
                        qry += " OR ([Email1]>'' AND [Email1]=@LoginName)"
                    End If
                    Using SqlCommand As New SqlCommand(qry, SqlConnection)
                        SqlCommand.Parameters.AddWithValue("@LoginName", loginName)
                        Using dataReader As SqlDataReader = Await SqlCommand.ExecuteReaderAsync
                            If Await dataReader.ReadAsync Then
                                name = dataReader("Name") & ""
                            End If
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                ___BRDebug.Append($"Failed to get Contact name : {ex.Message}", DebugMode.Normal, DebugIndent.None)
                ' Unlike the group readers, this lookup rethrows, so callers see connection and
                ' query failures.
                Throw
            End Try
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Normal, "", "ReadContactNameByLoginNameAsync", "D:\Developer\Repos\Directory5\Directory5\Database\DirectoryDatabase.vb", 2727)
        End Try
        Return name
    End Function

#End Region

End Class
