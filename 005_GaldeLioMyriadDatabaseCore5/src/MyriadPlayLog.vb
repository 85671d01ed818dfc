' Writes play-history records to the PlayLogs table and reads them back for display, using
' connections handed out by the owning MyriadDatabase. AddPlayLogAsync turns a PlayLogItem into a
' parameterised INSERT, storing zero IDs and empty strings as NULL. ReadDisplayItemsAsync builds a
' SELECT whose WHERE clause grows with each requested filter, joins station, location, artist and
' title names, and wraps each row in a PlayLogItemViewModel. Database failures are reported
' through ___BRDebug and come back as False or Nothing. Both methods send usage events through a
' metrics watcher bound to this instance, and both dereference the database reference set by the
' Friend constructor.
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Text
Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.PlayHistory

Public Class MyriadPlayLog
    Implements IPlayLog, INotifyPropertyChanged


#Region "Stuff to implement notifications of changes to the object"
    'implementing INotifyPropertyChanged
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises PropertyChanged with this instance as sender; being Protected Friend, derived types
    ''' and code in the same assembly can raise it for any property name.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        'send the notification
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#End Region

    Public Property MyriadDatabase As MyriadDatabase
        Get
            Return _MyriadDatabase
        End Get
        Friend Set(value As MyriadDatabase)
            ' The Nothing test comes first because Equals cannot be called on a null reference, so
            ' the first assignment always notifies, even when the new value is itself Nothing;
            ' later assignments notify only when the value differs.
            If (_MyriadDatabase Is Nothing) OrElse (Not _MyriadDatabase.Equals(value)) Then
                _MyriadDatabase = value
                NotifyPropertyChanged(NameOf(MyriadDatabase))
            End If
        End Set
    End Property

#Region "Constructors"
    ''' <summary>
    ''' Kept private so code outside the class cannot create an instance without a database, which
    ''' both methods dereference directly.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Assigns through the property rather than the field, so the change check and notification
    ''' run; no handlers can be attached yet, so the event reaches nobody here.
    ''' </summary>
    Friend Sub New(database As MyriadDatabase)
        Me.MyriadDatabase = database
    End Sub
#End Region

#Region "Track Metrics"
    ''' <summary>
    ''' One watcher per instance, targeting this object; it records the add event and the read
    ''' duration, row count and span in hours.
    ''' </summary>
    Private ReadOnly MetricsWatcher As New Metrics.ObjectWatcher(Me)
#End Region

