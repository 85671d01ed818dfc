' Saves a whole StationSettings object for one station over a single database connection and
' returns a BooleanResult that reports success only when no step threw. Each settings group (QAE,
' AutoTrim, Split, Scheduling, OCP and the rest) is flattened into keys of the form "Group.Name"
' and handed to the StationSettings write helpers. Every helper call gets the same open connection
' and the same preview flag. Item type details and log locations go through their own helpers. The
' station's connections are replaced inside a transaction: all rows for the station are deleted,
' then one row is inserted per connection. Nothing here undoes groups that were written before a
' later step threw.
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports GaldeLio.MyriadCore5.Connections
Imports GaldeLio.MyriadDatabaseCore5.Stations.Settings.Connections

Partial Public Class DbCoreShared

    ''' <summary>
    ''' Writes the StationSettings to the database. StationSettings can contain the equivalent
    ''' of multiple database Settings tables.
    ''' </summary>
    ''' <param name="settings">Station settings</param>
    ''' <param name="database">Database to write the settings to</param>
    ''' <remarks>Ref D0017</remarks>
    Public Shared Async Function WriteStationSettingsAsync(settings As StationSettings, database As MyriadDatabase) As Task(Of GaldeLio.MyriadCore5.Connections.Responses.BooleanResult)

        ' Every return path below calls ExitMethod2 with a short outcome text, so the Enter/Exit
        ' trace stays paired.
        EnterMethod2(DebugMode.Normal, "")
        ' A null settings object returns a failed result before any database connection is opened.
        If settings Is Nothing Then
            ExitMethod2(DebugMode.Normal, "No settings object")
            Return New GaldeLio.MyriadCore5.Connections.Responses.BooleanResult(False, failMessage:="No settings object")
        End If

        ' This is checked before GetNewDbConnectionAsync, so a null database never reaches the Try
        ' block.
        If database Is Nothing Then
            ExitMethod2(DebugMode.Normal, "No MyriadDatabase object")
            Return New GaldeLio.MyriadCore5.Connections.Responses.BooleanResult With {.FailMessage = "No MyriadDatabase object"}
        End If

        ' Fixed at True and never reassigned; the same value is forwarded to every write helper
        ' and to each ReportError call.
        Dim preview As Boolean = True

        Try
            ' One connection serves every group, the connections transaction and the groups after
            ' it. It is disposed at the matching End Using, and a failure to open it lands in the
            ' outer Catch.
            Using dbconn = Await database.GetNewDbConnectionAsync(False)
                'This used to be split into different sections covering different parts of the settings.
                'Now they all have to be written at once, as this routine may write different tables in the database
                With settings.Qae
                    ' Each helper call takes the connection, the key string, the current value
                    ' read from the With target, a fixed per-key constant and the preview flag. In
                    ' this method the key string is the only link between a property and what is
                    ' stored, so editing a key writes the value under a new name.
                    settings.WriteEnumSettingToDatabase(dbconn, "QAE.SweeperPosition", .SweeperPosition, StationSettings.SweeperPositionEnum.IntroStart, preview)
                    settings.WriteBooleanSettingToDatabase(dbconn, "QAE.WaitForAbsoluteTimes", .WaitForAbsoluteTimes, True, preview)
                    settings.WriteBooleanSettingToDatabase(dbconn, "QAE.JumpToNowBeforeStarting", .JumpToNowBeforeStarting, False, preview)
                    settings.WriteBooleanSettingToDatabase(dbconn, "QAE.WarnUserIfStartingLogFromWrongHour", .WarnUserIfStartingLogFromWrongHour, True, preview)

                    settings.WriteBooleanSettingToDatabase(dbconn, "QAE.AutoRestartIsEnabled", .AutoRestartIsEnabled, True, preview)
                    ' A TimeSpan constant, here 10 seconds, goes alongside the current value in
                    ' the same way the Boolean and numeric calls take theirs.
                    settings.WriteTimeSpanSettingToDatabase(dbconn, "QAE.AutoRestartDelayDuration", .AutoRestartDelayDuration, TimeSpan.FromSeconds(10), preview)

                    settings.WriteNumericSettingToDatabase(dbconn, "QAE.MaxNumberCuedActiveItems", .MaxNumberCuedActiveItems, 2, preview)
                    settings.WriteNumericSettingToDatabase(dbconn, "QAE.AdditionalActiveItemsToCache", .AdditionalActiveItemsToCache, 0, preview)
                    settings.WriteNumericSettingToDatabase(dbconn, "QAE.MaxNumberFullyCuedActiveMediaItems", .MaxNumberFullyCuedActiveMediaItems, 1, preview)
                    settings.WriteTimeSpanSettingToDatabase(dbconn, "QAE.PreCueDuration", .PreCueDuration, TimeSpan.FromSeconds(30), preview)
                    settings.WriteBooleanSettingToDatabase(dbconn, "QAE.PreCueIsDelayed", .PreCueIsDelayed, True, preview)
                    settings.WriteTimeSpanSettingToDatabase(dbconn, "QAE.MinimumCalculationDuration", .MinimumCalculationDuration, TimeSpan.FromSeconds(15), preview)

                    settings.WriteTimeSpanSettingToDatabase(dbconn, "QAE.GoFadeDuration", .GoFadeDuration, TimeSpan.FromSeconds(4), preview)
                    settings.WriteBooleanSettingToDatabase(dbconn, "QAE.FadeAudioOnLogGo", .FadeAudioOnLogGo, True, preview)
                    settings.WriteBooleanSettingToDatabase(dbconn, "QAE.FadeAudioOnPlayerPlay", .FadeAudioOnPlayerPlay, True, preview)
                    ' The key name does not match the property it stores (PlayerFadeDuration), so
                    ' renaming either one is not enough to keep them aligned.
                    settings.WriteTimeSpanSettingToDatabase(dbconn, "QAE.FadeAudioOnPlayerPlayDuration", .PlayerFadeDuration, TimeSpan.FromSeconds(4), preview)

                    settings.WriteBooleanSettingToDatabase(dbconn, "QAE.WriteAdvertReconciliation", .WriteAdvertReconciliation, True, preview)
                End With

                ' The AutoTrim group follows the same call pattern, with enum-typed values passed
                ' through WriteEnumSettingToDatabase.
                With settings.AutoTrim
                    settings.WriteTimeSpanSettingToDatabase(dbconn, "AutoTrim.MaxTrimLastItemDuration", .MaxTrimLastItemDuration, TimeSpan.FromSeconds(90), preview)
                    settings.WriteBooleanSettingToDatabase(dbconn, "AutoTrim.MaxTrimLastItemIsEnabled", .MaxTrimLastItemIsEnabled, False, preview)

                    settings.WriteTimeSpanSettingToDatabase(dbconn, "AutoTrim.MaxTrimEachItemDuration", .MaxTrimEachItemDuration, TimeSpan.FromSeconds(10), preview)
                    settings.WriteTimeSpanSettingToDatabase(dbconn, "AutoTrim.AudioNormalFadeDuration", .AudioNormalFadeDuration, TimeSpan.FromSeconds(4), preview)
                    settings.WriteEnumSettingToDatabase(dbconn, "AutoTrim.AutoTrimAllowFadeMode", .AutoTrimAllowFadeMode, StationSettings.AutoTrimAllowFadeModeEnum.FadeAndSoftFade, preview)
                    settings.WriteBooleanSettingToDatabase(dbconn, "AutoTrim.ForceFadeLastItemBeforeHourEnd", .ForceFadeLastItemBeforeHourEnd, True, preview)
                    settings.WriteBooleanSettingToDatabase(dbconn, "AutoTrim.ForceFadeLastItemBeforeAbTime", .ForceFadeLastItemBeforeAbTime, True, preview)

                    settings.WriteEnumSettingToDatabase(dbconn, "AutoTrim.AutoTrimRules", .AutoTrimRules, StationSettings.AutoTrimRulesEnum.AutoAndForceFade, preview)
                    settings.WriteBooleanSettingToDatabase(dbconn, "AutoTrim.AllowLinksToBeDroppedWhenSongsAreDropped", .AllowLinksToBeDroppedWhenSongsAreDropped, False, preview)

                    ' No property is read here: the literal False is written every time, whatever
                    ' the AutoTrim object holds.
                    settings.WriteBooleanSettingToDatabase(dbconn, "AutoTrim.DropItemsFromEndOfHourBackwards", False, False, preview)
                    settings.WriteEnumSettingToDatabase(dbconn, "AutoTrim.DropMode", .DropMode, StationSettings.AutoTrimDropModeEnum.Standard, preview)

                    settings.WriteBooleanSettingToDatabase(dbconn, "AutoTrim.EnableTimeStretch", .EnableTimeStretch, False, preview)
                    ' The stretch and shrink limits are passed as plain numbers, so 2 and 3 are
                    ' percentages and not fractions such as 0.02.
                    settings.WriteNumericSettingToDatabase(dbconn, "AutoTrim.MaxTimeStretchPercentage", .MaxTimeStretchPercentage, 2, preview)
                    settings.WriteNumericSettingToDatabase(dbconn, "AutoTrim.MaxTimeShrinkPercentage", .MaxTimeShrinkPercentage, 3, preview)
                    settings.WriteBooleanSettingToDatabase(dbconn, "AutoTrim.TimeStretchPreservePitch", .TimeStretchPreservePitch, True, preview)

                    settings.WriteBooleanSettingToDatabase(dbconn, "AutoTrim.AllowFadeItemsPreVoiceLinks", .AllowFadeItemsPreVoiceLinks, True, preview)
                    settings.WriteBooleanSettingToDatabase(dbconn, "AutoTrim.AllowFadeNonSongItemsPreVoiceLinks", .AllowFadeNonSongItemsPreVoiceLinks, True, preview)
                    settings.WriteEnumSettingToDatabase(dbconn, "AutoTrim.AutoFillMode", .AutoFillMode, StationSettings.AutoFillModeEnum.UseAssignmentGrid, preview)
                End With

                With settings.Split
                    ' The enum used here is nested inside SplitSettingsClass, unlike the other
                    ' group enums, which sit directly on StationSettings.
                    settings.WriteEnumSettingToDatabase(dbconn, "Split.SplitType", .SplitType, StationSettings.SplitSettingsClass.SplitTypeEnum.None, preview)
                    settings.WriteBooleanSettingToDatabase(dbconn, "Split.ConnectToSplitMaster", .ConnectToSplitMaster, False, preview)
                    settings.WriteStringSettingToDatabase(dbconn, "Split.MasterComputerAddress", .MasterComputerAddress, "", preview)
                    ' This value is derived rather than read: it is True only when SplitType
                    ' equals NetworkSE. For example, SplitType None writes False and NetworkSE
                    ' writes True, so changing SplitType also changes what is stored here.
                    settings.WriteBooleanSettingToDatabase(dbconn, "Split.IsEnabled", .SplitType = StationSettings.SplitSettingsClass.SplitTypeEnum.NetworkSE, False, preview)

                    settings.WriteTimeSpanSettingToDatabase(dbconn, "Split.MaxSplitBreakDuration", .MaxSplitBreakDuration, TimeSpan.FromMinutes(5), preview)
                    settings.WriteStringSettingToDatabase(dbconn, "Split.ComputerAddress", .ComputerAddress, "localhost", preview)
                    settings.WriteNumericSettingToDatabase(dbconn, "Split.ComputerPort", .ComputerPort, 6969, preview)
                    settings.WriteStringSettingToDatabase(dbconn, "Split.ExternalReference", .ExternalReference, "", preview)

                    ' The stored key ends in "Enum" while the property is SplitBreakNowPlaying;
                    ' the key string is what is persisted.
                    settings.WriteEnumSettingToDatabase(dbconn, "Split.SplitBreakNowPlayingEnum", .SplitBreakNowPlaying, StationSettings.SplitBreakNowPlayingEnum.SendEachAdvertItem, preview)
                    settings.WriteBooleanSettingToDatabase(dbconn, "Split.SendDumpOnGo", .SendDumpOnGo, True, preview)
                    settings.WriteBooleanSettingToDatabase(dbconn, "Split.WaitUntilComplete", .WaitUntilComplete, True, preview)
                    settings.WriteNumericSettingToDatabase(dbconn, "Split.NumberHoursToQuery", .NumberHoursToQuery, 2, preview)
                    ' TimeSpan.FromSeconds accepts fractions, so 0.5 gives a constant of 500
                    ' milliseconds.
                    settings.WriteTimeSpanSettingToDatabase(dbconn, "Split.FlagDiscrepancyDuration", .FlagDiscrepancyDuration, TimeSpan.FromSeconds(0.5), preview)
                    settings.WriteBooleanSettingToDatabase(dbconn, "Split.IsSplitBreakTimeStretchingEnabled", .IsSplitBreakTimeStretchingEnabled, False, preview)
                    settings.WriteBooleanSettingToDatabase(dbconn, "Split.IsSplitGroupTimeStretchingEnabled", .IsSplitGroupTimeStretchingEnabled, True, preview)
                End With

                With settings.LogEditing
                    settings.WriteBooleanSettingToDatabase(dbconn, "LogEditing.NewItemsStopAtEnd", .NewItemsStopAtEnd, False, preview)
                End With

                With settings.LogDisplay
                    settings.WriteBooleanSettingToDatabase(dbconn, "LogDisplay.DisplayTimingFromLog", .DisplayTimingFromLog, False, preview)
                    settings.WriteBooleanSettingToDatabase(dbconn, "LogDisplay.PreferMediaItemTitles", .PreferMediaItemTitles, False, preview)
                    settings.WriteBooleanSettingToDatabase(dbconn, "LogDisplay.DisplayReferenceTimes", .DisplayReferenceTimes, False, preview)
                    settings.WriteBooleanSettingToDatabase(dbconn, "LogDisplay.UseColorsFromMediaItems", .UseColorsFromMediaItems, False, preview)
                    ' CType(0, ...) gives whichever CurrencyEnum member has the value zero,
                    ' instead of naming a member.
                    settings.WriteEnumSettingToDatabase(dbconn, "LogDisplay.AdvertsSymbol", .AdvertsSymbol, CType(0, Common5.CurrencyEnum), preview)
                End With

                ' One helper call per item type detail, in collection order. An empty collection
                ' writes nothing for this part and moves on to Scheduling.
                For Each detail In settings.MyriadItemTypeDetails
                    settings.WriteMyriadItemTypeDetailsToDatabase(dbconn, detail, preview)
                Next

                ' The Scheduling group mixes day counts, hour counts and TimeSpan thresholds, each
                ' with its own helper.
                With settings.Scheduling
                    settings.WriteNumericSettingToDatabase(dbconn, "Scheduling.AutoScheduleHoursAhead", .AutoScheduleHoursAhead, 0, preview)
                    settings.WriteNumericSettingToDatabase(dbconn, "Scheduling.AutoScheduleCustomDays", .AutoScheduleCustomDays, 3, preview)
                    settings.WriteNumericSettingToDatabase(dbconn, "Scheduling.AutoScheduleHoursAheadMinsPastHour", .AutoScheduleHoursAheadMinsPastHour, 40, preview)
                    settings.WriteBooleanSettingToDatabase(dbconn, "Scheduling.DelayAdvertLogMerge", .DelayAdvertLogMerge, False, preview)
                    settings.WriteBooleanSettingToDatabase(dbconn, "Scheduling.RemoveLogEntriesIsEnabled", .RemoveLogEntriesIsEnabled, True, preview)
                    settings.WriteNumericSettingToDatabase(dbconn, "Scheduling.RemoveLogEntriesAfterDays", .RemoveLogEntriesAfterDays, 90, preview)
                    settings.WriteTimeSpanSettingToDatabase(dbconn, "Scheduling.ReportLogUnderrunningThreshold", .ReportLogUnderrunningThreshold, TimeSpan.FromMinutes(60), preview)
                    settings.WriteBooleanSettingToDatabase(dbconn, "Scheduling.AutoWarningsReportAfterMainLogImport", .AutoWarningsReportAfterMainLogImport, False, preview)
                    settings.WriteBooleanSettingToDatabase(dbconn, "Scheduling.AutoWarningsReportAfterAdvertLogImport", .AutoWarningsReportAfterAdvertLogImport, False, preview)
                    settings.WriteTimeSpanSettingToDatabase(dbconn, "Scheduling.ItemSepWarningThreshold", .ItemSepWarningThreshold, TimeSpan.FromHours(2), preview)
                    settings.WriteTimeSpanSettingToDatabase(dbconn, "Scheduling.ItemSepYestTomWarningThreshold", .ItemSepYestTomWarningThreshold, TimeSpan.FromHours(2), preview)
                    ' FromHours(1.5) gives 90 minutes, against 2 hours for the two item separation
                    ' thresholds above.
                    settings.WriteTimeSpanSettingToDatabase(dbconn, "Scheduling.ArtistSepWarningThreshold", .ArtistSepWarningThreshold, TimeSpan.FromHours(1.5), preview)

                    settings.WriteBooleanSettingToDatabase(dbconn, "Scheduling.KeepTestedItemsList", .KeepTestedItemsList, False, preview)
                    settings.WriteNumericSettingToDatabase(dbconn, "Scheduling.RemoveTestedItemsAfterDays", .RemoveTestedItemsAfterDays, 10, preview)

                    settings.WriteBooleanSettingToDatabase(dbconn, "Scheduling.ScheduleAdverts", .ScheduleAdverts, False, preview)

                    settings.WriteBooleanSettingToDatabase(dbconn, "Scheduling.LimitMaxAdvertsInBreak", .LimitMaxAdvertsInBreak, False, preview)
                    settings.WriteNumericSettingToDatabase(dbconn, "Scheduling.MaxAdvertsInBreak", .MaxAdvertsInBreak, 10, preview)
                    settings.WriteBooleanSettingToDatabase(dbconn, "Scheduling.LimitMaxAdvertBreakDuration", .LimitMaxAdvertBreakDuration, False, preview)
                    ' Parsing "00:03:00" gives three minutes, the same as TimeSpan.FromMinutes(3).
                    settings.WriteTimeSpanSettingToDatabase(dbconn, "Scheduling.MaxAdvertBreakDuration", .MaxAdvertBreakDuration, TimeSpan.Parse("00:03:00"), preview)
                    settings.WriteBooleanSettingToDatabase(dbconn, "Scheduling.AdvertsForceFullSchedule", .AdvertsForceFullSchedule, False, preview)
                    settings.WriteBooleanSettingToDatabase(dbconn, "Scheduling.AdvertsDiagnosticMode", .AdvertsDiagnosticMode, False, preview)
                End With

                'Delete all existing connections
                'We need to wrap this in a transaction so that if the writing of the replacement data fails.
                Using useless = dbconn.BeginTransaction
                    ' Deleting by StationId removes every connection row for this station,
                    ' including any that are not in settings.Connections. The inserts below
                    ' therefore replace the whole set, and the transaction lets the delete be
                    ' undone if they fail.
                    Using command = New SqlCommand("DELETE FROM StationConnections WHERE StationId=@StationId", dbconn, useless)
                        command.Parameters.AddWithValue("@StationId", settings.SettingsStationId)
                        ' This Try covers the delete, the inserts and the commit. A failure in the
                        ' delete or the commit is reported and rolled back, and the method then
                        ' returns a failure result, so the settings below are not written.
                        Try
                            Await command.ExecuteNonQueryAsync
                            ' A multi-line string literal; its eight columns pair one-to-one with
                            ' the eight parameters added below.
                            Dim ConnectionsCommandText = "INSERT INTO [StationConnections]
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
                            ' The insert command is built once and reused for every connection. It
                            ' is bound to the same transaction, which SqlClient requires for any
                            ' command run on a connection with a pending local transaction.
                            Using connectionscommand = New SqlCommand(ConnectionsCommandText, dbconn, useless)
                                connectionscommand.Parameters.AddWithValue("@StationId", settings.SettingsStationId)
                                ' Parameters are declared once with explicit SQL types and
                                ' placeholder values. The loop overwrites every one of them except
                                ' StationId, which stays the same for all rows.
                                connectionscommand.Parameters.Add("@ConnectionType", SqlDbType.Int).Value = ConnectionTypeEnum.None
                                connectionscommand.Parameters.Add("@ConnectionNumber", SqlDbType.Int).Value = 0
                                connectionscommand.Parameters.Add("@ComputerAddress", SqlDbType.NVarChar).Value = ""
                                connectionscommand.Parameters.Add("@ComputerPort", SqlDbType.Int).Value = 0
                                connectionscommand.Parameters.Add("@Description", SqlDbType.NVarChar).Value = ""
                                connectionscommand.Parameters.Add("@IsEnabled", SqlDbType.Bit).Value = False
                                connectionscommand.Parameters.Add("@Settings", SqlDbType.NVarChar).Value = ""

                                ' Each connection becomes one row. With two connections the
                                ' sequence is one delete, two inserts and one commit. With an
                                ' empty list the delete is committed and the station is left with
                                ' no connection rows.
                                For Each connectionItem As SettingsBase In settings.Connections
                                    Try
                                        connectionscommand.Parameters("@ConnectionType").Value = connectionItem.ConnectionType
                                        connectionscommand.Parameters("@ConnectionNumber").Value = connectionItem.ConnectionNumber
                                        connectionscommand.Parameters("@ComputerAddress").Value = connectionItem.ComputerAddress
                                        connectionscommand.Parameters("@ComputerPort").Value = connectionItem.ComputerPort
                                        connectionscommand.Parameters("@Description").Value = connectionItem.Description
                                        connectionscommand.Parameters("@IsEnabled").Value = connectionItem.IsEnabled
                                        ' The result of GetSettingsString is stored as the
                                        ' NVarChar Settings column for this connection row.
                                        connectionscommand.Parameters("@Settings").Value = connectionItem.GetSettingsString

                                        ' This runs synchronously inside the async method and on
                                        ' the open transaction, so inserted rows stay uncommitted
                                        ' until the Commit below.
                                        connectionscommand.ExecuteNonQuery()

                                    Catch ex As Exception
                                        ' Rolling back undoes the delete and any rows already
                                        ' inserted, so the station's stored connections remain as
                                        ' they were before the call. The Return that follows skips
                                        ' the outer Catch below, so the rollback is not repeated,
                                        ' and the groups after this block are not written.
                                        useless.Rollback()
                                        ' The Summary of the failing connection goes into the
                                        ' reported message, which becomes the FailMessage of the
                                        ' result.
                                        Dim mymessage = ReportError($"writing the connection to the Station Settings {connectionItem.Summary}", ex, preview)
                                        ExitMethod2(DebugMode.Normal, "failed")
                                        Return New GaldeLio.MyriadCore5.Connections.Responses.BooleanResult(ex) With {.FailMessage = mymessage}
                                    End Try
                                Next
                            End Using

                            ' Commit is reached only after every connection row has been inserted
                            ' without an exception.
                            useless.Commit()
                        Catch ex As Exception
                            ' In this path the error is reported before the rollback, while the
                            ' per-connection handler above rolls back first. Either way, the text
                            ' returned by ReportError becomes the FailMessage.
                            Dim mymessage = ReportError("clearing any existing Connections ready to save any new ones", ex, preview)
                            useless.Rollback()
                            ExitMethod2(DebugMode.Normal, "failed")
                            Return New GaldeLio.MyriadCore5.Connections.Responses.BooleanResult(ex) With {.FailMessage = mymessage}
                        End Try
                    End Using
                End Using

                'ENCODER SETTINGS
                'Encoder is now on each Connection
                settings.WriteBooleanSettingToDatabase(dbconn, "Encoder.IsEnabled", False, False, preview)
                'STATION SETTINGS
                With settings.Ocp
                    ' The OCP group reads IsEnabled, ComputerAddress and ComputerPort from
                    ' settings.Ocp.
                    settings.WriteBooleanSettingToDatabase(dbconn, "OCP.IsEnabled", .IsEnabled, False, preview)
                    settings.WriteStringSettingToDatabase(dbconn, "OCP.ComputerAddress", .ComputerAddress, "localhost", preview)
                    settings.WriteNumericSettingToDatabase(dbconn, "OCP.ComputerPort", .ComputerPort, 1, preview)
                End With

                With settings.NowPlaying
                    ' The NowPlaying values are stored under "OCP." keys, not "NowPlaying.", so
                    ' they share a key prefix with the Ocp group above.
                    settings.WriteNumericSettingToDatabase(dbconn, "OCP.SendNextItemsCount", .SendNextItemsCount, 1, preview)
                    settings.WriteNumericSettingToDatabase(dbconn, "OCP.NumberHoursToCheck", .NumberHoursToCheck, 2, preview)
                    settings.WriteBooleanSettingToDatabase(dbconn, "OCP.ClearOnCurrentItemStopped", .ClearOnCurrentItemStopped, True, preview)
                    settings.WriteBooleanSettingToDatabase(dbconn, "OCP.AllowManualUpdate", .AllowManualUpdate, False, preview)
                    settings.WriteBooleanSettingToDatabase(dbconn, "OCP.WriteBillboardFile", .WriteBillboardFile, False, preview)
                End With

                ' The SegueEditor group holds three Boolean flags and one day count.
                With settings.SegueEditor
                    settings.WriteBooleanSettingToDatabase(dbconn, "SegueEditor.NormaliseNewLinks", .NormaliseNewLinks, True, preview)
                    settings.WriteBooleanSettingToDatabase(dbconn, "SegueEditor.AutoDetectVoiceLinkExtro", .AutoDetectVoiceLinkExtro, True, preview)
                    settings.WriteBooleanSettingToDatabase(dbconn, "SegueEditor.SetNewLinksToBeKilled", .SetNewLinksToBeKilled, False, preview)
                    settings.WriteNumericSettingToDatabase(dbconn, "SegueEditor.SetNewLinksToBeKilledAfterDays", .SetNewLinksToBeKilledAfterDays, 30, preview)
                End With

                With settings.LogImport
                    ' LogImport has only one setting, the priority enum.
                    settings.WriteEnumSettingToDatabase(dbconn, "LogImport.Priority", .Priority, StationSettings.LogImportPriorityEnum.ImportThenSchedule, preview)
                End With

                ' The same helper is called twice, once for the main logs and once for the advert
                ' logs, with no key passed here. Whatever separates the two records comes from the
                ' objects themselves.
                settings.WriteLogsLocationToDatabase(dbconn, settings.MainLogs, preview)
                settings.WriteLogsLocationToDatabase(dbconn, settings.AdvertLogs, preview)

                With settings.AutoHooks
                    ' Inside this nested With, a leading dot refers to AutoHooks.Defaults. After
                    ' its End With the dot returns to AutoHooks, so the Include flags come from
                    ' AutoHooks itself, though all keys share the "AutoHooks." prefix.
                    With .Defaults
                        settings.WriteNumericSettingToDatabase(dbconn, "AutoHooks.StartMediaId", .StartMediaId, 0, preview)
                        settings.WriteNumericSettingToDatabase(dbconn, "AutoHooks.SeparatorMediaId", .SeparatorMediaId, 0, preview)
                        settings.WriteNumericSettingToDatabase(dbconn, "AutoHooks.EndMediaId", .EndMediaId, 0, preview)
                        settings.WriteNumericSettingToDatabase(dbconn, "AutoHooks.AlternateMediaId", .AlternateMediaId, 0, preview)
                        settings.WriteNumericSettingToDatabase(dbconn, "AutoHooks.NumberItems", .NumberItems, 3, preview)
                        settings.WriteNumericSettingToDatabase(dbconn, "AutoHooks.NumberHours", .NumberHours, 1, preview)
                        settings.WriteEnumSettingToDatabase(dbconn, "AutoHooks.SelectionMode", .SelectionMode, AutoHookParams.SelectionModeEnum.Next, preview)
                        settings.WriteBooleanSettingToDatabase(dbconn, "AutoHooks.StopAtNextHook", .StopAtNextHook, True, preview)
                    End With
                    settings.WriteBooleanSettingToDatabase(dbconn, "AutoHooks.IncludeSongs", .IncludeSongs, True, preview)
                    settings.WriteBooleanSettingToDatabase(dbconn, "AutoHooks.IncludeLinks", .IncludeLinks, False, preview)
                    settings.WriteBooleanSettingToDatabase(dbconn, "AutoHooks.IncludeAdverts", .IncludeAdverts, False, preview)
                    settings.WriteBooleanSettingToDatabase(dbconn, "AutoHooks.IncludeMediaItems", .IncludeMediaItems, False, preview)
                    settings.WriteBooleanSettingToDatabase(dbconn, "AutoHooks.IncludeNews", .IncludeNews, False, preview)
                End With

                With settings.InternetServices
                    settings.WriteNumericSettingToDatabase(dbconn, "InternetServices.LocationLatitude", .LocationLatitude, 53.718212, preview)
                    settings.WriteNumericSettingToDatabase(dbconn, "InternetServices.LocationLongitude", .LocationLongitude, -0.428109, preview)
                End With

                With settings.Weather
                    ' The constant in the enum position is the literal -1 rather than a named
                    ' member.
                    settings.WriteEnumSettingToDatabase(dbconn, "Weather.Provider", .Provider, -1, preview)
                    ' Each provider's settings object is turned into a JSON string with Json.NET
                    ' and stored through the string helper. A Nothing object serialises to the
                    ' text "null", not to an empty string.
                    settings.WriteStringSettingToDatabase(dbconn, "Weather.UkMetOfficeSettings", JsonConvert.SerializeObject(.UkMetOfficeSettings), "", preview)
                    settings.WriteStringSettingToDatabase(dbconn, "Weather.OpenWeatherMapSettings", JsonConvert.SerializeObject(.OpenWeatherMapSettings), "", preview)
                    settings.WriteStringSettingToDatabase(dbconn, "Weather.AusBOMSettings", JsonConvert.SerializeObject(.AusBOMSettings), "", preview)
                    settings.WriteStringSettingToDatabase(dbconn, "Weather.IoMGovWeatherSettings", JsonConvert.SerializeObject(.IoMGovWeatherSettings), "", preview)
                End With

                With settings.Traffic
                    ' The Traffic group follows the same pattern as Weather. Note that the key
                    ' "Traffic.HERETrafficSettings" is capitalised differently from the
                    ' HereTrafficSettings property it stores.
                    settings.WriteEnumSettingToDatabase(dbconn, "Traffic.Provider", .Provider, StationSettings.TrafficProviderEnum.HighwaysEngland, preview)
                    settings.WriteStringSettingToDatabase(dbconn, "Traffic.InrixUkSettings", JsonConvert.SerializeObject(.InrixUkSettings), "", preview)
                    settings.WriteStringSettingToDatabase(dbconn, "Traffic.HighwaysEnglandSettings", JsonConvert.SerializeObject(.HighwaysEnglandSettings), "", preview)
                    settings.WriteStringSettingToDatabase(dbconn, "Traffic.TrafficScotlandSettings", JsonConvert.SerializeObject(.TrafficScotlandSettings), "", preview)
                    settings.WriteStringSettingToDatabase(dbconn, "Traffic.TrafficWalesSettings", JsonConvert.SerializeObject(.TrafficWalesSettings), "", preview)
                    settings.WriteStringSettingToDatabase(dbconn, "Traffic.TrafficGenericSettings", JsonConvert.SerializeObject(.TrafficGenericSettings), "", preview)
                    settings.WriteStringSettingToDatabase(dbconn, "Traffic.HERETrafficSettings", JsonConvert.SerializeObject(.HereTrafficSettings), "", preview)
                End With

                With settings.Library
                    ' The Library group, with its single day count, is the last one written before
                    ' the connection is disposed.
                    settings.WriteNumericSettingToDatabase(dbconn, "Library.ItemHistoryDisplayDays", .ItemHistoryDisplayDays, 28, preview)
                End With

            End Using
            ' Success means only that nothing threw; no result from the helper calls is inspected
            ' in this method.
            ExitMethod2(DebugMode.Normal, "Success")
            Return GaldeLio.MyriadCore5.Connections.Responses.BooleanResult.TrueResult()
        Catch ex As Exception

            ' This Catch receives exceptions from opening the connection and from any helper call
            ' outside the transaction block. The same message text is reported whichever of these
            ' steps threw.
            Dim mymessage = ReportError("opening a connection to the database to save the settings", ex, preview)
            ExitMethod2(DebugMode.Normal, "Failed")
            Return New GaldeLio.MyriadCore5.Connections.Responses.BooleanResult(ex) With {.FailMessage = mymessage}
        End Try
    End Function

End Class
