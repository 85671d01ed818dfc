' Reads contacts, with their security group and category descriptions, and returns them sorted by
' name as FilteredContact objects. The results can be narrowed by search text, by a category and
' its child categories, and to contacts that have a login name. The WHERE clause is built piece by
' piece, joined with AND, and is added only when at least one filter applies. Any exception is
' logged, and the method then returns whatever had been collected.
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Logging
Imports System.ComponentModel
Imports System.Data.SqlClient


Partial Public Class DirectoryDatabase
    Implements INotifyPropertyChanged


    Public Async Function ReadFilteredContactsAsync(ByVal filterParams As FilterContactsParams, silentMode As Boolean) As Task(Of List(Of FilteredContact))
        Dim results As New List(Of FilteredContact)
        Try
            ' The connection comes from SqlConnectionSettings for this database, and silentMode is
            ' passed along to it unchanged.
            Using connection = Await SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, silentMode)

                Using dt As New DataTable
                    ' The LEFT OUTER JOINs keep contacts that have no security group or category;
                    ' their descriptions come back as NULL and become empty strings further down.
                    Using cmd As New SqlCommand("SELECT  Contacts.Reference, Contacts.Name, Contacts.LoginName, Contacts.LoginFlags, Contacts.SecurityGroup, SecurityGroups.Description AS SecurityGroupDescription,ContactCategories.Description as ContactCategoryDescription" & vbCrLf &
                                                "FROM    Contacts " & vbCrLf &
                                                "   LEFT OUTER JOIN  SecurityGroups ON Contacts.SecurityGroup = SecurityGroups.Reference" & vbCrLf &
                                                "   LEFT OUTER JOIN  ContactCategories ON Contacts.Category = ContactCategories.Reference", connection)

                        If filterParams IsNot Nothing Then

                            Dim where As String = ""

                            ' One parameter is reused for every column, and wrapping it in %
                            ' matches anywhere in the value, so "smith" becomes "%smith%". The OR
                            ' group is parenthesised so that the ANDed filters added later apply
                            ' to the whole group.
                            If Not String.IsNullOrWhiteSpace(filterParams.SearchText) Then

                                where &= "(" & "[Contacts].Name LIKE @SEARCHTEXT" & " OR "
                                where &= "Company LIKE @SEARCHTEXT" & " OR "
                                where &= "PhoneNumber1 LIKE @SEARCHTEXT" & " OR "
                                where &= "PhoneNumber2 LIKE @SEARCHTEXT" & " OR "
                                where &= "MobileNumber LIKE @SEARCHTEXT" & " OR "
                                where &= "FaxNumber LIKE @SEARCHTEXT" & " OR "
                                where &= "Email1 LIKE @SEARCHTEXT" & " OR "
                                where &= "Email2 LIKE @SEARCHTEXT" & " OR "
                                where &= "Email3 LIKE @SEARCHTEXT" & " OR "
                                where &= "Website1 LIKE @SEARCHTEXT" & " OR "
                                where &= "Website2 LIKE @SEARCHTEXT" & " OR "
                                where &= "Notes LIKE @SEARCHTEXT" & " OR "
                                where &= "LoginName LIKE @SEARCHTEXT" & ")"
                                cmd.Parameters.AddWithValue("@SEARCHTEXT", "%" & filterParams.SearchText & "%")
                            End If

                            ' A negative category reference skips the category filter.
                            If filterParams.SelectedCategory IsNot Nothing AndAlso filterParams.SelectedCategory.Reference > -1 Then
                                If Not String.IsNullOrWhiteSpace(where) Then
                                    where &= " AND "
                                End If

                                Dim cats As List(Of String) = GetChildCategoriesReferenceList(filterParams.SelectedCategory)
                                ' The references are joined into an IN list, so 3, 7 and 12 give
                                ' "Category IN (3,7,12)".
                                Dim catString = String.Join(",", cats.ToArray())

                                where &= $" Category IN ({catString})"
                            End If

                            ' In SQL, NULL compared with '' is not true, so LoginName > '' drops
                            ' contacts whose login name is NULL or empty.
                            If filterParams.OnlyShowUsers Then
                                If Not String.IsNullOrWhiteSpace(where) Then
                                    where &= " AND "
                                End If

                                where &= " LoginName >''"
                            End If

                            ' WHERE is added only if a filter produced text, so a null
                            ' filterParams or empty filters return every contact.
                            If Not String.IsNullOrWhiteSpace(where) Then
                                cmd.CommandText &= " WHERE " & where
                            End If

                        End If

                        ' ORDER BY is appended last so that it follows any WHERE clause.
                        cmd.CommandText &= " ORDER BY [Name]"

                        ' Loading fills the DataTable before the command is disposed, so the rows
                        ' can be mapped after the command's Using block ends.
                        dt.Load(Await cmd.ExecuteReaderAsync())

                    End Using ' command

                    If dt.Rows.Count <> 0 Then

                        ' Concatenating with "" turns DBNull into an empty string. The disabled
                        ' flag ANDs LoginFlags with the Disabled bit, treating NULL as 0, so any
                        ' nonzero result gives True.
                        results.AddRange((From dr As DataRow In dt.Rows Select New FilteredContact(dr.Item("Reference"),
                                                                                                   dr.Item("Name") & "",
                                                                                                   dr.Item("LoginName") & "",
                                                                                                   dr.Item("ContactCategoryDescription") & "",
                                                                                                   dr.Item("SecurityGroupDescription") & "",
                                                                                                   Convert.ToBoolean(If(IsDBNull(dr.Item("LoginFlags")), 0, dr.Item("LoginFlags")) And Contact.LoginFlagsEnum.Disabled))))

                    End If

                End Using ' datatable

            End Using ' connection

        Catch ex As Exception
            ' Only the exception message is logged, and the caller gets the list instead of an
            ' exception.
            DebugError($"Failed to read contacts : {ex.Message}")
        End Try

        Return results
    End Function


End Class
