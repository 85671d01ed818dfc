' Defines the option objects for exporting media items and three async helpers that read or write
' the ExternalReference column of the Media table. Each helper opens its own connection through
' _MyriadDatabase.GetNewDbConnectionAsync and disposes it before returning, so the helpers can be
' called in any order and share no state. Entry and exit are logged with EnterMethod2/ExitMethod2.
' An outer Try catches failures opening the connection and an inner Try catches failures running
' the query, each with its own ReportError message, and silentMode is passed through to
' ReportError. On failure each helper returns a fallback value instead of throwing.
Imports GaldeLio.Common5.Json
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadDatabaseCore5.MediaList
Imports Newtonsoft.Json
Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5.AudioProcessing
Imports GaldeLio.MyriadMediaEngineCore5.SpaceSegments
Imports GaldeLio.MyriadDatabaseCore5.News
Imports GaldeLio.MyriadDatabaseCore5.MediaPlayCart
Imports System.Collections.ObjectModel
Imports LinqToTwitter
Imports GaldeLio.MyriadDatabaseCore5.Chronicle
Imports System.Data.SqlClient
Imports GaldeLio.MyriadDatabaseCore5.Triggers
Imports System.Threading.Tasks
Imports System.ComponentModel

Partial Public Class MyriadMedia
    Implements IMedia, INotifyPropertyChanged


