' Moves categories within the ContactCategories hierarchy and writes single categories. Each
' method opens its own connection from the shared connection settings for DatabaseName and
' disposes it when done. Moves that fail the guard checks are skipped without any write, while
' database errors reach the caller.
Imports System.Data.SqlClient
Imports GaldeLio.Common5.BedrockService
Imports GaldeLio.Common5.Logging
Imports GaldeLio.Common5.SharedDatabaseConnectionSettings
Imports GaldeLio.Common5.SqlClient.Retry

Partial Public Class DirectoryDatabase

    Public Async Function MoveCategoryAsync(theCategory As Category, newParent As Category, silentMode As Boolean) As Task
        ' A move is written only when both categories exist, the moved Reference is 1 or more, the
        ' new parent's is 0 or more and differs from it, and it is not already the parent. For
        ' example, moving 5 under 5 returns without touching the database.
        If theCategory IsNot Nothing AndAlso newParent IsNot Nothing Then
            'dont reparent to the same
            If theCategory.Reference >= 1 AndAlso
               theCategory.Reference <> newParent.Reference AndAlso
               newParent.Reference >= 0 Then
                'do not move onto its existing parent
                If theCategory.ParentReference = newParent.Reference Then Return
                Try
                    Using theConnection As SqlConnection = Await SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, 4, silentMode)
                        ' Only the ParentReference column of the matching row changes;
                        ' theCategory.ParentReference in memory is left as it was.
                        Using theCommand As New SqlCommand("UPDATE [ContactCategories] SET [ParentReference] = @ParentRef WHERE [Reference] = @Ref", theConnection)
                            theCommand.Parameters.AddWithValue("@ParentRef", newParent.Reference)
                            theCommand.Parameters.AddWithValue("@Ref", theCategory.Reference)
                            Await theCommand.ExecuteNonQueryRetryAsync(5, 250)
                        End Using
                    End Using
                Catch ex As Exception
                    Throw
                End Try
            End If
        End If
    End Function

    ''' <summary>
    ''' writes the category to the database
    ''' </summary>
    Private Async Function WriteCategoryToDatabaseAsync(theCategory As Category, silentMode As Boolean) As Task

        Try
            ' The Using block disposes the connection once the overload finishes, so that overload
            ' must not keep it.
            Using theConnection As SqlConnection = Await SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, 4, silentMode)
                Await WriteCategoryToDatabaseAsync(theConnection, theCategory, silentMode)
            End Using

        Catch ex As Exception
            Throw
        End Try

    End Function

End Class
