' Keeps this PC's settings in step with the database and sends database and station statistics to
' the metrics service. ReloadSettingsAsync re-reads the global settings and each cached shared
' station settings object over one connection. It then refreshes the notification cache so
' listeners pick up settings changed elsewhere. SendDatabaseStatisticsAsync runs several queries,
' each in its own Try so one failing query leaves the others reported, and publishes the results
' as two events plus a timing metric. Failures in either path go to ReportError with the caller's
' silentMode flag rather than being thrown.
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Threading
Imports System.Xml.Serialization
Imports System.Xml.XPath
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.Directory5
Imports GaldeLio.Multimedia5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.LicensingCore5
Imports Prism.Events

Partial Public Class MyriadDatabase
    Inherits MyriadDatabaseBase

#Region "  --- Settings ---  "

    ''' <summary>
    ''' Returns True once the settings and notification cache are reloaded, or False if any step
    ''' throws; the error is reported rather than propagated, so callers must check the result.
    ''' </summary>
    Public Async Function ReloadSettingsAsync(silentMode As Boolean) As Task(Of Boolean)
        '  --- when other PCs change the settings in the database we need a way for the PCs deeper inside the system to pick up those settings ---

        'load all the database main settings just in case they have been modified by another PC
        Try
            Using conn = Await GetNewDbConnectionAsync(False)
                DatabaseSettings.LoadSettings(conn)
                Dim sharedSettings As List(Of StationSettings)
                ' The cached values are copied to a list under the lock and read afterwards, so
                ' the lock is not held during database reads and changes to the dictionary cannot
                ' disturb the loop.
                SyncLock _SharedStationSettingsLock
                    sharedSettings = _SharedStationSettingsDictionary.Values.ToList()
                End SyncLock
                For Each cached In sharedSettings
                    ' Each cached object reloads itself for the station id it already holds, so
                    ' existing references see the new values without being replaced.
                    cached.ReadSettings(conn, cached.SettingsStationId, silentMode)
                Next
            End Using

            'when the notification caches are updated this generates a notification to refresh any settings which may have been changed by other PCs
            Await NotificationManager.CheckUpdateNotificationCacheFromDbAsync(True, silentMode)

            Return True

        Catch ex As Exception
            ReportError("couldn't open a connection to the database to reload the settings", ex, silentMode)
            Return False
        End Try
    End Function


