' Writes and reads per-item fields of the Media table and its MediaCopyright row, each call over
' its own short-lived SQL Server connection. Every public method gets a connection from
' _MyriadDatabase and runs parameterised commands. It logs entry and exit through ___BRDebug. Any
' exception becomes a reported error and a False or Nothing result, so nothing is thrown to the
' caller. WriteItemMultipleFieldsAsync checks flags on WriteMultipleFieldsClass to decide which
' statements and columns to build, so only requested fields are touched. None of the methods needs
' another to be called first.
Imports System.Threading.Tasks
Imports GaldeLio.Common5
Imports GaldeLio.Common5.CommonFn
Imports GaldeLio.MyriadDatabaseCore5.Strings
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.Common5.Data
Imports System.Data.SqlClient

Partial Public Class MyriadMedia
    Implements IMedia, ComponentModel.INotifyPropertyChanged

#Region "Write Methods"
    ''' <summary>
    '''     Writes a Last Updated Date in UTC time to the database
    ''' </summary>
    ''' <param name="mediaId"></param>
    ''' <param name="lastUpdatedUTC"></param>
    ''' <returns></returns>
    Public Async Function WriteItemLastUpdatedAsync(mediaId As Integer, lastUpdatedUTC As Date, silentMode As Boolean) As Task(Of Boolean)
        ' Returns True whenever the UPDATE runs without throwing. An unknown mediaId updates 0
        ' rows and still returns True, and that count only reaches the debug log.
        Const methodName = "WriteItemLastUpdatedAsync"
        ___BRDebug.EnterMethod(DebugMode.Normal, $"mediaId {mediaId}, lastUpdatedUTC {lastUpdatedUTC.ToString}, silentMode {silentMode}")

        ' An unspecified Kind is treated as local time so that ToUniversalTime on the parameter
        ' converts it. For example, 12:00 Unspecified on a UTC+2 machine is stored as 10:00, while
        ' a value already of Kind Utc is stored unchanged.
        If lastUpdatedUTC.Kind = DateTimeKind.Unspecified Then lastUpdatedUTC = DateTime.SpecifyKind(lastUpdatedUTC, DateTimeKind.Local)
        Try
            ' The outer Try reports failures to get a connection, and the inner Try reports
            ' failures of the statement itself, so the two cases log different messages.
            Using cn = Await _MyriadDatabase.GetNewDbConnectionAsync(False)
                Dim SQL = "UPDATE Media 