#Region "Item Exporting"


    Partial Public Class ExportFileParams
        ''' <summary>
        ''' Overridable, so derived parameter classes can replace how the flag set is stored or
        ''' read.
        ''' </summary>
        Public Overridable Property Flags As ExportFlags
        Public WriteHistory As Boolean

        ''' <summary>
        ''' Defaults are history writing on and no flag bits set.
        ''' </summary>
        Public Sub New()
            WriteHistory = True
            Flags = ExportFlags.SimpleExport
        End Sub

        ''' <summary>
        ''' A bit-flag enum, so values can be combined with Or. SimpleExport is zero and therefore
        ''' means that no option bit is set; it cannot be tested with And.
        ''' </summary>
        <Flags()> Public Enum ExportFlags
            SimpleExport = 0
            PreventCallbacks = &H4000
            ExportCueFile = &H8000
        End Enum

    End Class

    Public Class ExportTransportFileParams
        Inherits ExportFileParams
        ''' <summary>
        ''' Extra file paths for a transport export; nothing in this class checks whether they
        ''' exist.
        ''' </summary>
        Public ExtraFiles() As String
        ''' <summary>
        ''' Nullable, so Nothing means no compression level was chosen, as distinct from any
        ''' CompressionLevel value.
        ''' </summary>
        Public CompressionLevel? As System.IO.Compression.CompressionLevel

    End Class

#End Region

#Region "External Reference - General"

    ''' <summary>
    ''' find the mediaId for the Media item with a specified  External Reference
    ''' </summary>
    ''' <param name="externalReference">the External Reference to be found</param>
    ''' <param name="silentMode">whether we should report errors, or ignore them and return an empty collection  </param>
    ''' <returns>a collection of media ids</returns>
    ''' <remarks></remarks>
    Public Async Function FindMediaIdByExternalReferenceAsync(externalReference As String, silentMode As Boolean) As Task(Of Integer)
        EnterMethod2(DebugMode.Normal, $"externalReference '{externalReference}', silentMode {silentMode}")

        ' Blank input skips the database entirely and returns 0, the same value a miss or a
        ' failure produces.
        If String.IsNullOrWhiteSpace(externalReference) Then
            ExitMethod2(DebugMode.Normal, "No externalReference supplied")
            Return 0
        End If

        Try
            Using con = Await _MyriadDatabase.GetNewDbConnectionAsync(False)
                ' TOP 1 with ORDER BY MediaId returns the lowest matching id. For example, if
                ' items 12 and 7 share the reference, the result is 7.
                Dim cmdText = "SELECT TOP 1 MediaID FROM Media WHERE Media.ExternalReference=@ExternalReference ORDER BY MediaId"
                Using dbCmd As New SqlClient.SqlCommand(cmdText, con)
                    Try
                        dbCmd.Parameters.AddWithValue("@externalReference", externalReference)
                        Dim v = Await dbCmd.ExecuteScalarAsync()
                        ' ExecuteScalarAsync yields Nothing when no row matches. Returning Nothing
                        ' from a Task(Of Integer) gives 0, so callers see 0 for not found.
                        If v Is Nothing Then
                            ExitMethod2(DebugMode.Normal, "not found")
                            Return Nothing
                        Else
                            ' Concatenating with an empty string turns the scalar into text for
                            ' the log.
                            ExitMethod2(DebugMode.Normal, v & "")
                            Return CInt(v)
                        End If

                    Catch ex As Exception
                        ReportError($"reading the media id for Media item with external reference '{externalReference}'", ex, silentMode)
                        ExitMethod2(DebugMode.Normal, "Failed")
                        ' As with a miss, this returns 0, so callers cannot tell a failed query
                        ' from an absent reference.
                        Return Nothing
                    End Try
                End Using 'dbCmd
            End Using 'con
        Catch ex As Exception
            ReportError($"opening a connection to the database to read the  media id for Media item with external reference '{externalReference}'", ex, silentMode)
            ExitMethod2(DebugMode.Normal, "failed")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' find ALL MEDIA items with a matching External Reference and return a list of MediaIds
    ''' </summary>
    ''' <param name="externalReference">the External Reference to be found</param>
    ''' <param name="silentMode">whether we should report errors, or ignore them and return an empty collection  </param>
    ''' <returns>a collection of media ids</returns>
    ''' <remarks></remarks>
    Public Async Function ReadMediaIdsByExternalReferenceAsync(externalReference As String, ignoreMediaId? As Integer, silentMode As Boolean) As Task(Of List(Of Integer)) Implements IMedia.ReadMediaIdsByExternalReferenceAsync

        EnterMethod2(DebugMode.Normal, $"externalReference '{externalReference}', silentMode {silentMode}")

        ' Blank input returns an empty list, whereas the failure paths below return Nothing, so
        ' callers that iterate the result must check for Nothing.
        If String.IsNullOrWhiteSpace(externalReference) Then
            ExitMethod2(DebugMode.Normal, "No externalReference supplied")
            Return New List(Of Integer)
        End If
        Dim mediaIds As List(Of Integer)
        Try
            Using con = Await _MyriadDatabase.GetNewDbConnectionAsync(False)

                Dim cmdText As String = "SELECT MediaID FROM Media WHERE Media.ExternalReference=@ExternalReference "
                ' The exclusion clause must be appended before ORDER BY to keep the SQL valid. For
                ' example, if items 3, 5 and 9 match and ignoreMediaId is 5, the result is [3, 9].
                If ignoreMediaId IsNot Nothing Then cmdText += " AND Media.MediaId<>@ignoreMediaId"
                cmdText += " ORDER BY MediaId"

                Using dbCmd As New SqlClient.SqlCommand(cmdText, con)
                    Try
                        dbCmd.Parameters.AddWithValue("@externalReference", externalReference)
                        ' The parameter is only added when the clause was added, so the command
                        ' text and the parameter list stay in step.
                        If ignoreMediaId IsNot Nothing Then dbCmd.Parameters.AddWithValue("@ignoreMediaId", ignoreMediaId)
                        mediaIds = New List(Of Integer)
                        Using dbr = Await dbCmd.ExecuteReaderAsync
                            Do While Await dbr.ReadAsync()
                                ' A NULL or missing MediaId reads as the default 0, and the check
                                ' below drops it along with any other non-positive id.
                                Dim mediaId = SafeItem(Of Integer)(dbr, "MediaId", 0)
                                If mediaId > 0 Then
                                    mediaIds.Add(mediaId)
                                End If
                            Loop
                        End Using 'dbR
                        ExitMethod2(DebugMode.Normal, $"found {mediaIds.Count} items")
                        Return mediaIds

                    Catch ex As Exception
                        ReportError($"reading the media ids for Media item with external reference '{externalReference}'", ex, silentMode)
                        ExitMethod2(DebugMode.Normal, "Failed")
                        Return Nothing
                    End Try


                End Using 'dbCmd
            End Using 'con
        Catch ex As Exception
            ReportError($"opening a connection to the database to read the  media ids for Media items with external reference '{externalReference}'", ex, silentMode)
            ExitMethod2(DebugMode.Normal, "failed")
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' store a MEDIA item's External Reference to the database
    ''' </summary>
    ''' <param name="mediaId">the MediaId to be found</param>
    ''' <param name="externalReference">the external reference to store</param>
    ''' <param name="silentMode">whether we should report errors, or ignore them and return an empty collection  </param>
    ''' <returns>true if successful</returns>
    ''' <remarks></remarks>
    Public Async Function SetItemExternalReferenceAsync(mediaId As Integer, externalReference As String, silentMode As Boolean) As Task(Of Boolean) Implements IMedia.SetItemExternalReferenceAsync

        EnterMethod2(DebugMode.Normal, $"mediaId {mediaId}, externalReference {externalReference}, silentMode {silentMode}")

        Try
            Using con = Await _MyriadDatabase.GetNewDbConnectionAsync(False)
                Dim cmdText As String
                ' LastModifiedDateUtc is stamped by the server clock in the same statement, so the
                ' timestamp changes only when the row is actually updated.
                cmdText = "UPDATE Media " &
                     vbNewLine & "SET ExternalReference=@ExternalReference, LastModifiedDateUtc=GETUTCDATE() " &
                     vbNewLine & "WHERE ((MediaId=@mediaId) " &
                     vbNewLine & ")"
                Using dbCmd As New SqlClient.SqlCommand(cmdText, con)
                    Try
                        dbCmd.Parameters.AddWithValue("@mediaId", mediaId)
                        ' A blank or whitespace reference is stored as NULL, which clears the
                        ' column rather than saving an empty string.
                        dbCmd.Parameters.AddWithValue("@ExternalReference", If(Not String.IsNullOrWhiteSpace(externalReference), externalReference, DBNull.Value))
                        ' ExecuteNonQueryRetryAsync is called with 5 and 250. Its result is the
                        ' affected row count, which is only logged.
                        Dim v = Await dbCmd.ExecuteNonQueryRetryAsync(5, 250)
                        ExitMethod2(DebugMode.Normal, $"updated {v} rows")
                        ' This returns True even when no row had this mediaId and zero rows were
                        ' updated. Only an exception gives False.
                        Return True
                    Catch ex As Exception
                        ReportError($"setting the external reference for Media item {mediaId} to '{externalReference}'", ex, silentMode)
                        ExitMethod2(DebugMode.Normal, "Failed")
                        Return False
                    End Try
                End Using 'dbCmd
            End Using 'con
        Catch ex As Exception
            ReportError($"opening a connection to the database to set the external reference for Media item {mediaId} to '{externalReference}'", ex, silentMode)
            ExitMethod2(DebugMode.Normal, "failed")
            Return False
        End Try


    End Function

#End Region


End Class