#End Region


    ''' <summary>
    ''' takes the current database statistics, and submits them to the AI system so that we can spot problems and errors in advance
    ''' </summary>
    Public Async Sub SendDatabaseStatisticsAsync(sharedProps As Dictionary(Of String, String), silentMode As Boolean)
        ' Nothing is queried when metrics are not set up. As an Async Sub this cannot be awaited
        ' and its exceptions cannot reach the caller, which is why every failure is caught and
        ' reported here.
        If Metrics.IsInitialized Then
            Dim startTime = DateTime.Now

            If sharedProps Is Nothing Then sharedProps = New Dictionary(Of String, String)
            ' A copy of the shared properties is made so the caller's dictionary is never changed;
            ' metricProps carries the string properties while metricsProps below carries the
            ' numeric values.
            Dim metricProps As New Dictionary(Of String, String)(sharedProps)

            Try
                Using conn = GetNewDbConnection(False)
                    '   --- read the overall statistics ---
                    Const countSQL = "SELECT count([MediaId]) FROM [Media]"
                    ' Only items with a positive length and an ItemStatus of NULL or 0 count
                    ' toward the total duration.
                    Const lengthSQL = "SELECT round(sum([Media].[Length]),0) FROM [Media] " & _
                                      " WHERE [Media].[Length]>0 AND (ItemStatus is NULL or ItemStatus=0) "
                    Dim metricsProps As New Dictionary(Of String, Double)
                    Try
                        Using sig = New SqlCommand(countSQL, conn)
                            Dim res = Await sig.ExecuteScalarAsync()
                            metricsProps.Add("mediaItemsCount", res)
                        End Using
                        Using sig = New SqlCommand(lengthSQL, conn)
                            Dim res = Await sig.ExecuteScalarAsync()
                            ' SUM returns NULL when no rows match, so that case becomes 0; the
                            ' seconds are then sent as milliseconds, e.g. a total of 3600 becomes
                            ' 3,600,000.
                            Dim lengthSeconds As Double = If(IsDBNull(res), 0, res)
                            metricsProps.Add("mediaItemsDuration", TimeSpan.FromSeconds(lengthSeconds).TotalMilliseconds)
                        End Using
                    Catch ex As Exception
                        ReportError("reading basic database media Item statistics", ex, silentMode)
                    End Try

                    '   --- read the overall statistics categorised by ContentType ---
                    Const MediaItemByContentTypeSQL = "SELECT ContentType,count([MediaId]) AS [Count]" & _
                                                      " FROM [Media] Group By ([ContentType])"
                    Try
                        Using sig = New SqlCommand(MediaItemByContentTypeSQL, conn)
                            Using dr = Await sig.ExecuteReaderAsync()
                                While Await dr.ReadAsync()
                                    ' Rows whose ContentType reads back as the -1 fallback fail
                                    ' the check below and are left out of the counts.
                                    Dim ct = SafeItem(Of MediaItem.ContentTypesEnum)(dr, "ContentType", CType(-1, MediaItem.ContentTypesEnum))
                                    If ct >= 0 Then metricsProps.Add($"contentTypeCount.{ct.ToString}", SafeItem(Of Integer)(dr, "Count", 0))
                                End While
                            End Using
                        End Using
                    Catch ex As Exception
                        ReportError("reading basic database mediaItem ContentType statistics", ex, silentMode)
                    End Try

                    '   --- read the overall statistics categorised by ItemType ---
                    Const MediaItemByItemTypeSQL = "SELECT ItemType,count([MediaId]) as [Count] " & _
                                                   " FROM [Media] Group By ([ItemType])"
                    Try
                        Using sig = New SqlCommand(MediaItemByItemTypeSQL, conn)
                            Using dr = Await sig.ExecuteReaderAsync()
                                While Await dr.ReadAsync()
                                    Dim it = SafeItem(Of MediaItemTypes)(dr, "ItemType", MediaItemTypes.Undefined)
                                    ' Each group adds one key such as "itemTypeCount.<type>" with
                                    ' its row count; rows whose type is negative are skipped.
                                    If it >= 0 Then metricsProps.Add($"itemTypeCount.{it.ToString}", SafeItem(Of Integer)(dr, "Count", 0))
                                End While
                            End Using
                        End Using
                    Catch ex As Exception
                        ReportError("reading basic database mediaItem ItemType statistics", ex, silentMode)
                    End Try

                    ' Sent even if some of the queries above failed, carrying whichever counts
                    ' were collected.
                    MetricsWatcher.TrackEvent("MediaItem.Statistics", metricProps, metricsProps)

                    '   --- get statistics about the all Stations ---
                    With Stations
                        Dim stationMetrics As New Dictionary(Of String, Double)
                        stationMetrics("count") = .Count
                        stationMetrics("enabledCount") = .Values.Where(Function(s) s.IsEnabled).Count

                        ' Stations are grouped by type and counted, e.g. three stations of one
                        ' type give "stationTypeCount.<type>" = 3.
                        For Each entry In .Values.
                                    GroupBy(Function(s) s.StationType, Function(s) s, Function(sType, a) New With {.sType = sType, .Group = a}).
                                    Select(Function(a) New With {.stationType = a.sType, .stationCount = a.Group.Count})

                            stationMetrics.Add($"stationTypeCount.{entry.stationType.ToString}", entry.stationCount)
                        Next

                        MetricsWatcher.TrackEvent("Stations.Count", metricProps, stationMetrics)
                    End With
                End Using
                ' Measures the whole gathering, from start through both events; it is not sent if
                ' opening the connection or the station block throws, since control then jumps to
                ' the Catch.
                MetricsWatcher.TrackMetric("StatisticsLoadDuration", (DateTime.Now - startTime).TotalMilliseconds, Nothing)

            Catch ex As Exception
                ReportError("opening the database to gather database statistics", ex, silentMode)
            End Try
        End If
    End Sub


End Class
