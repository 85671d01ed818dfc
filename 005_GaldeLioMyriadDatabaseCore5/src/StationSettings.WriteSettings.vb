' Saves every station setting group to the SQL Server database over one connection, and returns
' True only if the whole sequence finishes. Scalar settings go through typed
' Write*SettingToDatabase helpers, each given the open connection, a dotted "Group.Name" key, the
' current value, a literal paired with that key, and silentMode. The station's connection list is
' replaced inside a single transaction: one delete, then one insert per connection. This happens
' after the QAE, AutoTrim, Split, log, item type and scheduling groups and before the rest. A
' failure anywhere is reported through ___BRDebug and ends the method with False.
Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Threading.Tasks
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5.Connections
Imports GaldeLio.MyriadDatabaseCore5.Stations.Settings.Connections
Imports GaldeLio.MyriadMediaEngineCore5
Imports Newtonsoft.Json


Partial Public Class StationSettings
  Implements INotifyPropertyChanged

#Region ""

  ''' <summary>
  ''' The second argument True makes any call to this method a compile-time error, so it stays only
  ''' for reference.
  ''' </summary>
  <Obsolete("Use DBCoreShared.WriteStationSettingsAsync instead", True)>
  Public Async Function WriteSettingsAsync(silentMode As Boolean) As Task(Of Boolean)

    ' Each exit path below pairs this EnterMethod2 with exactly one ExitMethod2, whose message
    ' says which path was taken.
    ___BRDebug.EnterMethod2(DebugMode.Normal, "", "WriteSettingsAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Stations\StationSettings.vb", 3301)

    ' Nothing is written without a database object. The method returns before the timer starts, so
    ' no duration metric is recorded for this case.
    If _MyriadDatabase Is Nothing Then
      ___BRDebug.ExitMethod2(DebugMode.Normal, "No MyriadDatabase object", "WriteSettingsAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Stations\StationSettings.vb", 3304)
      Return False
    End If

    ' Measures the whole save, from opening the connection to the last setting. The elapsed time
    ' is sent as a metric only on the success path.
    Dim timer = Stopwatch.StartNew

    'open database
    Try
      ' GetNewDbConnectionAsync is awaited inside the outer Try, so a failure to open the
      ' connection ends in the catch at the end with False. The Using block closes the connection
      ' on every return, including the early ones inside the transaction.
      Using db As SqlConnection = Await _MyriadDatabase.GetNewDbConnectionAsync(False)

        ' Each group is copied into a short-lived local and cleared afterwards. If a backing field
        ' such as _Qae is Nothing, the first member access throws, the outer catch reports it, and
        ' the method returns False.
        Dim qaeSettings = _Qae
        ' Enum settings pass their enum type explicitly so the helper receives both the value and
        ' the paired literal as that type.
        WriteEnumSettingToDatabase(Of SweeperPositionEnum)(db, "QAE.SweeperPosition", qaeSettings.SweeperPosition, SweeperPositionEnum.IntroStart, silentMode)
        WriteBooleanSettingToDatabase(db, "QAE.WaitForAbsoluteTimes", qaeSettings.WaitForAbsoluteTimes, True, silentMode)
        WriteBooleanSettingToDatabase(db, "QAE.JumpToNowBeforeStarting", qaeSettings.JumpToNowBeforeStarting, False, silentMode)
        WriteBooleanSettingToDatabase(db, "QAE.WarnUserIfStartingLogFromWrongHour", qaeSettings.WarnUserIfStartingLogFromWrongHour, True, silentMode)
        WriteBooleanSettingToDatabase(db, "QAE.AutoRestartIsEnabled", qaeSettings.AutoRestartIsEnabled, True, silentMode)
        WriteTimeSpanSettingToDatabase(db, "QAE.AutoRestartDelayDuration", qaeSettings.AutoRestartDelayDuration, TimeSpan.FromSeconds(10), silentMode)
        WriteNumericSettingToDatabase(db, "QAE.MaxNumberCuedActiveItems", qaeSettings.MaxNumberCuedActiveItems, 2, silentMode)
        WriteNumericSettingToDatabase(db, "QAE.AdditionalActiveItemsToCache", qaeSettings.AdditionalActiveItemsToCache, 0, silentMode)
        WriteNumericSettingToDatabase(db, "QAE.MaxNumberFullyCuedActiveMediaItems", qaeSettings.MaxNumberFullyCuedActiveMediaItems, 1, silentMode)
        WriteTimeSpanSettingToDatabase(db, "QAE.PreCueDuration", qaeSettings.PreCueDuration, TimeSpan.FromSeconds(30), silentMode)
        WriteBooleanSettingToDatabase(db, "QAE.PreCueIsDelayed", qaeSettings.PreCueIsDelayed, True, silentMode)
        WriteTimeSpanSettingToDatabase(db, "QAE.MinimumCalculationDuration", qaeSettings.MinimumCalculationDuration, TimeSpan.FromSeconds(15), silentMode)
        WriteTimeSpanSettingToDatabase(db, "QAE.GoFadeDuration", qaeSettings.GoFadeDuration, TimeSpan.FromSeconds(4), silentMode)
        WriteBooleanSettingToDatabase(db, "QAE.FadeAudioOnLogGo", qaeSettings.FadeAudioOnLogGo, True, silentMode)
        WriteBooleanSettingToDatabase(db, "QAE.FadeAudioOnPlayerPlay", qaeSettings.FadeAudioOnPlayerPlay, True, silentMode)
        WriteTimeSpanSettingToDatabase(db, "QAE.FadeAudioOnPlayerPlayDuration", qaeSettings.PlayerFadeDuration, TimeSpan.FromSeconds(4), silentMode)
        WriteBooleanSettingToDatabase(db, "QAE.WriteAdvertReconciliation", qaeSettings.WriteAdvertReconciliation, True, silentMode)
        ' Clearing the local drops only this method's reference; the _Qae field and the object it
        ' holds are untouched.
        qaeSettings = Nothing

        Dim autoTrimSettings = _AutoTrim
        WriteTimeSpanSettingToDatabase(db, "AutoTrim.MaxTrimLastItemDuration", autoTrimSettings.MaxTrimLastItemDuration, TimeSpan.FromSeconds(90), silentMode)
        WriteBooleanSettingToDatabase(db, "AutoTrim.MaxTrimLastItemIsEnabled", autoTrimSettings.MaxTrimLastItemIsEnabled, False, silentMode)
        WriteTimeSpanSettingToDatabase(db, "AutoTrim.MaxTrimEachItemDuration", autoTrimSettings.MaxTrimEachItemDuration, TimeSpan.FromSeconds(10), silentMode)
        WriteTimeSpanSettingToDatabase(db, "AutoTrim.AudioNormalFadeDuration", autoTrimSettings.AudioNormalFadeDuration, TimeSpan.FromSeconds(4), silentMode)
        WriteEnumSettingToDatabase(Of AutoTrimAllowFadeModeEnum)(db, "AutoTrim.AutoTrimAllowFadeMode", autoTrimSettings.AutoTrimAllowFadeMode, AutoTrimAllowFadeModeEnum.FadeAndSoftFade, silentMode)
        WriteBooleanSettingToDatabase(db, "AutoTrim.ForceFadeLastItemBeforeHourEnd", autoTrimSettings.ForceFadeLastItemBeforeHourEnd, True, silentMode)
        WriteBooleanSettingToDatabase(db, "AutoTrim.ForceFadeLastItemBeforeAbTime", autoTrimSettings.ForceFadeLastItemBeforeAbTime, True, silentMode)
        WriteEnumSettingToDatabase(Of AutoTrimRulesEnum)(db, "AutoTrim.AutoTrimRules", autoTrimSettings.AutoTrimRules, AutoTrimRulesEnum.AutoAndForceFade, silentMode)
        WriteBooleanSettingToDatabase(db, "AutoTrim.AllowLinksToBeDroppedWhenSongsAreDropped", autoTrimSettings.AllowLinksToBeDroppedWhenSongsAreDropped, False, silentMode)
        ' The value written here is the literal False, not a property of autoTrimSettings, so this
        ' key is stored as False every time.
        WriteBooleanSettingToDatabase(db, "AutoTrim.DropItemsFromEndOfHourBackwards", False, False, silentMode)
        WriteEnumSettingToDatabase(Of AutoTrimDropModeEnum)(db, "AutoTrim.DropMode", autoTrimSettings.DropMode, AutoTrimDropModeEnum.Standard, silentMode)
        WriteBooleanSettingToDatabase(db, "AutoTrim.EnableTimeStretch", autoTrimSettings.EnableTimeStretch, False, silentMode)
        WriteNumericSettingToDatabase(db, "AutoTrim.MaxTimeStretchPercentage", autoTrimSettings.MaxTimeStretchPercentage, 2, silentMode)
        WriteNumericSettingToDatabase(db, "AutoTrim.MaxTimeShrinkPercentage", autoTrimSettings.MaxTimeShrinkPercentage, 3, silentMode)
        WriteBooleanSettingToDatabase(db, "AutoTrim.TimeStretchPreservePitch", autoTrimSettings.TimeStretchPreservePitch, True, silentMode)
        WriteBooleanSettingToDatabase(db, "AutoTrim.AllowFadeItemsPreVoiceLinks", autoTrimSettings.AllowFadeItemsPreVoiceLinks, True, silentMode)
        WriteBooleanSettingToDatabase(db, "AutoTrim.AllowFadeNonSongItemsPreVoiceLinks", autoTrimSettings.AllowFadeNonSongItemsPreVoiceLinks, True, silentMode)
        WriteEnumSettingToDatabase(Of AutoFillModeEnum)(db, "AutoTrim.AutoFillMode", autoTrimSettings.AutoFillMode, AutoFillModeEnum.UseAssignmentGrid, silentMode)
        autoTrimSettings = Nothing

        ' splitter
        Dim splitSettings = _Split
        ' SplitTypeEnum is nested in SplitSettingsClass, so it is qualified by that class here and
        ' on the IsEnabled line below.
        WriteEnumSettingToDatabase(Of SplitSettingsClass.SplitTypeEnum)(db, "Split.SplitType", splitSettings.SplitType, SplitSettingsClass.SplitTypeEnum.None, silentMode)
        WriteBooleanSettingToDatabase(db, "Split.ConnectToSplitMaster", splitSettings.ConnectToSplitMaster, False, silentMode)
        WriteStringSettingToDatabase(db, "Split.MasterComputerAddress", splitSettings.MasterComputerAddress, "", silentMode)
        ' Split.IsEnabled has no property of its own; it is derived from SplitType. For example,
        ' SplitType NetworkSE writes True, and None writes False.
        WriteBooleanSettingToDatabase(db, "Split.IsEnabled", splitSettings.SplitType = SplitSettingsClass.SplitTypeEnum.NetworkSE, False, silentMode)
        WriteTimeSpanSettingToDatabase(db, "Split.MaxSplitBreakDuration", splitSettings.MaxSplitBreakDuration, TimeSpan.FromMinutes(5), silentMode)
        WriteStringSettingToDatabase(db, "Split.ComputerAddress", splitSettings.ComputerAddress, "localhost", silentMode)
        WriteNumericSettingToDatabase(db, "Split.ComputerPort", splitSettings.ComputerPort, 6969, silentMode)
        WriteStringSettingToDatabase(db, "Split.ExternalReference", splitSettings.ExternalReference, "", silentMode)
        ' The key ends in "Enum" although the property is SplitBreakNowPlaying. Stored keys must
        ' stay exactly as written, or saved values will no longer line up with their keys.
        WriteEnumSettingToDatabase(Of SplitBreakNowPlayingEnum)(db, "Split.SplitBreakNowPlayingEnum", splitSettings.SplitBreakNowPlaying, SplitBreakNowPlayingEnum.SendEachAdvertItem, silentMode)
        WriteBooleanSettingToDatabase(db, "Split.SendDumpOnGo", splitSettings.SendDumpOnGo, True, silentMode)
        WriteBooleanSettingToDatabase(db, "Split.WaitUntilComplete", splitSettings.WaitUntilComplete, True, silentMode)
        WriteNumericSettingToDatabase(db, "Split.NumberHoursToQuery", splitSettings.NumberHoursToQuery, 2, silentMode)
        ' TimeSpan.FromSeconds(0.5) is a 500 millisecond literal; fractional seconds are accepted.
        WriteTimeSpanSettingToDatabase(db, "Split.FlagDiscrepancyDuration", splitSettings.FlagDiscrepancyDuration, TimeSpan.FromSeconds(0.5), silentMode)
        WriteBooleanSettingToDatabase(db, "Split.IsSplitBreakTimeStretchingEnabled", splitSettings.IsSplitBreakTimeStretchingEnabled, False, silentMode)
        WriteBooleanSettingToDatabase(db, "Split.IsSplitGroupTimeStretchingEnabled", splitSettings.IsSplitGroupTimeStretchingEnabled, True, silentMode)
        splitSettings = Nothing

        ' log editing options
        Dim logEditing = _LogEditing
        ' The LogEditing group has a single setting, written the same way as the larger groups.
        WriteBooleanSettingToDatabase(db, "LogEditing.NewItemsStopAtEnd", logEditing.NewItemsStopAtEnd, False, silentMode)
        logEditing = Nothing

        ' log display options
        Dim logDisplay = _LogDisplay
        WriteBooleanSettingToDatabase(db, "LogDisplay.DisplayTimingFromLog", logDisplay.DisplayTimingFromLog, False, silentMode)
        WriteBooleanSettingToDatabase(db, "LogDisplay.PreferMediaItemTitles", logDisplay.PreferMediaItemTitles, False, silentMode)
        WriteBooleanSettingToDatabase(db, "LogDisplay.DisplayReferenceTimes", logDisplay.DisplayReferenceTimes, False, silentMode)
        WriteBooleanSettingToDatabase(db, "LogDisplay.UseColorsFromMediaItems", logDisplay.UseColorsFromMediaItems, False, silentMode)
        ' The advert currency symbol is stored as an enum value, like the other enum settings.
        WriteEnumSettingToDatabase(Of CurrencyEnum)(db, "LogDisplay.AdvertsSymbol", logDisplay.AdvertsSymbol, CurrencyEnum.Pounds, silentMode)
        logDisplay = Nothing

        ' item types
        For Each itemType In _MyriadItemTypeDetails
          ' Writes one record per entry in _MyriadItemTypeDetails, in collection order. An empty
          ' collection writes nothing for item types.
          WriteMyriadItemTypeDetailsToDatabase(db, itemType, silentMode)
        Next

        ' scheduling options
        Dim scheduling = _Scheduling
        ' The scheduling literals mix units: hours ahead, custom days, minutes past the hour and
        ' days before removal. Keep each value in the unit its key names.
        WriteNumericSettingToDatabase(db, "Scheduling.AutoScheduleHoursAhead", scheduling.AutoScheduleHoursAhead, 0, silentMode)
        WriteNumericSettingToDatabase(db, "Scheduling.AutoScheduleCustomDays", scheduling.AutoScheduleCustomDays, 3, silentMode)
        WriteNumericSettingToDatabase(db, "Scheduling.AutoScheduleHoursAheadMinsPastHour", scheduling.AutoScheduleHoursAheadMinsPastHour, 40, silentMode)
        WriteBooleanSettingToDatabase(db, "Scheduling.DelayAdvertLogMerge", scheduling.DelayAdvertLogMerge, False, silentMode)
        WriteBooleanSettingToDatabase(db, "Scheduling.RemoveLogEntriesIsEnabled", scheduling.RemoveLogEntriesIsEnabled, True, silentMode)
        WriteNumericSettingToDatabase(db, "Scheduling.RemoveLogEntriesAfterDays", scheduling.RemoveLogEntriesAfterDays, 90, silentMode)
        WriteTimeSpanSettingToDatabase(db, "Scheduling.ReportLogUnderrunningThreshold", scheduling.ReportLogUnderrunningThreshold, TimeSpan.FromMinutes(60), silentMode)
        WriteBooleanSettingToDatabase(db, "Scheduling.AutoWarningsReportAfterMainLogImport", scheduling.AutoWarningsReportAfterMainLogImport, False, silentMode)
        WriteBooleanSettingToDatabase(db, "Scheduling.AutoWarningsReportAfterAdvertLogImport", scheduling.AutoWarningsReportAfterAdvertLogImport, False, silentMode)

        ' Separation thresholds are TimeSpans. For example, FromHours(2) is 120 minutes and
        ' FromHours(1.5) on the artist line is 90 minutes.
        WriteTimeSpanSettingToDatabase(db, "Scheduling.ItemSepWarningThreshold", scheduling.ItemSepWarningThreshold, TimeSpan.FromHours(2), silentMode)
        WriteTimeSpanSettingToDatabase(db, "Scheduling.ItemSepYestTomWarningThreshold", scheduling.ItemSepYestTomWarningThreshold, TimeSpan.FromHours(2), silentMode)
        WriteTimeSpanSettingToDatabase(db, "Scheduling.ArtistSepWarningThreshold", scheduling.ArtistSepWarningThreshold, TimeSpan.FromHours(1.5), silentMode)

        WriteBooleanSettingToDatabase(db, "Scheduling.KeepTestedItemsList", scheduling.KeepTestedItemsList, False, silentMode)
        WriteNumericSettingToDatabase(db, "Scheduling.RemoveTestedItemsAfterDays", scheduling.RemoveTestedItemsAfterDays, 10, silentMode)
        WriteBooleanSettingToDatabase(db, "Scheduling.ScheduleAdverts", scheduling.ScheduleAdverts, False, silentMode)
        WriteBooleanSettingToDatabase(db, "Scheduling.LimitMaxAdvertsInBreak", scheduling.LimitMaxAdvertsInBreak, False, silentMode)
        WriteNumericSettingToDatabase(db, "Scheduling.MaxAdvertsInBreak", scheduling.MaxAdvertsInBreak, 10, silentMode)
        WriteBooleanSettingToDatabase(db, "Scheduling.LimitMaxAdvertBreakDuration", scheduling.LimitMaxAdvertBreakDuration, False, silentMode)
        ' TimeSpan.Parse("00:03:00") reads as hours:minutes:seconds, giving a three-minute
        ' literal.
        WriteTimeSpanSettingToDatabase(db, "Scheduling.MaxAdvertBreakDuration", scheduling.MaxAdvertBreakDuration, TimeSpan.Parse("00:03:00"), silentMode)
        WriteBooleanSettingToDatabase(db, "Scheduling.AdvertsForceFullSchedule", scheduling.AdvertsForceFullSchedule, False, silentMode)
        WriteBooleanSettingToDatabase(db, "Scheduling.AdvertsDiagnosticMode", scheduling.AdvertsDiagnosticMode, False, silentMode)
        ' All groups before this point are written through db with no transaction, so a later
        ' rollback of the connection list does not undo them.
        scheduling = Nothing

        ' Now delete all the connections from the database
        'Start a local transaction 
        Using sqlTran As SqlTransaction = db.BeginTransaction
          ' The transaction ties the delete to the inserts: either the station's old rows are
          ' replaced by the full current list, or the rollback leaves the old rows in place.
          Using cmd As New SqlCommand("DELETE FROM StationConnections WHERE StationId=@StationId", db, sqlTran)
            ' Scopes the delete to this station only; rows for other stations are left alone.
            cmd.Parameters.AddWithValue("@StationId", SettingsStationId)
            ' This Try wraps the delete, the whole insert loop and the commit. Any failure in them
            ' lands either in the per-connection catch or in the catch after the commit.
            Try
              ' clear entries in the database
              Await cmd.ExecuteNonQueryAsync

              Dim sql As String

              ' One parameterised INSERT is reused for every connection, so only the parameter
              ' values change between rows.
              sql = "INSERT INTO [StationConnections]
                                                           ([StationId]
                                                           ,[ConnectionType]
                                                           ,[ConnectionNumber]
                                                           ,[ComputerAddress]
                                                           ,[ComputerPort]
                                                           ,[Description]
                                                           ,[IsEnabled]
                                                           ,[Settings])
                                                     VALUES
                                                           (@StationId
                                                           ,@ConnectionType
                                                           ,@ConnectionNumber
                                                           ,@ComputerAddress
                                                           ,@ComputerPort
                                                           ,@Description
                                                           ,@IsEnabled
                                                           ,@Settings)"

              ' The insert command must be given sqlTran as well. Once a transaction is open on
              ' the SqlConnection, a command without it cannot run on that connection.
              Using insCmd As New SqlCommand(sql, db, sqlTran)

                ' add parameters to the command
                insCmd.Parameters.AddWithValue("@StationId", _SettingsStationId)
                ' Parameters are created once with explicit SQL types and placeholder values. The
                ' loop then only assigns Value, so the types stay fixed for every row.
                insCmd.Parameters.Add("@ConnectionType", SqlDbType.Int).Value = ConnectionTypeEnum.SqlServer
                insCmd.Parameters.Add("@ConnectionNumber", SqlDbType.Int).Value = 0
                insCmd.Parameters.Add("@ComputerAddress", SqlDbType.NVarChar).Value = ""
                insCmd.Parameters.Add("@ComputerPort", SqlDbType.Int).Value = 0
                insCmd.Parameters.Add("@Description", SqlDbType.NVarChar).Value = ""
                insCmd.Parameters.Add("@IsEnabled", SqlDbType.Bit).Value = False
                insCmd.Parameters.Add("@Settings", SqlDbType.NVarChar).Value = ""

                ' With an empty Connections list, the delete still runs and the commit leaves the
                ' station with no connection rows.
                For Each connection In Connections

                  ' A failure on one connection stops the whole save. The transaction is rolled
                  ' back so the delete is undone, and False is returned, which also skips every
                  ' later setting group.
                  Try
                    insCmd.Parameters("@ConnectionType").Value = connection.ConnectionType
                    insCmd.Parameters("@ConnectionNumber").Value = connection.ConnectionNumber
                    insCmd.Parameters("@ComputerAddress").Value = connection.ComputerAddress
                    insCmd.Parameters("@ComputerPort").Value = connection.ComputerPort
                    insCmd.Parameters("@Description").Value = connection.Description
                    insCmd.Parameters("@IsEnabled").Value = connection.IsEnabled
                    ' The connection's own settings are stored as a single string produced by
                    ' GetSettingsString in the Settings column.
                    insCmd.Parameters("@Settings").Value = connection.GetSettingsString
                    ' Runs synchronously inside the async method, on the same connection and
                    ' transaction as the delete.
                    insCmd.ExecuteNonQuery()

                  Catch ex As Exception
                    '' Error writing connection to database - text only
                    sqlTran.Rollback()
                    ' Summary identifies which connection failed in the error report.
                    ___BRDebug.ReportError(String.Format("writing the connection to the Station Settings {0}", connection.Summary), ex, silentMode)
                    ___BRDebug.ExitMethod2(DebugMode.Normal, "failed", "WriteSettingsAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Stations\StationSettings.vb", 3561)
                    ' Returning from inside the nested Using blocks still disposes insCmd, cmd,
                    ' sqlTran and db in that order.
                    Return False
                  End Try

                Next

              End Using

              'commit the transaction
              sqlTran.Commit()

            Catch ex As Exception
              '' clearing any existing Connections ready to save any new ones
              ___BRDebug.ReportError("clearing any existing Connections ready to save any new ones", ex, silentMode)
              ' If the delete or the commit throws, the transaction is rolled back and the error
              ' is reported. The method then returns False without writing the remaining settings.
              sqlTran.Rollback()
              ' This exit is logged with the same "failed" message as the per-connection exit
              ' above.
              ___BRDebug.ExitMethod2(DebugMode.Normal, "failed", "WriteSettingsAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Stations\StationSettings.vb", 3561)
              Return False
            End Try

          End Using
        End Using

        ' OCP options
        WriteBooleanSettingToDatabase(db, "Encoder.IsEnabled", False, False, silentMode)

        ' OCP settings and the now-playing settings share the "OCP." key prefix, but they come
        ' from two separate fields, _Ocp and _NowPlaying.
        Dim ocpSettings = _Ocp
        WriteBooleanSettingToDatabase(db, "OCP.IsEnabled", ocpSettings.IsEnabled, False, silentMode)
        WriteStringSettingToDatabase(db, "OCP.ComputerAddress", ocpSettings.ComputerAddress, "localhost", silentMode)
        WriteNumericSettingToDatabase(db, "OCP.ComputerPort", ocpSettings.ComputerPort, 1, silentMode)
        ocpSettings = Nothing

        ' The now-playing values are stored under OCP keys, so each key name does not match its
        ' source group.
        Dim nowPlaying = _NowPlaying
        WriteNumericSettingToDatabase(db, "OCP.SendNextItemsCount", nowPlaying.SendNextItemsCount, 1, silentMode)
        WriteNumericSettingToDatabase(db, "OCP.NumberHoursToCheck", nowPlaying.NumberHoursToCheck, 2, silentMode)
        WriteBooleanSettingToDatabase(db, "OCP.ClearOnCurrentItemStopped", nowPlaying.ClearOnCurrentItemStopped, True, silentMode)
        WriteBooleanSettingToDatabase(db, "OCP.AllowManualUpdate", nowPlaying.AllowManualUpdate, False, silentMode)
        WriteBooleanSettingToDatabase(db, "OCP.WriteBillboardFile", nowPlaying.WriteBillboardFile, False, silentMode)
        nowPlaying = Nothing

        ' segue editor
        Dim segueEditor = _SegueEditor
        ' Link settings pair a flag with a day count: SetNewLinksToBeKilled with
        ' SetNewLinksToBeKilledAfterDays, whose literal is 30 days.
        WriteBooleanSettingToDatabase(db, "SegueEditor.NormaliseNewLinks", segueEditor.NormaliseNewLinks, True, silentMode)
        WriteBooleanSettingToDatabase(db, "SegueEditor.AutoDetectVoiceLinkExtro", segueEditor.AutoDetectVoiceLinkExtro, True, silentMode)
        WriteBooleanSettingToDatabase(db, "SegueEditor.SetNewLinksToBeKilled", segueEditor.SetNewLinksToBeKilled, False, silentMode)
        WriteNumericSettingToDatabase(db, "SegueEditor.SetNewLinksToBeKilledAfterDays", segueEditor.SetNewLinksToBeKilledAfterDays, 30, silentMode)
        segueEditor = Nothing

        ' log import - save priority
        Dim logImportSettings = _LogImport
        ' Only the import priority is saved from the log import group.
        WriteEnumSettingToDatabase(Of LogImportPriorityEnum)(db, "LogImport.Priority", logImportSettings.Priority, LogImportPriorityEnum.ImportThenSchedule, silentMode)
        logImportSettings = Nothing

        ' log locatons
        WriteLogsLocationToDatabase(db, MainLogs, silentMode)
        ' Main logs are written before advert logs, with the same helper handling both locations.
        WriteLogsLocationToDatabase(db, AdvertLogs, silentMode)

        ' auto hooks
        Dim autoHookSettings = _AutoHooks
        ' The per-hook parameters come from the Defaults object, while the Include flags below
        ' belong to the auto hook settings themselves.
        Dim hookParams = autoHookSettings.Defaults
        WriteNumericSettingToDatabase(db, "AutoHooks.StartMediaId", hookParams.StartMediaId, 0, silentMode)
        WriteNumericSettingToDatabase(db, "AutoHooks.SeparatorMediaId", hookParams.SeparatorMediaId, 0, silentMode)
        WriteNumericSettingToDatabase(db, "AutoHooks.EndMediaId", hookParams.EndMediaId, 0, silentMode)
        WriteNumericSettingToDatabase(db, "AutoHooks.AlternateMediaId", hookParams.AlternateMediaId, 0, silentMode)
        WriteNumericSettingToDatabase(db, "AutoHooks.NumberItems", hookParams.NumberItems, 3, silentMode)
        WriteNumericSettingToDatabase(db, "AutoHooks.NumberHours", hookParams.NumberHours, 1, silentMode)
        WriteEnumSettingToDatabase(Of AutoHookParams.SelectionModeEnum)(db, "AutoHooks.SelectionMode", hookParams.SelectionMode, AutoHookParams.SelectionModeEnum.Next, silentMode)
        WriteBooleanSettingToDatabase(db, "AutoHooks.StopAtNextHook", hookParams.StopAtNextHook, True, silentMode)
        ' Clearing hookParams does not affect autoHookSettings.Defaults, which is still read
        ' through autoHookSettings afterwards.
        hookParams = Nothing
        ' These five flags choose which kinds of log item auto hooks may draw from; songs are the
        ' only kind with a True literal.
        WriteBooleanSettingToDatabase(db, "AutoHooks.IncludeSongs", autoHookSettings.IncludeSongs, True, silentMode)
        WriteBooleanSettingToDatabase(db, "AutoHooks.IncludeLinks", autoHookSettings.IncludeLinks, False, silentMode)
        WriteBooleanSettingToDatabase(db, "AutoHooks.IncludeAdverts", autoHookSettings.IncludeAdverts, False, silentMode)
        WriteBooleanSettingToDatabase(db, "AutoHooks.IncludeMediaItems", autoHookSettings.IncludeMediaItems, False, silentMode)
        WriteBooleanSettingToDatabase(db, "AutoHooks.IncludeNews", autoHookSettings.IncludeNews, False, silentMode)
        autoHookSettings = Nothing

        Dim internetServices = _InternetServices
        WriteNumericSettingToDatabase(db, "InternetServices.LocationLatitude", Convert.ToDouble(internetServices.LocationLatitude), 53.718212, silentMode)
        WriteNumericSettingToDatabase(db, "InternetServices.LocationLongitude", Convert.ToDouble(internetServices.LocationLongitude), -0.428109, silentMode)
        internetServices = Nothing

        Dim weather = _Weather
        ' The enum type is inferred from weather.Provider here rather than given explicitly, and
        ' the paired literal is the integer -1.
        WriteEnumSettingToDatabase(db, "Weather.Provider", weather.Provider, -1, silentMode)
        ' Each provider's settings object is stored as one JSON string via Newtonsoft. If a
        ' settings object is Nothing, SerializeObject produces the text "null" rather than an
        ' empty string.
        WriteStringSettingToDatabase(db, "Weather.UkMetOfficeSettings", JsonConvert.SerializeObject(weather.UkMetOfficeSettings), "", silentMode)
        WriteStringSettingToDatabase(db, "Weather.OpenWeatherMapSettings", JsonConvert.SerializeObject(weather.OpenWeatherMapSettings), "", silentMode)
        WriteStringSettingToDatabase(db, "Weather.AusBOMSettings", JsonConvert.SerializeObject(weather.AusBOMSettings), "", silentMode)
        WriteStringSettingToDatabase(db, "Weather.IoMGovWeatherSettings", JsonConvert.SerializeObject(weather.IoMGovWeatherSettings), "", silentMode)
        weather = Nothing

        '  traffic
        Dim traffic = _Traffic
        ' The traffic provider is an enum, and each provider's settings are serialised to JSON in
        ' the same way as the weather settings.
        WriteEnumSettingToDatabase(db, "Traffic.Provider", traffic.Provider, TrafficProviderEnum.HighwaysEngland, silentMode)
        WriteStringSettingToDatabase(db, "Traffic.InrixUkSettings", JsonConvert.SerializeObject(traffic.InrixUkSettings), "", silentMode)
        WriteStringSettingToDatabase(db, "Traffic.HighwaysEnglandSettings", JsonConvert.SerializeObject(traffic.HighwaysEnglandSettings), "", silentMode)
        WriteStringSettingToDatabase(db, "Traffic.TrafficScotlandSettings", JsonConvert.SerializeObject(traffic.TrafficScotlandSettings), "", silentMode)
        WriteStringSettingToDatabase(db, "Traffic.TrafficWalesSettings", JsonConvert.SerializeObject(traffic.TrafficWalesSettings), "", silentMode)
        WriteStringSettingToDatabase(db, "Traffic.TrafficGenericSettings", JsonConvert.SerializeObject(traffic.TrafficGenericSettings), "", silentMode)
        WriteStringSettingToDatabase(db, "Traffic.HERETrafficSettings", JsonConvert.SerializeObject(traffic.HereTrafficSettings), "", silentMode)
        traffic = Nothing

        ' Library
        Dim library = _Library
        ' Library has a single setting, the number of days of item history to display.
        WriteNumericSettingToDatabase(db, "Library.ItemHistoryDisplayDays", library.ItemHistoryDisplayDays, 28, silentMode)
        library = Nothing

      End Using

      ' The timer is stopped only after the using block has closed the connection, so disposing
      ' the connection is included in the measured time.
      timer.Stop()
      ' The properties dictionary is empty, so the metric carries no extra dimensions.
      Dim traceProp = New Dictionary(Of String, String)()
      ' ElapsedMilliseconds is whole milliseconds; for example, a save taking 1.25 seconds is
      ' recorded as 1250.
      _Metrics.TrackMetric("SaveStationSettingsDuration", timer.ElapsedMilliseconds, traceProp)

      ' Reached only when every group and the connection transaction have completed without an
      ' exception.
      ___BRDebug.ExitMethod2(DebugMode.Normal, "Success", "WriteSettingsAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Stations\StationSettings.vb", 3698)

      Return True

    Catch ex As Exception
      ' This catch receives any exception not handled inside, including a missing settings object
      ' or a helper that throws. All of these are reported under the connection-opening message.
      ___BRDebug.ReportError("opening a connection to the database to save the settings", ex, silentMode)
      ___BRDebug.ExitMethod2(DebugMode.Normal, "Failed", "WriteSettingsAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadDatabaseCore5\Stations\StationSettings.vb", 3704)
      Return False
    End Try

  End Function

#End Region

End Class
