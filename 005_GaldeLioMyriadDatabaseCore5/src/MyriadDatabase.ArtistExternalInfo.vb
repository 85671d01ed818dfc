' Stores one piece of external information for an artist in the ArtistsExternalInfo table as an
' update-or-insert. It first runs an UPDATE keyed on the artist id and info type, and only if that
' changes no row does it run an INSERT on the same open connection. It returns True when a row was
' updated or inserted. It returns False on rejected input, on zero rows inserted, or on any
' exception, and reports errors through ReportError with silentMode passed along.
Option Explicit On
Option Strict On
Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports MimeKit
Imports GaldeLio.MyriadDatabaseCore5.Schedule
Imports CsvHelper
Imports GaldeLio.MyriadCore5
Imports System.Transactions

Partial Public Class MyriadDatabase
    Inherits MyriadDatabaseBase

#Region "external info for artists"

    ''' <summary>
    ''' Writes some info (web site, artworkURI) for artist - update or insert
    ''' </summary>
    ''' <param name="artistId"></param>
    ''' <param name="infoType"></param>
    ''' <param name="info"></param>
    ''' <returns></returns>
    Public Async Function WriteExternalInfoForArtistAsync(ByVal artistId As Integer, ByVal infoType As ExternalInfoTypesEnum, ByVal info As String, silentMode As Boolean) As Task(Of Boolean)

        ' Debug level passed to every trace call in this method.
        Const funcDebug As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(funcDebug, $"Artistid {artistId}, infoType {EnumDescription(infoType)}, info: {info}")

        ' Rejects an artist id of 0 or info that is null, empty or whitespace before any database
        ' work is done.
        If (artistId = 0) Or String.IsNullOrWhiteSpace(info) Then
            ___BRDebug.ExitMethod2(funcDebug, "no artist id/info")
            Return False
        End If

        Try
            ' add to the table
            Using cn As SqlConnection = Await GetNewDbConnectionAsync(False)

                Dim cmdText As String
                Dim debugText As String
                ' An exception during the UPDATE returns False at once, so the INSERT is only
                ' tried when the UPDATE ran cleanly and matched nothing.
                Try

                    ' try an update
                    cmdText = "UPDATE [ArtistsExternalInfo] SET [Information]=@Information WHERE [ArtistId]=@ArtistId AND [ExternalInfoType]=@ExternalInfoType"
                    Using cmd As New SqlCommand(cmdText, cn)

                        cmd.Parameters.Add("@ArtistId", SqlDbType.Int).Value = artistId
                        ' The enum is sent as its integer value, so the stored type depends on the
                        ' enum's numeric members.
                        cmd.Parameters.Add("@ExternalInfoType", SqlDbType.Int).Value = infoType
                        cmd.Parameters.Add("@Information", SqlDbType.NVarChar).Value = info

                        Dim rowsAffected = Await cmd.ExecuteNonQueryAsync
                        ' For example, an artist with no row of this info type gives 0 rows
                        ' affected here, skips the return and falls through to the INSERT below.
                        If rowsAffected > 0 Then
                            ___BRDebug.ExitMethod2(funcDebug, "Success: Updated")
                            Return True
                        End If

                    End Using
                Catch ex As Exception
                    ___BRDebug.ReportError($"updating the {EnumDescription(infoType)} details '{info}' (for artist ID {artistId}) in the database", ex, silentMode)
                    ___BRDebug.ExitMethod2(funcDebug, "Failed to insert")
                    Return False
                End Try

                debugText = "No UPDATE, so INSERTing"
                ___BRDebug.Append(debugText, funcDebug, DebugIndent.None)

                ' Uses the same three values as the UPDATE, so the new row carries the key pair
                ' that a later call's UPDATE will match.
                Using cmd As New SqlCommand("INSERT INTO [ArtistsExternalInfo] ([ArtistId],[ExternalInfoType],[Information]) VALUES (@ArtistId,@ExternalInfoType,@Information)", cn)

                    cmd.Parameters.Add("@ArtistId", SqlDbType.Int).Value = artistId
                    cmd.Parameters.Add("@ExternalInfoType", SqlDbType.Int).Value = infoType
                    cmd.Parameters.Add("@Information", SqlDbType.NVarChar).Value = info

                    Try
                        Dim nRows = Await cmd.ExecuteNonQueryAsync()
                        If nRows > 0 Then
                            ___BRDebug.ExitMethod2(funcDebug, "Success: Inserted")
                            Return True
                        End If

                        ' No exception but zero rows inserted still counts as a failure.
                        ___BRDebug.ExitMethod2(funcDebug, "failed, didn't insert")
                        Return False
                    Catch ex As Exception
                        ___BRDebug.ReportError($"adding the {EnumDescription(infoType)} details '{info}' (for artist ID {artistId}) to the database", ex, silentMode)
                        ___BRDebug.ExitMethod2(funcDebug, "Failed to insert")
                        Return False
                    End Try

                End Using

            End Using

        Catch ex As Exception
            ' Catches failures from GetNewDbConnectionAsync and anything not handled by the inner
            ' handlers, such as errors while building the INSERT command.
            ___BRDebug.ReportError($"getting a connection to the database to store {EnumDescription(infoType)} '{info}' (for artist ID {artistId}) ", ex, silentMode)
            Return False
        End Try

    End Function

#End Region '------------------------ external info for artists ------------------------

End Class
