' Looks up one row of the Contacts table by login name, reference number or GUID and returns it as
' a Contact or wrapped in a ContactViewModel. Each lookup builds a parameterized SqlCommand and
' passes it, with a new Contact, to FillContactFromSqlCommandAsync. A False result from that call
' means not found, and the method returns Nothing. The view-model variants also link the model
' back to this DirectoryDatabase instance.
Imports System.ComponentModel
Imports System.Data.SqlClient


Imports GaldeLio.Common5
Imports GaldeLio.Common5.DevComponentsHelpers
Imports GaldeLio.Common5.JsonSerialization

Partial Public Class DirectoryDatabase
    Implements INotifyPropertyChanged

    Public Async Function ReadContactAsync(loginName As String, silentMode As Boolean) As Task(Of Contact)
        ' A null or blank name returns Nothing without querying the database.
        If String.IsNullOrWhiteSpace(loginName) Then Return Nothing
        Dim sqlCommandText As String = "SELECT * FROM [Contacts] WHERE [LoginName] = @LoginName"
        If loginName.IndexOf("@", StringComparison.InvariantCultureIgnoreCase) > 0 AndAlso DirectorySettings.AllowLoginViaEmailAddress Then
            sqlCommandText &= " OR ([Email1]>'' AND [Email1]=@LoginName)"
        End If
        Using command As New SqlCommand(sqlCommandText)
            command.Parameters.AddWithValue("@LoginName", loginName)
            Dim result As New Contact
            ' silentMode is passed through as given, and the contact is returned only when the
            ' fill reports success.
            If Await FillContactFromSqlCommandAsync(command, result, silentMode) Then
                Return result
            End If
            Return Nothing
        End Using
    End Function

    Public Async Function ReadContactDisplayAsync(reference As Integer, silentMode As Boolean) As Task(Of ContactViewModel)
        Using command As New SqlCommand("SELECT * FROM [Contacts] WHERE [Reference] = @Reference")
            ' The integer is bound in its string form.
            command.Parameters.AddWithValue("@Reference", reference.ToString)
            Dim result As New Contact
            If Await FillContactFromSqlCommandAsync(command, result, silentMode) Then
                ' Setting DirectoryDatabase gives the view model a reference back to this
                ' instance.
                Dim vm As New ContactViewModel(result) With {
                    .DirectoryDatabase = Me
                }
                Return vm
            End If
            Return Nothing
        End Using
    End Function

    Public Async Function ReadContactDisplayAsync(guid As Guid, silentMode As Boolean) As Task(Of ContactViewModel)
        Using command As New SqlCommand("SELECT * FROM [Contacts] WHERE [GUID] = @Guid")
            command.Parameters.AddWithValue("@Guid", guid.ToString)
            Dim result As New Contact
            If Await FillContactFromSqlCommandAsync(command, result, silentMode) Then
                Dim vm As New ContactViewModel(result) With {
                    .DirectoryDatabase = Me
                }
                Return vm
            End If
            Return Nothing
        End Using
    End Function

    Public Async Function ReadContactDisplayAsync(loginName As String, silentMode As Boolean) As Task(Of ContactViewModel)
        Dim sqlCommandText As String = "SELECT * FROM [Contacts] WHERE [LoginName] = @LoginName"
        ' Uses the same e-mail rule as ReadContactAsync.
        If loginName.IndexOf("@", StringComparison.InvariantCultureIgnoreCase) > 0 AndAlso DirectorySettings.AllowLoginViaEmailAddress Then
            sqlCommandText &= " OR ([Email1]>'' AND [Email1]=@LoginName)"
        End If

        Using command As New SqlCommand(sqlCommandText)
            command.Parameters.AddWithValue("@LoginName", loginName)
            Dim result As New Contact
            If Await FillContactFromSqlCommandAsync(command, result, silentMode) Then
                Dim vm As New ContactViewModel(result) With {
                    .DirectoryDatabase = Me
                }
                Return vm
            End If
            Return Nothing
        End Using
    End Function

End Class