SET LastModifiedDateUtc=@lastUpdatedUTC
WHERE ((MediaId=@mediaId) 
)"
                Using cmd = New SqlClient.SqlCommand(SQL, cn)
                    cmd.Parameters.AddWithValue("@mediaId", mediaId)
                    cmd.Parameters.AddWithValue("@lastUpdatedUTC", lastUpdatedUTC.ToUniversalTime)
                    Try
                        Dim res = Await DatabaseFn.ExecuteNonQueryRetryAsync(cmd, 5, 250)
                        ___BRDebug.ExitMethod($"updated {res} rows")
                        Return True
                    Catch ex As Exception
                        ___BRDebug.ReportError($"updating the last updated information for Media item {mediaId}", ex, silentMode)
                        Return False
                    End Try
                End Using
            End Using
        Catch ex As Exception
            ___BRDebug.ReportError($"opening a connection to the database to update the Last Updated information for Media item {mediaId}", ex, silentMode)
            ___BRDebug.ExitMethod("failed")
            Return False
        End Try
    End Function


    ''' <summary>
    '''     Writes a Multiple Fields to the database
    ''' </summary>
    ''' <param name="mediaId"></param>
    ''' <param name="params"></param>
    ''' <returns></returns>
    Public Async Function WriteItemMultipleFieldsAsync(mediaId As Integer, params As WriteMultipleFieldsClass, silentMode As Boolean) As Task(Of Boolean)
        Const methodName = "WriteItemMultipleFieldsAsync"
        ' A missing params object ends the call with False before any connection is opened or
        ' entry is logged.
        If params Is Nothing Then
            ___BRDebug.Append("Enter:Exit WriteItemMultipleFieldsAsync as no Params", DebugMode.Normal, DebugIndent.None)
            Return False
        End If
        Dim p = params
        ___BRDebug.EnterMethod2(DebugMode.Normal, $"mediaId {mediaId}, {p.ToString}, silentMode:{silentMode}")
        Try
            Using cn = Await _MyriadDatabase.GetNewDbConnectionAsync(False)
                If p.HasItemChanges Then
                    ' LastModifiedDateUtc comes from the SQL Server clock rather than a parameter.
                    ' When HasFirstReleaseYear is False, the statement sets only that timestamp
                    ' before the WHERE clause.
                    Dim SQL = "UPDATE Media SET LastModifiedDateUtc=GETUTCDATE() "
                    If p.HasFirstReleaseYear Then
                        SQL &= ", FirstReleaseYear=@firstReleaseYear"
                    End If
                    SQL &= " WHERE ((MediaId=@mediaId))"

                    Using cmd = New SqlClient.SqlCommand(SQL, cn)
                        cmd.Parameters.AddWithValue("@mediaId", mediaId)
                        If p.HasFirstReleaseYear Then
                            cmd.Parameters.AddWithValue("@firstReleaseYear", p.FirstReleaseYear)
                        End If
                        Try
                            Dim res = Await DatabaseFn.ExecuteNonQueryRetryAsync(cmd, 5, 250)
                            ___BRDebug.Append($"updated {res} rows", DebugMode.Normal, DebugIndent.None)
                        Catch ex As Exception
                            ___BRDebug.ReportError($"updating the multiple data fields ({p.ToString}) for Media item {mediaId}", ex, silentMode)
                            ___BRDebug.ExitMethod2(DebugMode.Normal, "failed")
                            Return False
                        End Try
                    End Using
                End If
                If p.HasCopyrightChanges Then
                    ' Shared by the UPDATE and INSERT commands so both get the same parameter
                    ' values, with StartOffset always 0.
                    Dim CopyrightMaker = Sub(cmd As SqlClient.SqlCommand, isInsert As Boolean)
                                             cmd.Parameters.AddWithValue("@MediaId", mediaId)
                                             cmd.Parameters.AddWithValue("@StartOffset", 0)
                                             If p.HasISRC Then
                                                 cmd.Parameters.AddWithValue("@ISRC", p.ISRC)
                                             End If
                                         End Sub

                    ' Assigning MediaId to itself keeps the SET clause valid when no ISRC is
                    ' supplied, so the row-count check below still works.
                    Dim SQL = "UPDATE [MediaCopyright] SET [MediaId] = @MediaId"
                    If p.HasISRC Then
                        SQL &= ",[ISRC] = @ISRC"
                    End If
                    SQL &= " WHERE [MediaId]=@MediaId"

                    Using cmd = New SqlClient.SqlCommand(SQL, cn)
                        CopyrightMaker(cmd, False)
                        Try
                            Dim updated = cmd.ExecuteNonQuery()
                            ' Zero rows means no MediaCopyright row matched this MediaId, so a new
                            ' one is inserted instead.
                            If updated = 0 Then
                                ___BRDebug.Append("No UPDATE, so INSERTing", DebugMode.Normal, DebugIndent.None)
                                Dim insSQL = "INSERT INTO [MediaCopyright] ([MediaId],[StartOffset]"
                                insSQL &= ",[ISRC]"
                                insSQL &= ")"

                                insSQL &= " VALUES (@MediaId,@StartOffset"
                                insSQL &= ",@ISRC"
                                insSQL &= ")"

                                Using inscmd = New SqlClient.SqlCommand(insSQL, cn)
                                    CopyrightMaker(inscmd, True)
                                    Try
                                        ' The number of inserted rows returned by the call is
                                        ' joined into the log message.
                                        ___BRDebug.Append(DatabaseFn.ExecuteNonQueryRetry(inscmd, 5, 250) & " INSERTed", DebugMode.Normal, DebugIndent.None)
                                    Catch ex As Exception
                                        ___BRDebug.ReportError($"adding the copyright details to Media item {mediaId}", ex, silentMode)
                                        ___BRDebug.ExitMethod("failed to insert into MediaCopyright")
                                        Return False
                                    End Try
                                End Using
                            End If
                        Catch ex As Exception
                            ___BRDebug.ReportError($"updating a media items copyright details in the Database {mediaId}", ex, silentMode)
                            ___BRDebug.ExitMethod("failed to write copyright")
                            Return False
                        End Try
                    End Using
                End If

            End Using
            ' True is also returned when neither HasItemChanges nor HasCopyrightChanges is set; in
            ' that case a connection is opened and closed with no statement run.
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Success")
            Return True
        Catch ex As Exception
            ___BRDebug.ReportError($"opening a connection to the database to update multiple data fields ({p.ToString}) for Media item {mediaId}", ex, silentMode)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "failed")
            Return False
        End Try
    End Function

