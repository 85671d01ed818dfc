Imports System.ComponentModel
Imports System.Data.Common
Imports System.Data.SqlClient
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.Common5
Imports Newtonsoft.Json

Partial Public Class MyriadMedia
    Implements IMedia
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Returns the ranges sorted by StartId ascending, or Nothing if obtaining the connection
    ''' throws.
    ''' </summary>
    Public Async Function ReadMediaRangesAsync() As Task(Of List(Of MediaRange))
        Dim rv As List(Of MediaRange)

        Try
            Using dbConn As SqlConnection = _MyriadDatabase.GetNewDbConnection(False)
                Try
                    rv = New List(Of MediaRange)
                    Dim sqlString As String

                    sqlString = String.Format("SELECT * FROM [MediaRanges] ORDER BY {0} ASC", _
                                              "StartId")

                    Using dbCommand As New SqlCommand(sqlString.ToString, dbConn)
                        Try
                            Dim dbReader As SqlDataReader
                            dbReader = Await dbCommand.ExecuteReaderAsync
                            Using dbReader
                                While dbReader.Read
                                    Dim item As New MediaRange
                                    With item
                                        .StartId = SafeItem(dbReader, "StartId", 0)
                                        .EndId = SafeItem(dbReader, "EndId", 0)
                                        .ItemType = SafeItem(dbReader, "ItemType", MediaItemTypes.None)
                                        .IsSweeper = SafeItem(dbReader, "IsSweeper", False)
                                        Dim _o As String = SafeItem(dbReader, "Settings", "") 'read the string data for the media range
                                        ' Comparing a string with "" using > is true only for a
                                        ' non-empty string, so a row with empty Settings keeps the
                                        ' new item's default Settings.
                                        If _o > "" Then 'check if we got any settings
                                            Dim r = JsonConvert.DeserializeObject(Of MediaRange.SettingsClass)(_o) 'if we don't deserialize we get a new class, no risk of SQL returning a dbnull, it is always a string... maybe....
                                            ' If JsonConvert returns Nothing, for example for the
                                            ' JSON text null, the default Settings object stays in
                                            ' place instead of being replaced by Nothing.
                                            If r IsNot Nothing Then .Settings = r
                                        End If
                                    End With
                                    rv.Add(item)
                                End While
                            End Using
                        Catch ex As Exception

                        End Try
                    End Using
                    ' This is also reached after an exception in the query or read loop, because
                    ' the inner Catch swallows it, so the caller can get an empty or partial list.
                    Return rv
                Catch ex As Exception
                    Return Nothing
                End Try
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Async Function ReadAllCopyrightFieldEntriesAsync(fieldName As String, Optional containsString As String = "") As Task(Of List(Of String))
        ' An empty fieldName gives Nothing, not an empty list.
        If fieldName = "" Then
            Return Nothing
        End If
        Dim rv As List(Of String) = Await ReadSingleStringListAsync(fieldName, "MediaCopyright", containsString)
        Return rv
    End Function

    Public Async Function ReadAllAlbumTitlesAsync(Optional containsString As String = "") As Task(Of List(Of String))
        Dim rv As List(Of String) = Await ReadSingleStringListAsync("AlbumTitle", "Albums", containsString)
        Return rv
    End Function

    Public Async Function ReadAllDescriptionsAsync(Optional containsString As String = "") As Task(Of List(Of String))
        Dim rv As List(Of String) = Await ReadSingleStringListAsync("ItemDescription", "Media", containsString)
        Return rv
    End Function

    Public Async Function ReadAllItemTitlesAsync(Optional containsString As String = "") As Task(Of List(Of String))
        Dim rv As List(Of String) = Await ReadSingleStringListAsync("ItemTitle", "ItemTitles", containsString)
        Return rv
    End Function

    Public Async Function ReadAllArtistNamesAsync(Optional containsString As String = "") As Task(Of List(Of String))
        Dim rv As List(Of String) = Await ReadSingleStringListAsync("ArtistName", "Artists", containsString)
        Return rv
    End Function

    Public Async Function ReadSingleStringListAsync(column As String, _
                                               table As String, _
                                               Optional containsString As String = "") As Task(Of List(Of String))
        Dim rv As List(Of String)
        rv = New List(Of String)

        Try
            Using dbConn As SqlConnection = _MyriadDatabase.GetNewDbConnection(False)
                Try
                    Using dbCommand As New SqlCommand()
                        dbCommand.Connection = dbConn
                        Dim sqlString As String
                        sqlString = "SELECT DISTINCT {0} FROM {1}"
                        If containsString > "" Then
                            sqlString &= " WHERE {0} LIKE @Contains"
                            ' The user text goes in as a parameter wrapped in % for a substring
                            ' match, but % or _ inside containsString still act as LIKE wildcards.
                            dbCommand.Parameters.Add("@Contains", SqlDbType.NVarChar).Value = "%" & containsString & "%"
                        End If
                        sqlString &= " ORDER BY {0}"
                        ' Table and column names cannot be parameters, so each is put in brackets
                        ' with any ] doubled. A Nothing name becomes [].
                        sqlString = String.Format(sqlString, _
                                                  "[" & If(column, "").Replace("]", "]]") & "]", _
                                                  "[" & If(table, "").Replace("]", "]]") & "]")
                        dbCommand.CommandText = sqlString
                        Try
                            Dim dbReader As SqlDataReader
                            dbReader = Await dbCommand.ExecuteReaderAsync
                            While dbReader.Read
                                ' Reads the first column by ordinal and skips empty values, so the
                                ' list holds only non-empty strings.
                                Dim item As String = SafeItem(dbReader, 0, "")
                                If item > "" Then
                                    rv.Add(item)
                                End If
                            End While
                        Catch ex As Exception

                        End Try
                    End Using
                Catch ex As Exception

                End Try
            End Using
            ' Returns the collected list even when the query failed, because the inner handlers
            ' swallow those exceptions.
            Return rv
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