#Region "Methods"

    ''' <summary>
    ''' Returns True once the INSERT runs without an exception, and False for a null item or any
    ''' exception while connecting or executing. Errors are reported with the silent flag fixed at
    ''' True, whatever silentMode holds.
    ''' </summary>
    Public Async Function AddPlayLogAsync(playLogItem As PlayLogItem, silentMode As Boolean) As Task(Of Boolean) Implements IPlayLog.AddPlayLogAsync
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")

        'check what we've been sent
        If (playLogItem Is Nothing) Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No playLogItem supplied")
            ' Returning here keeps a null item away from GetMetricProps and GetMetricMetrics
            ' below.
            Return False
        End If

        'track metric for the event
        Dim metricProps As IDictionary(Of String, String) = playLogItem.GetMetricProps()
        ' The event is tracked before the database call, so it is recorded even if the insert
        ' later fails.
        MetricsWatcher.TrackEvent("PlayLog", metricProps, playLogItem.GetMetricMetrics())

        'create a new connection to the database
        Try
            ' The Using disposes the connection on every exit path, including the Return
            ' statements nested inside; a failure to obtain it lands in the outer Catch.
            Using Connection As SqlConnection = Await _MyriadDatabase.GetNewDbConnectionAsync(False)

#Region "Create the SQL command"
                'note the lack of fields pertaining to the encoder
                Dim newPlayLogItem As PlayLogItem = playLogItem
                ' Columns and values are matched by position, so a new field needs an entry at the
                ' same place in both lists plus a matching parameter below.
                Dim SQLText As String = "INSERT INTO [dbo].[PlayLogs]
    ([StationID]
    ,[StartDateTimeUtc]
    ,[EndDateTimeUtc]
    ,[MediaLength]
    ,[PlayRate]
    ,[PlayedDuration]
    ,[MediaId]
    ,[ItemTitleId]
    ,[FirstArtistId]
    ,[TitleOverride]
    ,[ContentType],[ItemType]
    ,[PlayedLocationId]
    ,[MyriadLoginName]
    ,[OnAirMode]
    ,[PreviewMode]
    ,[PlayMode],[SegmentType]
    ,[ListMode]
    ,[PlayerNumber]
    ,[PositionIndex]
    ,[LogReference]
    ,[ExtSchedulerReference]
    ,[HardwareState])
VALUES
    (@StationID
    ,@StartDateTimeUtc
    ,@EndDateTimeUtc
    ,@MediaLength
    ,@PlayRate
    ,@PlayedDuration
    ,@MediaId
    ,@ItemTitleId
    ,@FirstArtistId
    ,@TitleOverride
    ,@ContentType,@ItemType
    ,@PlayedLocationId
    ,@MyriadLoginName
    ,@OnAirMode
    ,@PreviewMode
    ,@PlayMode,@SegmentType
    ,@ListMode
    ,@PlayerNumber
    ,@PositionIndex
    ,@LogReference
    ,@ExtSchedulerReference
    ,@HardwareState)
"

                Using Cmd As New SqlCommand(SQLText, Connection)
                    'add the paramaters
                    Cmd.Parameters.AddWithValue("@StationId", newPlayLogItem.StationId)

                    ' Typed explicitly as DateTime2 because AddWithValue would infer DateTime,
                    ' whose precision is about 3 ms and whose range starts in 1753.
                    Cmd.Parameters.Add("@StartDateTimeUtc", SqlDbType.DateTime2).Value = newPlayLogItem.StartDateTimeUtc
                    Cmd.Parameters.Add("@EndDateTimeUtc", SqlDbType.DateTime2).Value = newPlayLogItem.EndDateTimeUtc

                    ' Durations are stored as seconds, e.g. 3 min 30.5 s becomes 210.5; the reader
                    ' converts them back with TimeSpan.FromSeconds.
                    Cmd.Parameters.AddWithValue("@MediaLength", newPlayLogItem.MediaLength.TotalSeconds)
                    ' Both 0 and 1 are written as NULL, e.g. 1.0 gives NULL while 1.05 is stored
                    ' as-is; the reader passes 1.0 as the fallback for this column, so a rate of 0
                    ' comes back as 1.0.
                    Cmd.Parameters.AddWithValue("@PlayRate", If((newPlayLogItem.PlayRate <> 0.0) AndAlso (newPlayLogItem.PlayRate <> 1.0), newPlayLogItem.PlayRate, DBNull.Value))
                    Cmd.Parameters.AddWithValue("@PlayedDuration", newPlayLogItem.PlayedDuration.TotalSeconds)
                    Cmd.Parameters.AddWithValue("@MediaId", newPlayLogItem.MediaId)
                    ' An ID of 0 is written as NULL, so the LEFT OUTER JOINs in the read query
                    ' match no row and the joined name comes back NULL; the reader passes 0 as the
                    ' fallback, giving back the original value.
                    Cmd.Parameters.AddWithValue("@ItemTitleId", If(newPlayLogItem.ItemTitleId <> 0, newPlayLogItem.ItemTitleId, DBNull.Value))
                    Cmd.Parameters.AddWithValue("@FirstArtistId", If(newPlayLogItem.FirstArtistId <> 0, newPlayLogItem.FirstArtistId, DBNull.Value))
                    ' Nothing and the empty string are both stored as NULL, so they cannot be told
                    ' apart once read back.
                    Cmd.Parameters.AddWithValue("@TitleOverride", If(String.IsNullOrEmpty(newPlayLogItem.TitleOverride), DBNull.Value, newPlayLogItem.TitleOverride))
                    Cmd.Parameters.AddWithValue("@ContentType", newPlayLogItem.ContentType)
                    Cmd.Parameters.AddWithValue("@ItemType", newPlayLogItem.ItemType)

                    Cmd.Parameters.AddWithValue("@PlayedLocationId", If(newPlayLogItem.PlayedLocationId <> 0, newPlayLogItem.PlayedLocationId, DBNull.Value))
                    Cmd.Parameters.AddWithValue("@MyriadLoginName", If(String.IsNullOrEmpty(newPlayLogItem.MyriadLoginName), DBNull.Value, newPlayLogItem.MyriadLoginName))
                    Cmd.Parameters.AddWithValue("@OnAirMode", newPlayLogItem.OnAirMode)
                    Cmd.Parameters.AddWithValue("@PreviewMode", newPlayLogItem.PreviewMode)
                    Cmd.Parameters.AddWithValue("@PlayMode", newPlayLogItem.PlayMode)
                    Cmd.Parameters.AddWithValue("@SegmentType", newPlayLogItem.SegmentType)
                    Cmd.Parameters.AddWithValue("@ListMode", newPlayLogItem.ListMode)
                    Cmd.Parameters.AddWithValue("@PlayerNumber", newPlayLogItem.PlayerNumber)
                    ' A PositionIndex or LogReference of 0 is stored as NULL, so in the table it
                    ' is indistinguishable from a value that was never set.
                    Cmd.Parameters.AddWithValue("@PositionIndex", If(newPlayLogItem.PositionIndex <> 0, newPlayLogItem.PositionIndex, DBNull.Value))
                    Cmd.Parameters.AddWithValue("@LogReference", If(newPlayLogItem.LogReference <> 0, newPlayLogItem.LogReference, DBNull.Value))
                    Cmd.Parameters.AddWithValue("@ExtSchedulerReference", If(String.IsNullOrEmpty(newPlayLogItem.ExtSchedulerReference), DBNull.Value, newPlayLogItem.ExtSchedulerReference))
                    Cmd.Parameters.AddWithValue("@HardwareState", If(String.IsNullOrEmpty(newPlayLogItem.HardwareState), DBNull.Value, newPlayLogItem.HardwareState))

                    Try
                        'exec the SQL
                        Dim NumRows As Integer = Await DatabaseFn.ExecuteNonQueryRetryAsync(Cmd, 5, 50)
                        ' The Integer row count converts to Boolean, so any nonzero count takes
                        ' this branch; both branches return True and differ only in the debug
                        ' message.
                        If NumRows Then
                            'success
                            ___BRDebug.ExitMethod2(DebugMode.Normal, "Success")
                            Return True
                        End If
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "nothing written")
                        Return True
                    Catch ex As SqlException
                        ' SqlException and any other exception are handled identically: reported,
                        ' then False.
                        ___BRDebug.ReportError(String.Format("adding an entry to the Play Logs ({0})", playLogItem.ToString), ex, True)
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "failed")
                        Return False
                    Catch ex As Exception
                        ___BRDebug.ReportError(String.Format("adding an entry to the Play Logs ({0})", playLogItem.ToString), ex, True)
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "failed")
                        Return False
                    Finally
                        ' Runs after the return value has been chosen; the enclosing Using
                        ' disposes the connection again afterwards.
                        Connection.Close()
                    End Try
                End Using
#End Region

            End Using
        Catch ex As Exception
            ' Catches failures to get a connection as well as anything thrown while building the
            ' command outside the inner Try.
            ___BRDebug.ReportError($"opening a connection to the database to add a Play Log Item ({playLogItem.ToString})", ex, True)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "failed")
            Return False
        End Try


    End Function


    ''' <summary>
    ''' Returns Nothing for missing params, an unset or reversed time range, or any exception; an
    ''' empty list means the query ran and matched no rows, so callers must tell the two apart.
    ''' </summary>
    Public Async Function ReadDisplayItemsAsync(params As IPlayLog.ReadDisplayItemsParams, silentMode As Boolean) As Task(Of List(Of PlayLogItemViewModel)) Implements IPlayLog.ReadDisplayItemsAsync
        ___BRDebug.EnterMethod2(DebugMode.Normal, $"silentMode: {silentMode}")

        'check what we've got
        If (params Is Nothing) Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "no params supplied")
            Return Nothing
        End If
        ' params2 is the same object as params, used for the rest of the method.
        Dim params2 As IPlayLog.ReadDisplayItemsParams = params

        'debug
        Dim DebugStr As String = String.Format("startDateTimeUtc: {0}, endDateTimeUtc: {1}, onairOnly:{2}", params2.StartDateTimeUtc.ToString, params2.EndDateTimeUtc.ToString, params2.OnAirOnly.ToString)
        ___BRDebug.Append(DebugStr, DebugMode.Normal, DebugIndent.None)

        'check we've got what we need
        If (params2.StartDateTimeUtc.Equals(Nothing) Or params2.EndDateTimeUtc.Equals(Nothing)) Then
            'no
            ___BRDebug.ExitMethod2(DebugMode.Normal, "start or end time is missing")
            ' Equals(Nothing) matches the default value of the time type, so an unset start or end
            ' is rejected here.
            Return Nothing
        End If

        'check the start and end time are the correct way round
        If (params2.EndDateTimeUtc < params2.StartDateTimeUtc) Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "end time is before start time")
            ' Equal start and end times pass this check and query a single instant.
            Return Nothing
        End If

        'track metric for the event
        Dim timeTakenStopwatch As Stopwatch = Stopwatch.StartNew() 'start the stop watch before we wait for the database connection
        Dim aditionalPropertiesAndMetrics As New Dictionary(Of String, Double)
        ' Span of the request in hours, e.g. 06:00 to 18:30 gives 12.5, sent with the read event
        ' at the end.
        Dim numberHours As Double = (params2.EndDateTimeUtc - params2.StartDateTimeUtc).TotalHours
        aditionalPropertiesAndMetrics.Add("numberHours", numberHours)

        Dim PlayLogResults As New List(Of PlayLogItemViewModel)
        'try and do it
        Try
            ' A failure to obtain the connection is handled by the outer Catch, which reports with
            ' the caller's silentMode.
            Using Connection As SqlConnection = Await _MyriadDatabase.GetNewDbConnectionAsync(False)

#Region "Create the SQL command string"
                'create a base string
                Dim sqlQuery As New StringBuilder("SELECT PlayLogs.Reference, PlayLogs.StationID, PlayLogs.StartDateTimeUtc,PlayLogs.EndDateTimeUtc, PlayLogs.MediaLength,PlayLogs.PlayRate, PlayLogs.PlayedDuration, PlayLogs.MediaId, PlayLogs.ItemTitleId, PlayLogs.FirstArtistId, 
    PlayLogs.TitleOverride, PlayLogs.ContentType, PlayLogs.ItemType, PlayLogs.PlayedLocationId, PlayLogs.MyriadLoginName, PlayLogs.OnAirMode, PlayLogs.PreviewMode, PlayLogs.PlayMode, 
    PlayLogs.SegmentType, PlayLogs.ListMode, PlayLogs.PlayerNumber, PlayLogs.PositionIndex, PlayLogs.LogReference, PlayLogs.ExtSchedulerReference, PlayLogs.HardwareState, ItemTitles.ItemTitle, 
    Artists.ArtistName, Locations.LocationName,Locations.NetworkName,Stations.StationName
FROM PlayLogs LEFT OUTER JOIN
    Stations ON PlayLogs.StationID = Stations.StationID LEFT OUTER JOIN
    Locations ON PlayLogs.PlayedLocationId = Locations.LocationID LEFT OUTER JOIN
    Artists ON PlayLogs.FirstArtistId = Artists.ArtistId LEFT OUTER JOIN
    ItemTitles ON PlayLogs.ItemTitleId = ItemTitles.ItemTitleId")
                ' create the where statement
                Dim whereClause As New StringBuilder("StartDateTimeUtc>=@StartDateTime AND StartDateTimeUtc<=@EndDateTime")
                'if we have station Id information
                If (params2.StationId >= 0) Then
                    ' A negative StationId means no station filter, while 0 filters to station 0.
                    ' This test must match the one guarding the parameter below, or SQL Server
                    ' rejects the query for an undeclared variable.
                    whereClause.Append(" AND PlayLogs.StationId=@StationId")
                End If
                'if we have location information
                If (params2.LocationId >= 0) Then
                    ' Same convention as StationId. Example: StationId 3, LocationId -1, OnAirOnly
                    ' True, IncludePreviews False and no other options give
                    ' "StartDateTimeUtc>=@StartDateTime AND StartDateTimeUtc<=@EndDateTime AND
                    ' PlayLogs.StationId=@StationId AND OnAirMode<>0 AND PreviewMode=0".
                    whereClause.Append(" AND PlayLogs.PlayedLocationId=@LocationId")
                End If
                ' if we want onair only results
                If (params2.OnAirOnly) Then whereClause.Append(" AND OnAirMode<>0")
                'if we dont want previews
                If Not (params2.IncludePreviews) Then whereClause.Append(" AND PreviewMode=0")
                'if we want a media Id range
                If (params2.UseMediaIdRange) Then whereClause.Append(" AND (PlayLogs.MediaId>=@StartMediaID AND PlayLogs.MediaId<=@EndMediaId)")
                'if we want a media type
                If (params2.UseItemType) Then whereClause.Append(" AND (PlayLogs.ItemType=@ItemType)")

                'add the where statement
                sqlQuery.AppendFormat(" WHERE {0}", whereClause.ToString)

                'add the sort order (oldest->newest)
                sqlQuery.Append(" ORDER BY StartDateTimeUtc ASC")

#End Region
                'create the command, passing it both the SQL statement and the SQL connection
                Using Cmd As New SqlCommand(sqlQuery.ToString, Connection)
                    'add the parameters
                    Cmd.Parameters.AddWithValue("@StartDateTime", params2.StartDateTimeUtc.ToUniversalTime)
                    ' Both bounds are converted to UTC to match the stored columns, and both
                    ' comparisons are inclusive, so a row starting exactly at the end time is
                    ' returned.
                    Cmd.Parameters.AddWithValue("@EndDateTime", params2.EndDateTimeUtc.ToUniversalTime)
                    'if appropriate
                    If (params2.StationId >= 0) Then
                        ' Added under the same condition as its WHERE clause, so clause and
                        ' parameter always appear together.
                        Cmd.Parameters.AddWithValue("@StationId", params2.StationId)
                    End If
                    'if appropriat
                    If (params2.LocationId >= 0) Then
                        Cmd.Parameters.AddWithValue("@LocationId", params2.LocationId)
                    End If
                    'if we want a media Id range
                    If (params2.UseMediaIdRange) Then
                        Cmd.Parameters.AddWithValue("@StartMediaID", params2.StartMediaId)
                        ' Both ends of the media ID range are inclusive, matching the >= and <= in
                        ' the clause.
                        Cmd.Parameters.AddWithValue("@EndMediaId", params2.EndMediaId)
                    End If
                    'if we want a media type
                    If (params2.UseItemType) Then
                        ' Typed explicitly as Int; params and params2 refer to the same object, so
                        ' either gives the same ItemType.
                        Cmd.Parameters.Add(New SqlParameter("@ItemType", SqlDbType.Int) With {.Value = params.ItemType})
                    End If

                    ' Any failure while reading rows returns Nothing, discarding rows already
                    ' collected, and is reported with the caller's silentMode.
                    Try
                        'execute the command and get back a Data Reader
                        Dim Reader As SqlDataReader = Await Cmd.ExecuteReaderAsync
                        'get the results
                        While Await Reader.ReadAsync
                            'get a new item view model
                            Dim playLogItemVm As New PlayLogItemViewModel(New PlayLogItem)
                            ' Each row fills a new PlayLogItem from the PlayLogs columns, then the
                            ' view model's name fields from the joined tables.
                            With playLogItemVm
                                'fill it
                                With .PlayLog
                                    'common playlog
                                    .Reference = SafeItem(Of Integer)(Reader, "Reference", 0)
                                    ' StationId falls back to -1 while the other IDs fall back to
                                    ' 0.
                                    .StationId = SafeItem(Of Integer)(Reader, "StationId", -1)

                                    'specify kind as rest feed expects local, which figures
                                    .StartDateTimeUtc = DateTime.SpecifyKind(SafeItem(Of DateTime)(Reader, "StartDateTimeUtc", Nothing), DateTimeKind.Utc)
                                    ' SpecifyKind marks the value as UTC without shifting the
                                    ' clock time, since the reader hands back datetime2 values
                                    ' with an unspecified kind.
                                    .EndDateTimeUtc = DateTime.SpecifyKind(SafeItem(Of DateTime)(Reader, "EndDateTimeUtc", Nothing), DateTimeKind.Utc)

                                    ' Read as Single and turned back into a TimeSpan, e.g. 210.5
                                    ' becomes 3 min 30.5 s.
                                    .MediaLength = TimeSpan.FromSeconds(SafeItem(Of Single)(Reader, "MediaLength", 0.0))
                                    .PlayedDuration = TimeSpan.FromSeconds(SafeItem(Of Single)(Reader, "PlayedDuration", 0.0))
                                    ' Fallback 1.0 pairs with the insert, which writes rates of 0
                                    ' and 1 as NULL.
                                    .PlayRate = SafeItem(Of Single)(Reader, "PlayRate", 1.0)
                                    .MediaId = SafeItem(Of Integer)(Reader, "MediaId", 0)
                                    .ItemTitleId = SafeItem(Of Integer)(Reader, "ItemTitleId", 0)
                                    .FirstArtistId = SafeItem(Of Integer)(Reader, "FirstArtistId", 0)
                                    .TitleOverride = SafeItem(Of String)(Reader, "TitleOverride", Nothing)
                                    .PlayedLocationId = SafeItem(Of Integer)(Reader, "PlayedLocationId", 0)
                                    .MyriadLoginName = SafeItem(Of String)(Reader, "MyriadLoginName", Nothing)
                                    ' Enum columns are read through SafeItem with an explicit
                                    ' fallback member for each.
                                    .ContentType = SafeItem(Of MediaItem.ContentTypesEnum)(Reader, "ContentType", MediaItem.ContentTypesEnum.AudioFile)
                                    .ItemType = SafeItem(Of MediaItemTypes)(Reader, "ItemType", MediaItemTypes.None)
                                    .OnAirMode = SafeItem(Of PlayLogItem.OnAirModeFlags)(Reader, "OnAirMode", PlayLogItem.OnAirModeFlags.NotPlayingOnSpot)
                                    .PreviewMode = SafeItem(Of Boolean)(Reader, "PreviewMode", False)
                                    .PlayMode = SafeItem(Of MediaPlayerState.PlayModeEnum)(Reader, "PlayMode", MediaPlayerState.PlayModeEnum.NotSet)
                                    .SegmentType = SafeItem(Of MediaPlayerState.SegmentTypeEnum)(Reader, "SegmentType", MediaPlayerState.SegmentTypeEnum.None)
                                    .ListMode = SafeItem(Of Boolean)(Reader, "ListMode", False)
                                    .PlayerNumber = SafeItem(Of Integer)(Reader, "PlayerNumber", 0)
                                    .PositionIndex = SafeItem(Of Integer)(Reader, "PositionIndex", 0)
                                    .LogReference = SafeItem(Of Integer)(Reader, "LogReference", 0)
                                    .ExtSchedulerReference = SafeItem(Of String)(Reader, "ExtSchedulerReference", Nothing)
                                    .HardwareState = SafeItem(Of String)(Reader, "HardwareState", Nothing)
                                End With
                                'view model
                                .ItemTitle = SafeItem(Of String)(Reader, "ItemTitle", Nothing)
                                ' Names come from LEFT OUTER JOINs, so they are NULL when the ID
                                ' was stored as NULL or has no matching row in the joined table.
                                .FirstArtistName = SafeItem(Of String)(Reader, "ArtistName", Nothing)
                                .LocationName = SafeItem(Of String)(Reader, "LocationName", Nothing)
                                .LocationNetworkName = SafeItem(Of String)(Reader, "NetworkName", Nothing)
                                .StationName = SafeItem(Of String)(Reader, "StationName", Nothing)
                            End With
                            'add to the results
                            PlayLogResults.Add(playLogItemVm)
                        End While
                    Catch ex As Exception
                        ' The range in the error text is shown in local time, unlike the UTC
                        ' values used in the query.
                        Dim BadnessStr As String = String.Format("reading Play logs ({0} to {1}) from the Database", params2.StartDateTimeUtc.ToLocalTime.ToString, params2.EndDateTimeUtc.ToLocalTime.ToString)
                        ___BRDebug.ReportError(BadnessStr, ex, silentMode)
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "failed to read items")
                        Return Nothing
                    End Try
                End Using
            End Using
        Catch ex As Exception
            Dim BadnessStr As String = String.Format("getting a connection to the database to read Play logs ({0} to {1}) from the Database", params2.StartDateTimeUtc.ToLocalTime.ToString, params2.EndDateTimeUtc.ToLocalTime.ToString)
            ___BRDebug.ReportError(BadnessStr, ex, silentMode)
            ' Unlike the other exits, this one logs through ExitMethod at the Trivial level.
            ___BRDebug.ExitMethod(DebugMode.Trivial, "Failed")
            Return Nothing
        End Try

        'stop the stopwatch
        timeTakenStopwatch.Stop()
        'track the event
        MetricsWatcher.TrackMetric("ReadDisplayItemsDuration", timeTakenStopwatch.ElapsedMilliseconds, Nothing)
        ' Metrics are recorded only on the success path; the elapsed time includes waiting for the
        ' connection because the stopwatch started before it.
        aditionalPropertiesAndMetrics.Add("timeTakenDuration", timeTakenStopwatch.ElapsedMilliseconds)
        aditionalPropertiesAndMetrics.Add("resultsCount", PlayLogResults.Count)
        MetricsWatcher.TrackEvent("ReadDisplayItemsAsync", Nothing, aditionalPropertiesAndMetrics)

        'done
        ___BRDebug.ExitMethod2(DebugMode.Normal, "")
        ' May be empty when no rows matched; never Nothing on this path.
        Return PlayLogResults
    End Function


#End Region


    ''' <summary>
    ''' Backing field for MyriadDatabase, assigned only through the property setter so changes raise
    ''' PropertyChanged.
    ''' </summary>
    Private _MyriadDatabase As MyriadDatabase
End Class
