' Fills in missing details of a SmartInfoItem from the database: the artist id matched by name,
' the media's ISRC, and the artist's Twitter screen name and Wikipedia page. Each lookup runs only
' when its value is still missing, and the lookups run in a fixed order against one connection
' taken lazily from _MyriadDatabaseFull. Query errors are swallowed, so one failed lookup does not
' stop the others. Cancellation is raised only at two explicit checkpoints, after the connection
' is closed.
Namespace SmartInfo
Partial Public Class SmartInfoEngine

    '######################################################################################################
    Private Async Function FillBasicDatabaseInfoAsync(info As SmartInfoItem, ct As Threading.CancellationToken) As Task(Of Boolean)
        ' False means no lookup was possible. True is returned even when MyriadDatabaseBasic is
        ' Nothing and no lookup ran.
        If info Is Nothing Then Return False
        If _MyriadDatabaseFull Is Nothing Then Return False

        Dim l_info = info
        If MyriadDatabaseBasic IsNot Nothing Then
            ' One connection is shared by the three lookups. Whichever lookup runs first opens it,
            ' and it is closed once at the end, or before cancellation is raised.
            Dim l_Connection As SqlClient.SqlConnection = Nothing

            '#################
            'check for the artist id
            If l_info.SelectedArtistId = 0 And l_info.SelectedArtistName > "" Then
                ' A failed connection attempt leaves l_Connection as Nothing, so this lookup is
                ' skipped and the next lookup tries to connect again.
                If l_Connection Is Nothing Then
                    Try
                        l_Connection = Await _MyriadDatabaseFull.GetNewDbConnectionAsync(False)
                    Catch ex As System.Exception

                    End Try
                End If
                If l_Connection IsNot Nothing Then
                    Try
                        Dim strSQL As New Text.StringBuilder("SELECT ArtistId FROM Artists")
                        strSQL.Append(" WHERE ArtistName=@ArtistName")
                        Using cmd As New SqlClient.SqlCommand(strSQL.ToString, l_Connection)
                            cmd.Parameters.Add("@ArtistName", SqlDbType.NVarChar).Value = l_info.SelectedArtistName
                            Try
                                ' The id is stored on the artist at SelectedArtistIndex. A bad
                                ' index, or a result that cannot convert to ArtistId, throws and
                                ' is swallowed. A cancellation exception from the query is
                                ' swallowed here too.
                                Dim l_Artist = l_info.Artists(l_info.SelectedArtistIndex)
                                l_Artist.ArtistId = Await cmd.ExecuteScalarAsync(ct)
                            Catch ex As System.Exception

                            End Try
                        End Using
                    Catch ex As System.Exception

                    End Try
                End If
            End If


            If l_info.MediaId > 0 And String.IsNullOrWhiteSpace(l_info.ISRC) Then
                If l_Connection Is Nothing Then
                    Try
                        l_Connection = Await _MyriadDatabaseFull.GetNewDbConnectionAsync(False)
                    Catch ex As System.Exception

                    End Try
                End If
                If l_Connection IsNot Nothing Then
                    Try
                        Dim strSQL As New Text.StringBuilder("SELECT TOP (1) [ISRC] FROM [MediaCopyright] WHERE MediaId=@MediaId ORDER BY StartOffset Asc;")
                        Using cmd As New SqlClient.SqlCommand(strSQL.ToString, l_Connection)
                            cmd.Parameters.AddWithValue("@MediaId", l_info.MediaId) 'Identity
                            Try
                                Dim l_Item = l_info
                                ' Convert.ToString turns both "no row" (Nothing) and a NULL column
                                ' (DBNull) into an empty string, so ISRC stays blank instead of
                                ' the lookup failing.
                                l_Item.ISRC = Convert.ToString(Await cmd.ExecuteScalarAsync(ct))
                            Catch ex As System.Exception

                            End Try
                        End Using
                    Catch ex As System.Exception

                    End Try
                End If
            End If

            ' Checked here because the Catch blocks above absorb cancellation raised inside the
            ' queries. The connection is released first, since the final close is not reached
            ' after the throw.
            If ct.IsCancellationRequested Then
                If l_Connection IsNot Nothing Then
                    l_Connection.Close()
                    l_Connection.Dispose()
                End If
                ct.ThrowIfCancellationRequested()
            End If

            ' VB treats Nothing as equal to "", so an unset Twitter or Wikipedia value also counts
            ' as missing. The query runs if either one is missing.
            If l_info.SelectedArtistId > 0 AndAlso (l_info.TwitterScreenName = "" Or l_info.WikipediaPage = "") Then
                If l_Connection Is Nothing Then
                    Try
                        l_Connection = Await _MyriadDatabaseFull.GetNewDbConnectionAsync(False)
                    Catch ex As System.Exception

                    End Try
                End If
                If l_Connection IsNot Nothing Then
                    Try
                        Dim strSQL As New Text.StringBuilder("SELECT ExternalInfoType,Information FROM ArtistsExternalInfo")
                        strSQL.Append(" WHERE ArtistId=@ArtistId")
                        Using cmd As New SqlClient.SqlCommand(strSQL.ToString, l_Connection)
                            cmd.Parameters.Add("@ArtistId", SqlDbType.Int).Value = l_info.SelectedArtistId
                            Try
                                Using dr As SqlClient.SqlDataReader = Await cmd.ExecuteReaderAsync(ct)
                                    While Await dr.ReadAsync(ct)

                                        Dim l_InfoType As GaldeLio.MyriadDatabaseCore5.MyriadDatabaseBase.ExternalInfoTypesEnum = SafeItem(Of GaldeLio.MyriadDatabaseCore5.MyriadDatabaseBase.ExternalInfoTypesEnum)(dr, "ExternalInfoType", Nothing)
                                        Select Case l_InfoType
                                            Case MyriadDatabaseCore5.MyriadDatabaseBase.ExternalInfoTypesEnum.Twitter
                                                ' Only an empty value is filled, so the first
                                                ' non-empty row of each type wins and existing
                                                ' values are never overwritten. The SavedInDatabase
                                                ' flag marks values that came from this table.
                                                If l_info.TwitterScreenName = "" Then
                                                    l_info.TwitterScreenName = SafeItem(dr, "information", "")
                                                    If l_info.TwitterScreenName > "" Then l_info.TwitterScreenNameSavedInDatabase = True
                                                End If
                                            Case MyriadDatabaseCore5.MyriadDatabaseBase.ExternalInfoTypesEnum.Wikipedia
                                                If l_info.WikipediaPage = "" Then
                                                    l_info.WikipediaPage = SafeItem(dr, "information", "")
                                                    If l_info.WikipediaPage > "" Then l_info.WikipediaPageSavedInDatabase = True
                                                End If
                                        End Select
                                    End While
                                End Using
                            Catch ex As System.Exception

                            End Try
                        End Using
                    Catch ex As System.Exception

                    End Try
                    ' Catches cancellation that was swallowed while reading rows. This check only
                    ' runs when a connection exists, so the Close call is always on a live object.
                    If ct.IsCancellationRequested Then
                        l_Connection.Close()
                        l_Connection.Dispose()
                        ct.ThrowIfCancellationRequested()
                    End If
                End If
            End If

            '#################
            'close database connection
            If l_Connection IsNot Nothing Then
                ' Every path that gets here without cancelling closes the shared connection once.
                l_Connection.Close()
                l_Connection.Dispose()
            End If

        End If

        ' True even when lookups failed silently, so the result does not say which fields were
        ' filled.
        Return True

    End Function



End Class
End Namespace
