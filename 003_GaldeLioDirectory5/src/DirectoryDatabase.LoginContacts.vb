' Reads login-related data from the Contacts table, opening a fresh connection per call through
' SqlConnectionSettings for DatabaseName. Each method wraps its work in EnterMethod2 and
' ExitMethod2, logs any failure through Append and rethrows it to the caller. The list query
' filters rows in code and then loads each full contact by reference through ReadContactAsync. The
' count query does the same enabled check in SQL, can leave out the guest login, and runs through
' a retrying scalar call.
Imports GaldeLio.Common5.Logging
Imports GaldeLio.Common5.SQL
Imports Newtonsoft.Json
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Windows.Threading

Partial Public Class DirectoryDatabase
    Implements INotifyPropertyChanged

#Region "Contacts"

    ''' <summary>
    ''' Gets all enabled contacts that have a login name and no software account
    ''' </summary>
    Public Async Function ReadContactsWithLoginNameAsync(ByVal silentMode As Boolean) As Task(Of List(Of Contact))

        ' ExitMethod2 sits in the Finally block, so the pair stays balanced even when an exception
        ' is rethrown.
        EnterMethod2()

        Dim lstResults As New List(Of Contact)()

        Try

            Using sqlConnection = Await SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, silentMode)

                Using sqlCommand As New SqlCommand("SELECT [Reference],[SoftwareAccount],[LoginFlags] FROM [Contacts] WHERE LEN([LoginName]) > 0", sqlConnection)

                    Using sqlReader = Await sqlCommand.ExecuteReaderAsync()

                        While Await sqlReader.ReadAsync()

                            ' A contact has no software account when SoftwareAccount is NULL or
                            ' evaluates to zero, and it counts as enabled while LoginFlags is NULL
                            ' or its Disabled login flag is clear.
                            If (IsDBNull(sqlReader("SoftwareAccount")) OrElse Val(sqlReader("SoftwareAccount")) = 0) AndAlso (IsDBNull(sqlReader("LoginFlags")) OrElse (sqlReader("LoginFlags") And Contact.LoginFlagsEnum.Disabled) = 0) Then
                                ' One ReadContactAsync call is made per matching row while this
                                ' reader is still open. A Nothing result is skipped, so the list
                                ' can be shorter than the number of matching rows.
                                Dim foundContact = Await ReadContactAsync(sqlReader("Reference"), silentMode)
                                If foundContact IsNot Nothing Then lstResults.Add(foundContact)
                            End If

                        End While

                    End Using

                End Using

            End Using


        Catch ex As Exception
            ' Throw rethrows the original exception after logging, so callers get that exception
            ' rather than a partial list.
            Append($"Failed to read contacts : {ex.Message}")
            Throw
        Finally
            ExitMethod2()
        End Try

        ' When no rows pass the filter, this is an empty list, not Nothing.
        Return lstResults

    End Function

    ''' <summary>
    ''' Reads the number of enabled Contact demographics with Login details
    ''' </summary>
    Public Async Function ReadNumberLoginEnabledContactsAsync(ByVal ignoreGuestAccount As Boolean, ByVal silentMode As Boolean) As Task(Of Integer)

        EnterMethod2()

        Dim lstResults As New List(Of Contact)()

        ' Assigning Nothing to an Integer gives 0.
        Dim sCount As Integer = Nothing

        Try

            Using sqlConnection = Await SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, silentMode)

                ' As in the list query, a NULL LoginFlags counts as enabled here, and so does any
                ' value with bit 1 clear.
                Dim sCmd = $"SELECT count([Reference]) FROM [Contacts] WHERE LEN([LoginName]) > 0 AND ((LoginFlags is NULL) or (LoginFlags & 1 = 0) ) "
                ' The guest clause is joined with AND after the enabled test. Its placeholder is
                ' bound under the same flag below, so @GuestUserName always has a value whenever
                ' it appears in the text.
                If ignoreGuestAccount Then
                    sCmd += " AND LoginName<>@GuestUserName"
                End If

                Using sqlCommand As New SqlCommand(sCmd, sqlConnection)
                    If ignoreGuestAccount Then
                        sqlCommand.Parameters.AddWithValue("@GuestUserName", GALDELIO_GUEST_USERNAME)
                    End If

                    ' The retried scalar result becomes the count this method returns.
                    sCount = Await DatabaseFn.ExecuteScalarRetryAsync(sqlCommand, 5, 250)
                End Using
            End Using


        Catch ex As Exception
            Append($"Failed to read contacts : {ex.Message}")
            Throw
        Finally
            ExitMethod2()
        End Try

        Return sCount

    End Function

#End Region

    ''' <summary>
    ''' Reads the name and company of the given contact
    ''' </summary>
    Public Async Function ReadContactNameAsync(ByVal reference As Integer, ByVal silentMode As Boolean) As Task(Of Tuple(Of String, String))

        EnterMethod2()

        ' Both values start empty, so an unknown reference yields a tuple of two empty strings
        ' instead of Nothing.
        Dim sName = ""
        Dim sCompanyName = ""

        Try

            Using sqlConnection = Await SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, silentMode)

                Using sqlCommand As New SqlCommand("SELECT [Name],[Company] FROM [Contacts] WHERE [Reference] = @Reference", sqlConnection)
                    sqlCommand.Parameters.AddWithValue("@Reference", reference)

                    Using sqlReader = Await sqlCommand.ExecuteReaderAsync()
                        If Await sqlReader.ReadAsync() Then
                            ' Concatenating with an empty string turns a DBNull column into an
                            ' empty string, so NULL names and companies never reach the tuple.
                            sName = sqlReader("Name") & ""
                            sCompanyName = sqlReader("Company") & ""
                        End If
                    End Using
                End Using

            End Using

        Catch ex As Exception
            Append($"Failed to read contact name : {ex.Message}")
            Throw
        Finally
            ExitMethod2()
        End Try

        ' Item1 holds the name and Item2 the company.
        Return New Tuple(Of String, String)(sName, sCompanyName)

    End Function

End Class