#End Region

#Region "Read Methods"
    ''' <summary>
    '''     Reads the Item Status linked to the media item
    ''' </summary>
    ''' <param name="mediaId"></param>
    ''' <param name="silentMode"></param>
    ''' <returns></returns>
    Public Async Function ReadItemStatusAsync(mediaId As Integer, silentMode As Boolean) As Task(Of ReadItemStatusResult)
        Const methodName = "ReadItemStatusAsync"
        ___BRDebug.EnterMethod2(DebugMode.Normal, $"mediaId {mediaId}, silentMode {silentMode}")
        Try
            Using cn = Await _MyriadDatabase.GetNewDbConnectionAsync(False)
                ' The LEFT OUTER JOIN keeps Media rows whose ItemTitleId has no ItemTitles match,
                ' so such an item is still found, and TOP 1 limits the result to a single row.
                Dim SQL = "SELECT TOP 1 ItemTitles.ItemTitle, Media.ItemStatus,Media.ItemStatusReference,Media.[Length] 
FROM [Media] LEFT OUTER JOIN ItemTitles ON Media.ItemTitleId=ItemTitles.ItemTitleId
WHERE Media.MediaId=@MediaId"
                Using cmd = New SqlCommand(SQL, cn)
                    cmd.Parameters.AddWithValue("@mediaId", mediaId)
                    Try
                        Using reader = Await cmd.ExecuteReaderAsync
                            ' Only the first row is read, and getting no row means no Media row
                            ' has this MediaId.
                            If Await reader.ReadAsync Then
                                Dim res = New ReadItemStatusResult
                                With res
                                    .MediaId = mediaId
                                    ' An item without a matching title row gets an empty ItemTitle
                                    ' here.
                                    .ItemTitle = reader.SafeItem("ItemTitle", "")
                                    ' Length is held in seconds, so a stored 183.5 becomes a
                                    ' TimeSpan of 3 minutes 3.5 seconds.
                                    .TotalLength = TimeSpan.FromSeconds(reader.SafeItem(Of Double)("Length", 0.0))
                                    ' A missing status reads as Normal, the flags value 0.
                                    .ItemStatus = reader.SafeItem(Of MediaItem.ItemStatusFlags)("ItemStatus", MediaItem.ItemStatusFlags.Normal)
                                    .ItemStatusReference = reader.SafeItem("ItemStatusReference", "")
                                End With
                                ___BRDebug.ExitMethod2(DebugMode.Normal, "Found item, returning status")
                                Return res
                            End If
                        End Using
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "no item found, returning nothing")
                        ' Callers get Nothing both when the item is missing and when reading or
                        ' connecting fails, so a Nothing result alone does not say which of these
                        ' happened.
                        Return Nothing
                    Catch ex As Exception
                        ___BRDebug.ReportError($"reading the status for Media item {mediaId} ", ex, silentMode)
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "Failed")
                        Return Nothing
                    End Try
                End Using
            End Using
        Catch ex As Exception
            ___BRDebug.ReportError($"opening a connection to the database to read the status for Media item {mediaId}", ex, silentMode)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "failed")
            Return Nothing
        End Try
    End Function

#End Region

End Class
