Imports System.ComponentModel
Imports System.Data.SqlClient
Imports GaldeLio.Common5

Partial Public Class DirectoryDatabase
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Read List of Contact Login Names from SQL database async.
    ''' </summary>
    Public Async Function ReadContactLoginNamesAsync(ByVal silentMode As Boolean) As Task(Of List(Of KeyValuePair(Of Integer, String)))
        Const debugLevel As DebugMode = DebugMode.Normal : ___BRDebug.EnterMethod2(debugLevel)
        Dim Result As New List(Of KeyValuePair(Of Integer, String))
        Try
            Using Connection As SqlConnection = Await SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, silentMode)
                ' The "> ''" test leaves out NULL, empty and all-blank login names.
                Using Command As New SqlCommand("SELECT [Reference],[Name] FROM [Contacts] WHERE [LoginName]>'' ORDER BY [Name]", Connection)
                    Using r As SqlDataReader = Await Command.ExecuteReaderAsync
                        Do While Await r.ReadAsync
                            ' The "& """ turns a NULL Name into an empty string. A NULL Reference
                            ' fails the Integer conversion, which ends the loop and passes the
                            ' error to the caller.
                            Result.Add(New KeyValuePair(Of Integer, String)(r("Reference"), r("Name") & ""))
                        Loop
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' A failure is logged and then passed on to the caller.
            ___BRDebug.Append($"Failed to read contact's Login names : {ex.Message}")
            Throw
        Finally
            ___BRDebug.ExitMethod2(debugLevel)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Read List of Location names.
    ''' </summary>
    Public Async Function ReadLocationNamesAsync(ByVal silentMode As Boolean) As Task(Of List(Of String))
        Const debugLevel As DebugMode = DebugMode.Normal : ___BRDebug.EnterMethod2(debugLevel)
        Dim Result As New List(Of String)
        Try
            Using Connection As SqlConnection = Await SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, silentMode)
                Using Command As New SqlCommand("SELECT DISTINCT [LocationName] FROM [Events] ORDER BY [LocationName]", Connection)
                    Using r As SqlDataReader = Await Command.ExecuteReaderAsync
                        Do While Await r.ReadAsync
                            Result.Add(r("LocationName") & "")
                        Loop
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ___BRDebug.Append($"Failed to read Location names : {ex.Message}")
            Throw
        Finally
            ___BRDebug.ExitMethod2(debugLevel)
        End Try
        ' Distinct is needed again because a NULL location and an empty location both become ""
        ' after the "& """.
        Return Result.Distinct.ToList
    End Function

    ''' <summary>
    ''' Read List of Contacts from SQL database async.
    ''' </summary>
    Public Async Function ReadContactsAsync(ByVal silentMode As Boolean) As Task(Of List(Of Contact))
        Const debugLevel As DebugMode = DebugMode.Normal : ___BRDebug.EnterMethod2(debugLevel)
        Dim Result As New List(Of Contact)
        Try
            Using Connection As SqlConnection = Await SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, silentMode)
                Using ContactReferences As New DataTable
                    Dim Row As DataRow
                    Using Command As New SqlCommand("SELECT [Reference] FROM [Contacts]", Connection)
                        ' All references are loaded and the reader is closed before the
                        ' per-contact reads start, so no reader is still open while they run.
                        ContactReferences.Load(Await Command.ExecuteReaderAsync)
                    End Using
                    For Each Row In ContactReferences.Rows
                        ' This makes one more read per contact. If one fails, the loop stops and
                        ' the error is passed to the caller.
                        Result.Add(Await ReadContactAsync(Row("Reference"), silentMode))
                    Next
                End Using
            End Using
        Catch ex As Exception
            ___BRDebug.Append($"Failed to read contacts : {ex.Message}")
            Throw
        Finally
            ___BRDebug.ExitMethod2(debugLevel)
        End Try
        Return Result
    End Function

End Class
