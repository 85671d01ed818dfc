' Loads one station's settings from SQL Server into the settings groups of this object.
' ReadSettings reads every StationSettings row for the station into a DataTable. For station 0
' with no rows it first tries the legacy Settings table. It then assigns each property by key
' through typed read helpers, each given a default. Separately it builds the Connections list from
' StationConnections rows through Factory, migrates older encoder and split flags into their newer
' forms, and deserializes JSON blobs for the weather and traffic providers. Failures in those
' sub-steps are caught so reading carries on; other errors end the read with False.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5.Connections
Imports GaldeLio.MyriadDatabaseCore5.Stations.Settings.Connections
Imports Newtonsoft.Json

Partial Public Class StationSettings
    Implements INotifyPropertyChanged

#Region "Read / Save Station Settings from Database"

    ''' <summary>
    ''' Fills every settings group for settingsStationId from the open connection cn. It returns
    ''' False when cn is Nothing or when an exception reaches the outer handlers, and True
    ''' otherwise. True is returned even if the connection list or some JSON blobs could not be
    ''' read, because those failures are caught locally. silentMode is only handed on to the legacy
    ''' reader and to ___BRDebug.ReportError. Groups are assigned in the order written, so a failure
    ''' part way through leaves the earlier groups updated and the later ones holding their previous
    ''' values.
    ''' </summary>
    Public Function ReadSettings(cn As SqlConnection, settingsStationId As Integer, silentMode As Boolean) As Boolean

        ' The id is stored before the Nothing check, so even a call that returns False at once
        ' leaves SettingsStationId set to the requested station.
        Me.SettingsStationId = settingsStationId
        ' A missing connection is not reported through ___BRDebug; the caller only sees False.
        If cn Is Nothing Then Return False

        ' Exceptions escaping the whole read land in the two handlers at the end, which report the
        ' error and return False. Sub-steps with their own Try blocks never reach these handlers.
        Try

            'Use a Command to selectively read only for the specified station
            Using cmd As New SqlCommand("SELECT * From StationSettings WHERE StationID=@StationId", cn)
                ' The station id is bound as a parameter rather than concatenated into the SQL
                ' text. AddWithValue infers an integer parameter type from the Integer argument.
                cmd.Parameters.AddWithValue("@StationId", settingsStationId)

                'Read it into a data table
                Using adap As New SqlDataAdapter(cmd)
                    ' AddWithKey makes Fill bring the primary key and column constraints from the
                    ' database schema into the DataTable, not just the row data.
                    adap.MissingSchemaAction = MissingSchemaAction.AddWithKey
                    Dim table As New DataTable
                    ' Fill opens and closes cn itself if it is closed and leaves it as it found
                    ' it. ExecuteReader further down does not do this. So cn must already be open
                    ' for the connection list to be read; otherwise that step's own Try reports
                    ' the error and Connections is left as it was.
                    adap.Fill(table)

                    'If the Station Id is zero and there are no settings saved in the new table, then
                    'attempt to read the legacy settings from the Settings Table
                    If table.Rows.Count = 0 AndAlso settingsStationId = 0 Then
                        ' When the legacy table supplies the settings, the method returns at once.
                        ' None of the reads below run, including the connection list.
                        If ReadLegacySettingsFromSettingsTable(cn, silentMode) Then
                            Return True
                        End If
                    End If

                    'Read each value
                    With _Qae
                        ' Each read names a stored key and supplies the fallback as the last
                        ' argument. The generic form converts the stored text into the given enum
                        ' type, here SweeperPositionEnum, with IntroStart as its default.
                        .SweeperPosition = ReadStringSettingFromDataTable(Of SweeperPositionEnum)(table,
                            "QAE.SweeperPosition", SweeperPositionEnum.IntroStart)
                        .WaitForAbsoluteTimes = ReadBooleanSettingFromDataTable(table,
                            "QAE.WaitForAbsoluteTimes", True)
                        .JumpToNowBeforeStarting = ReadBooleanSettingFromDataTable(table,
                            "QAE.JumpToNowBeforeStarting", False)
                        .WarnUserIfStartingLogFromWrongHour = ReadBooleanSettingFromDataTable(table,
                            "QAE.WarnUserIfStartingLogFromWrongHour", True)
                        .AutoRestartIsEnabled = ReadBooleanSettingFromDataTable(table,
                            "QAE.AutoRestartIsEnabled", True)
                        ' Durations are read as TimeSpan values. The default here is
                        ' TimeSpan.FromSeconds(10), a ten-second delay.
                        .AutoRestartDelayDuration = ReadTimeSpanSettingFromDataTable(table,
                            "QAE.AutoRestartDelayDuration", TimeSpan.FromSeconds(10))
                        ' Numeric reads use an integer default, so with no stored row at most 2
                        ' active items are cued.
                        .MaxNumberCuedActiveItems = ReadNumericSettingFromDataTable(table,
                            "QAE.MaxNumberCuedActiveItems", 2)
                        .AdditionalActiveItemsToCache = ReadNumericSettingFromDataTable(table,
                            "QAE.AdditionalActiveItemsToCache", 0)
                        .MaxNumberFullyCuedActiveMediaItems = ReadNumericSettingFromDataTable(table,
                            "QAE.MaxNumberFullyCuedActiveMediaItems", 1)
                        .PreCueDuration = ReadTimeSpanSettingFromDataTable(table,
                            "QAE.PreCueDuration", TimeSpan.FromSeconds(30))
                        .PreCueIsDelayed = ReadBooleanSettingFromDataTable(table,
                            "QAE.PreCueIsDelayed", True)
                        .MinimumCalculationDuration = ReadTimeSpanSettingFromDataTable(table,
                            "QAE.MinimumCalculationDuration", TimeSpan.FromSeconds(15))
                        .GoFadeDuration = ReadTimeSpanSettingFromDataTable(table,
                            "QAE.GoFadeDuration", TimeSpan.FromSeconds(4))
                        .FadeAudioOnLogGo = ReadBooleanSettingFromDataTable(table,
                            "QAE.FadeAudioOnLogGo", True)
                        .FadeAudioOnPlayerPlay = ReadBooleanSettingFromDataTable(table,
                            "QAE.FadeAudioOnPlayerPlay", True)
                        ' The stored key, QAE.FadeAudioOnPlayerPlayDuration, differs from the
                        ' property name PlayerFadeDuration. Changing the key string would orphan
                        ' values already saved under the old key.
                        .PlayerFadeDuration = ReadTimeSpanSettingFromDataTable(table,
                            "QAE.FadeAudioOnPlayerPlayDuration", TimeSpan.FromSeconds(4))
                        .WriteAdvertReconciliation = ReadBooleanSettingFromDataTable(table,
                            "QAE.WriteAdvertReconciliation", True)
                    End With

                    ' Default trimming limits: the last item may be trimmed by up to 90 seconds,
                    ' with the feature off unless stored as on, and each item by up to 10 seconds.
                    With _AutoTrim
                        .MaxTrimLastItemDuration = ReadTimeSpanSettingFromDataTable(table,
                            "AutoTrim.MaxTrimLastItemDuration", TimeSpan.FromSeconds(90))
                        .MaxTrimLastItemIsEnabled = ReadBooleanSettingFromDataTable(table,
                            "AutoTrim.MaxTrimLastItemIsEnabled", False)
                        .MaxTrimEachItemDuration = ReadTimeSpanSettingFromDataTable(table,
                            "AutoTrim.MaxTrimEachItemDuration", TimeSpan.FromSeconds(10))
                        .AudioNormalFadeDuration = ReadTimeSpanSettingFromDataTable(table,
                            "AutoTrim.AudioNormalFadeDuration", TimeSpan.FromSeconds(4))
                        .AutoTrimAllowFadeMode = ReadStringSettingFromDataTable(Of AutoTrimAllowFadeModeEnum)(table,
                            "AutoTrim.AutoTrimAllowFadeMode", AutoTrimAllowFadeModeEnum.FadeAndSoftFade)
                        .ForceFadeLastItemBeforeHourEnd = ReadBooleanSettingFromDataTable(table,
                            "AutoTrim.ForceFadeLastItemBeforeHourEnd", True)
                        .ForceFadeLastItemBeforeAbTime = ReadBooleanSettingFromDataTable(table,
                            "AutoTrim.ForceFadeLastItemBeforeAbTime", True)
                        .AutoTrimRules = ReadStringSettingFromDataTable(Of AutoTrimRulesEnum)(table,
                            "AutoTrim.AutoTrimRules", AutoTrimRulesEnum.AutoAndForceFade)
                        .AllowLinksToBeDroppedWhenSongsAreDropped = ReadBooleanSettingFromDataTable(table,
                            "AutoTrim.AllowLinksToBeDroppedWhenSongsAreDropped", False)
                        ' A stored True for the older boolean key takes priority. DropMode then
                        ' becomes FromEndOfHourBackwardsAnywhere and any stored AutoTrim.DropMode
                        ' value is not read at all.
                        If ReadBooleanSettingFromDataTable(table, "AutoTrim.DropItemsFromEndOfHourBackwards", False) Then
                            .DropMode = AutoTrimDropModeEnum.FromEndOfHourBackwardsAnywhere
                        Else
                            ' DropMode is read from its own key only when the older flag is absent
                            ' or False; Standard is the default.
                            .DropMode = ReadStringSettingFromDataTable(Of AutoTrimDropModeEnum)(table,
                                "AutoTrim.DropMode", AutoTrimDropModeEnum.Standard)
                        End If
                        .EnableTimeStretch = ReadBooleanSettingFromDataTable(table,
                            "AutoTrim.EnableTimeStretch", False)
                        ' Stretch and shrink limits have separate defaults, 2 and 3, so by default
                        ' audio may be slowed by less than it is sped up.
                        .MaxTimeStretchPercentage = ReadNumericSettingFromDataTable(table,
                            "AutoTrim.MaxTimeStretchPercentage", 2)
                        .MaxTimeShrinkPercentage = ReadNumericSettingFromDataTable(table,
                            "AutoTrim.MaxTimeShrinkPercentage", 3)
                        .TimeStretchPreservePitch = ReadBooleanSettingFromDataTable(table,
                            "AutoTrim.TimeStretchPreservePitch", True)
                        .AllowFadeItemsPreVoiceLinks = ReadBooleanSettingFromDataTable(table,
                            "AutoTrim.AllowFadeItemsPreVoiceLinks", True)
                        .AllowFadeNonSongItemsPreVoiceLinks = ReadBooleanSettingFromDataTable(table,
                            "AutoTrim.AllowFadeNonSongItemsPreVoiceLinks", True)
                        .AutoFillMode = ReadStringSettingFromDataTable(Of AutoFillModeEnum)(table,
                            "AutoTrim.AutoFillMode", AutoFillModeEnum.UseAssignmentGrid)
                    End With

                    With _Split
                        ' SplitType is read first so that the older Split.IsEnabled flag can be
                        ' used as a fallback below.
                        .SplitType = ReadStringSettingFromDataTable(Of SplitSettingsClass.SplitTypeEnum)(table,
                            "Split.SplitType", SplitSettingsClass.SplitTypeEnum.None)
                        ' The older flag is consulted only when no split type was read, or None
                        ' was stored. For example, with no Split.SplitType row and Split.IsEnabled
                        ' stored as True, SplitType becomes NetworkSE. With SplitType stored as
                        ' any other value, the flag is ignored.
                        If .SplitType = SplitSettingsClass.SplitTypeEnum.None AndAlso
                            ReadBooleanSettingFromDataTable(table, "Split.IsEnabled", False) Then
                            .SplitType = SplitSettingsClass.SplitTypeEnum.NetworkSE

                        End If
                        .ConnectToSplitMaster = ReadBooleanSettingFromDataTable(table,
                            "Split.ConnectToSplitMaster", False)
                        ' An empty string is the default, so with no stored row no split master
                        ' address is set.
                        .MasterComputerAddress = ReadStringSettingFromDataTable(table,
                            "Split.MasterComputerAddress", "")
                        .MaxSplitBreakDuration = ReadTimeSpanSettingFromDataTable(table,
                            "Split.MaxSplitBreakDuration", TimeSpan.FromMinutes(5))
                        .ComputerAddress = ReadStringSettingFromDataTable(table,
                            "Split.ComputerAddress", "localhost")
                        .ComputerPort = ReadNumericSettingFromDataTable(table,
                            "Split.ComputerPort", 6969)
                        .ExternalReference = ReadStringSettingFromDataTable(table,
                            "Split.ExternalReference", "StationSplits")
                        ' The key keeps the Enum suffix, Split.SplitBreakNowPlayingEnum, which
                        ' does not match the property name. The saving side must use the same
                        ' string.
                        .SplitBreakNowPlaying = ReadStringSettingFromDataTable(Of SplitBreakNowPlayingEnum)(table,
                            "Split.SplitBreakNowPlayingEnum", SplitBreakNowPlayingEnum.SendEachAdvertItem)
                        .SendDumpOnGo = ReadBooleanSettingFromDataTable(table,
                            "Split.SendDumpOnGo", True)
                        .WaitUntilComplete = ReadBooleanSettingFromDataTable(table,
                            "Split.WaitUntilComplete", True)
                        .NumberHoursToQuery = ReadNumericSettingFromDataTable(table,
                            "Split.NumberHoursToQuery", 2)
                        .FlagDiscrepancyDuration = ReadTimeSpanSettingFromDataTable(table,
                            "Split.FlagDiscrepancyDuration", TimeSpan.FromSeconds(500 / 1000))
                        .IsSplitBreakTimeStretchingEnabled = ReadBooleanSettingFromDataTable(table,
                            "Split.IsSplitBreakTimeStretchingEnabled", False)
                        .IsSplitGroupTimeStretchingEnabled = ReadBooleanSettingFromDataTable(table,
                            "Split.IsSplitGroupTimeStretchingEnabled", True)
                    End With

                    ' By default 28 days of item history are shown.
                    _Library.ItemHistoryDisplayDays = ReadNumericSettingFromDataTable(table,
                        "Library.ItemHistoryDisplayDays", 28)

                    _LogEditing.NewItemsStopAtEnd = ReadBooleanSettingFromDataTable(table,
                        "LogEditing.NewItemsStopAtEnd", False)

                    With _LogDisplay
                        .DisplayTimingFromLog = ReadBooleanSettingFromDataTable(table,
                            "LogDisplay.DisplayTimingFromLog", False)
                        .PreferMediaItemTitles = ReadBooleanSettingFromDataTable(table,
                            "LogDisplay.PreferMediaItemTitles", False)
                        .DisplayReferenceTimes = ReadBooleanSettingFromDataTable(table,
                            "LogDisplay.DisplayReferenceTimes", False)
                        .UseColorsFromMediaItems = ReadBooleanSettingFromDataTable(table,
                            "LogDisplay.UseColorsFromMediaItems", False)
                        ' The adverts symbol is stored as text and converted to CurrencyEnum, with
                        ' None as the default.
                        .AdvertsSymbol = ReadStringSettingFromDataTable(Of CurrencyEnum)(table,
                            "LogDisplay.AdvertsSymbol", CurrencyEnum.None)
                    End With

                    'Read all of the details for all of the MyriadItemTypeDetails
                    For Each myriadItem As MyriadItemTypeDetailsClass In _MyriadItemTypeDetails
                        ' Every entry already in _MyriadItemTypeDetails is filled from the same
                        ' DataTable. The loop only updates existing entries; it neither adds nor
                        ' removes any.
                        ReadMyriadItemTypeDetailsFromDatatable(table, myriadItem)
                    Next

                    With _Scheduling
                        ' With the default of 0, auto-scheduling looks no hours ahead unless a
                        ' value is stored. The run point defaults to 40 minutes past the hour.
                        .AutoScheduleHoursAhead = ReadNumericSettingFromDataTable(table,
                            "Scheduling.AutoScheduleHoursAhead", 0)
                        .AutoScheduleCustomDays = ReadNumericSettingFromDataTable(table,
                            "Scheduling.AutoScheduleCustomDays", 3)
                        .AutoScheduleHoursAheadMinsPastHour = ReadNumericSettingFromDataTable(table,
                            "Scheduling.AutoScheduleHoursAheadMinsPastHour", 40)
                        .DelayAdvertLogMerge = ReadBooleanSettingFromDataTable(table,
                            "Scheduling.DelayAdvertLogMerge", False)
                        .RemoveLogEntriesIsEnabled = ReadBooleanSettingFromDataTable(table,
                            "Scheduling.RemoveLogEntriesIsEnabled", True)
                        ' Log entries are removed after 90 days by default, and removal is enabled
                        ' by default.
                        .RemoveLogEntriesAfterDays = ReadNumericSettingFromDataTable(table,
                            "Scheduling.RemoveLogEntriesAfterDays", 90)
                        .ReportLogUnderrunningThreshold = ReadTimeSpanSettingFromDataTable(table,
                            "Scheduling.ReportLogUnderrunningThreshold", TimeSpan.FromMinutes(60))
                        .AutoWarningsReportAfterMainLogImport = ReadBooleanSettingFromDataTable(table,
                            "Scheduling.AutoWarningsReportAfterMainLogImport", False)
                        .AutoWarningsReportAfterAdvertLogImport = ReadBooleanSettingFromDataTable(table,
                            "Scheduling.AutoWarningsReportAfterAdvertLogImport", False)
                        .ItemSepWarningThreshold = ReadTimeSpanSettingFromDataTable(table,
                            "Scheduling.ItemSepWarningThreshold", TimeSpan.FromHours(2))
                        .ItemSepYestTomWarningThreshold = ReadTimeSpanSettingFromDataTable(table,
                            "Scheduling.ItemSepYestTomWarningThreshold", TimeSpan.FromHours(2))
                        ' TimeSpan.FromHours accepts fractions, so 1.5 gives a one hour thirty
                        ' minute artist separation threshold.
                        .ArtistSepWarningThreshold = ReadTimeSpanSettingFromDataTable(table,
                            "Scheduling.ArtistSepWarningThreshold", TimeSpan.FromHours(1.5))
                        .KeepTestedItemsList = ReadBooleanSettingFromDataTable(table,
                            "Scheduling.KeepTestedItemsList", False)
                        .RemoveTestedItemsAfterDays = ReadNumericSettingFromDataTable(table,
                            "Scheduling.RemoveTestedItemsAfterDays", 10)
                        .ScheduleAdverts = ReadBooleanSettingFromDataTable(table,
                            "Scheduling.ScheduleAdverts", False)
                        .LimitMaxAdvertsInBreak = ReadBooleanSettingFromDataTable(table,
                            "Scheduling.LimitMaxAdvertsInBreak", False)
                        ' The break limits pair a boolean switch with a value. By default the
                        ' limits are off, with 10 adverts and 3 minutes held ready.
                        .MaxAdvertsInBreak = ReadNumericSettingFromDataTable(table,
                            "Scheduling.MaxAdvertsInBreak", 10)
                        .LimitMaxAdvertBreakDuration = ReadBooleanSettingFromDataTable(table,
                            "Scheduling.LimitMaxAdvertBreakDuration", False)
                        .MaxAdvertBreakDuration = ReadTimeSpanSettingFromDataTable(table,
                            "Scheduling.MaxAdvertBreakDuration", TimeSpan.Parse("00:03:00"))
                        .AdvertsForceFullSchedule = ReadBooleanSettingFromDataTable(table,
                            "Scheduling.AdvertsForceFullSchedule", False)
                        .AdvertsDiagnosticMode = ReadBooleanSettingFromDataTable(table,
                            "Scheduling.AdvertsDiagnosticMode", False)
                    End With

                    ' This inner Try isolates the connection list. If anything here throws, the
                    ' error is reported and Connections keeps its previous contents, but reading
                    ' of the remaining groups continues.
                    Try
                        'Read all of the settings for each of this station's connections
                        Dim newConnectionList As New List(Of SettingsBase)
                        ' The ORDER BY fixes the list order: grouped by ConnectionType, then
                        ' ascending ConnectionNumber within each type.
                        Using connectionsCmd As New SqlCommand("SELECT * FROM StationConnections WHERE StationId=@StationId ORDER BY ConnectionType,ConnectionNumber", cn)
                            connectionsCmd.Parameters.AddWithValue("@StationId", settingsStationId)
                            ' The reader holds cn busy until this Using block closes it. That
                            ' happens before the encoder fallback and any later use of the
                            ' connection.
                            Using reader As SqlDataReader = connectionsCmd.ExecuteReader
                                While reader.Read
                                    ' Factory picks the settings object from the ConnectionType
                                    ' column, None when missing, and the raw Settings column text.
                                    ' Rows for which it returns Nothing are skipped without error.
                                    Dim newConnection As SettingsBase = Factory.GetNewConnectionSettings(SafeItem(Of ConnectionTypeEnum)(reader, "ConnectionType", ConnectionTypeEnum.None),
                                                                                               SafeItem(reader, "Settings", ""))
                                    If newConnection IsNot Nothing Then
                                        'And set the other connection properties
                                        newConnection.StationId = settingsStationId
                                        ' The column names come from NameOf on SettingsBase
                                        ' properties. Renaming one of these properties would also
                                        ' change the column being read, so the table column must
                                        ' be renamed too.
                                        newConnection.ConnectionNumber = SafeItem(Of Integer)(reader, NameOf(SettingsBase.ConnectionNumber), 0)
                                        newConnection.IsEnabled = SafeItem(Of Boolean)(reader, NameOf(SettingsBase.IsEnabled), True)
                                        newConnection.Description = SafeItem(reader, NameOf(SettingsBase.Description), "")
                                        newConnection.ComputerAddress = SafeItem(reader, NameOf(SettingsBase.ComputerAddress), "localhost")
                                        ' A missing port column yields 1, the same default the OCP
                                        ' group uses below.
                                        newConnection.ComputerPort = SafeItem(Of Integer)(reader, NameOf(SettingsBase.ComputerPort), 1)          'Changed from 0 to 1

                                        'Add the new created connection
                                        newConnectionList.Add(newConnection)
                                    End If
                                End While
                            End Using
                        End Using

                        'Copy the read connections to the _Connections list
                        Connections = New ObservableCollection(Of SettingsBase)(newConnectionList)

                    Catch ex As Exception       'This exception can take place if the verion of the settings has altered
                        ' Errors while reading connections are reported here and swallowed, so the
                        ' method can still return True with Connections unchanged.
                        ___BRDebug.ReportError("reading the Station Connections from the Database", ex, silentMode)
                    End Try

                    'Patch in Encoder connection for Sites that are not already converted to using the Connections.
                    If Connections.Count = 0 AndAlso
                            ReadBooleanSettingFromDataTable(table, "Encoder.IsEnabled", False) Then

                        ' This is a one-time migration. It runs only when no connection rows were
                        ' read and the older Encoder.IsEnabled flag is True, and builds a single
                        ' encoder connection from the older Encoder.* keys. The result is
                        ' converted from the factory's return value to EncoderSettings so the
                        ' encoder-only ExternalReference can be set.
                        Dim encoderSettings As EncoderSettings = Factory.GetNewConnectionSettings(ConnectionTypeEnum.Encoder, "")
                        encoderSettings.IsEnabled = True        'Perhaps this should be passed into a legacy settings subroutine?  Done like this, the connection is saved again if user saves settings
                        encoderSettings.StationId = settingsStationId
                        ' Number 1 is used because this is the only connection in the list when
                        ' this branch runs.
                        encoderSettings.ConnectionNumber = 1
                        encoderSettings.ComputerAddress = ReadStringSettingFromDataTable(table,
                            "Encoder.ComputerAddress", "localhost")
                        encoderSettings.ExternalReference = ReadStringSettingFromDataTable(table,
                            "Encoder.ExternalReference", "Encoder1")

                        ' Added to the live ObservableCollection, so anything observing
                        ' Connections sees the addition.
                        Connections.Add(encoderSettings)
                    End If

                    ' The OCP group reads its own enabled flag, address and port. The port
                    ' defaults to 1.
                    With _Ocp
                        .IsEnabled = ReadBooleanSettingFromDataTable(table,
                            "OCP.IsEnabled", False)
                        .ComputerAddress = ReadStringSettingFromDataTable(table,
                            "OCP.ComputerAddress", "localhost")
                        .ComputerPort = ReadNumericSettingFromDataTable(table,
                            "OCP.ComputerPort", 1)
                    End With

                    ' The now-playing values are stored under OCP.* keys even though they fill
                    ' _NowPlaying. Moving them to another prefix would lose existing stored
                    ' values.
                    With _NowPlaying
                        .SendNextItemsCount = ReadNumericSettingFromDataTable(table,
                            "OCP.SendNextItemsCount", 1)
                        .NumberHoursToCheck = ReadNumericSettingFromDataTable(table,
                            "OCP.NumberHoursToCheck", 2)
                        .ClearOnCurrentItemStopped = ReadBooleanSettingFromDataTable(table,
                            "OCP.ClearOnCurrentItemStopped", True)
                        .AllowManualUpdate = ReadBooleanSettingFromDataTable(table,
                            "OCP.AllowManualUpdate", False)
                        .WriteBillboardFile = ReadBooleanSettingFromDataTable(table,
                            "OCP.WriteBillboardFile", False)
                    End With

                    With _SegueEditor
                        .NormaliseNewLinks = ReadBooleanSettingFromDataTable(table,
                            "SegueEditor.NormaliseNewLinks", True)
                        .AutoDetectVoiceLinkExtro = ReadBooleanSettingFromDataTable(table,
                            "SegueEditor.AutoDetectVoiceLinkExtro", True)
                        .SetNewLinksToBeKilled = ReadBooleanSettingFromDataTable(table,
                            "SegueEditor.SetNewLinksToBeKilled", False)
                        ' New links default to being killed after 30 days, but only when
                        ' SetNewLinksToBeKilled is True.
                        .SetNewLinksToBeKilledAfterDays = ReadNumericSettingFromDataTable(table,
                            "SegueEditor.SetNewLinksToBeKilledAfterDays", 30)
                    End With

                    ' The import priority is an enum stored as text, with ImportThenSchedule as
                    ' the default.
                    _LogImport.Priority = ReadStringSettingFromDataTable(Of StationSettings.LogImportPriorityEnum)(table,
                            "LogImport.Priority", LogImportPriorityEnum.ImportThenSchedule)

                    'Read the location settings for the logs and adverts folders

                    ReadLogsLocationFromDatatable(table, MainLogs)
                    ' A relative default folder is filled in only when the read produced no file
                    ' path. A stored path is never overwritten.
                    If MainLogs.HasFilePath = False Then
                        MainLogs.FirstFilePath = "Logs\Main"
                    End If

                    ' Advert logs follow the same rule as the main logs, with their own default
                    ' folder.
                    ReadLogsLocationFromDatatable(table, AdvertLogs)
                    If AdvertLogs.HasFilePath = False Then
                        AdvertLogs.FirstFilePath = "Logs\Adverts"
                    End If

                    With _AutoHooks
                        ' The nested With refers to _AutoHooks.Defaults. After its End With, the
                        ' leading dot again refers to _AutoHooks, so the Include* flags belong to
                        ' the outer object.
                        With .Defaults
                            .StartMediaId = ReadNumericSettingFromDataTable(table,
                                "AutoHooks.StartMediaId", 0)
                            .SeparatorMediaId = ReadNumericSettingFromDataTable(table,
                                "AutoHooks.SeparatorMediaId", 0)
                            .EndMediaId = ReadNumericSettingFromDataTable(table,
                                "AutoHooks.EndMediaId", 0)
                            .AlternateMediaId = ReadNumericSettingFromDataTable(table,
                                "AutoHooks.AlternateMediaId", 0)
                            ' By default a hook uses 3 items over 1 hour. The media ids default to
                            ' 0.
                            .NumberItems = ReadNumericSettingFromDataTable(table,
                                "AutoHooks.NumberItems", 3)
                            .NumberHours = ReadNumericSettingFromDataTable(table,
                                "AutoHooks.NumberHours", 1)
                            .SelectionMode = ReadStringSettingFromDataTable(Of AutoHookParams.SelectionModeEnum)(table,
                                "AutoHooks.SelectionMode", AutoHookParams.SelectionModeEnum.Next)
                            .StopAtNextHook = ReadBooleanSettingFromDataTable(table,
                                "AutoHooks.StopAtNextHook", True)
                        End With
                        .IncludeSongs = ReadBooleanSettingFromDataTable(table,
                            "AutoHooks.IncludeSongs", True)
                        .IncludeLinks = ReadBooleanSettingFromDataTable(table,
                            "AutoHooks.IncludeLinks", False)
                        .IncludeAdverts = ReadBooleanSettingFromDataTable(table,
                            "AutoHooks.IncludeAdverts", False)
                        .IncludeMediaItems = ReadBooleanSettingFromDataTable(table,
                            "AutoHooks.IncludeMediaItems", False)
                        .IncludeNews = ReadBooleanSettingFromDataTable(table,
                            "AutoHooks.IncludeNews", False)
                    End With

                    ' The initial True is always overwritten by the read below; it only gives the
                    ' variable a value at declaration.
                    Dim isWeatherEnabled As Boolean = True
                    Dim metOfficeWeatherSiteId As Integer
                    With _InternetServices
                        ' The flag is stored as a number, and any non-zero value counts as
                        ' enabled. For example, a missing key gives -1, so it is True; a stored 0
                        ' gives False.
                        isWeatherEnabled = ReadNumericSettingFromDataTable(table, "InternetServices.IsWeatherEnabled", -1) <> 0
                        ' The site id is read from the older InternetServices key and held in a
                        ' local. It is applied to the weather settings below.
                        metOfficeWeatherSiteId = ReadNumericSettingFromDataTable(table, "InternetServices.MetOfficeWeatherSiteId", 509)
                        ' Location is read as numbers, with the given latitude and longitude as
                        ' defaults.
                        .LocationLatitude = ReadNumericSettingFromDataTable(table, "InternetServices.LocationLatitude", 53.718212)
                        .LocationLongitude = ReadNumericSettingFromDataTable(table, "InternetServices.LocationLongitude", -0.428109)
                    End With

                    With _Weather
                        ' The stored Weather.Provider wins when present. Only when it is absent
                        ' does the older enabled flag choose the default: UkMetOffice when
                        ' enabled, None when not.
                        .Provider = ReadStringSettingFromDataTable(Of WeatherProviderEnum)(table, "Weather.Provider", If(isWeatherEnabled, WeatherProviderEnum.UkMetOffice, WeatherProviderEnum.None))
                        ' The older site id is set first. If a JSON blob is stored for the Met
                        ' Office settings, the next step replaces the whole object, and the id
                        ' inside that JSON then applies instead.
                        .UkMetOfficeSettings.MetOfficeWeatherSiteId = metOfficeWeatherSiteId
                        Try
                            ' Each provider blob is read as a JSON string and deserialized into
                            ' its own settings class. If deserialization yields Nothing or throws,
                            ' the existing object is kept and the exception is swallowed silently.
                            Dim newSettings As WeatherSettings.UkMetOfficeSettingsClass = JsonConvert.DeserializeObject(Of WeatherSettings.UkMetOfficeSettingsClass)(ReadStringSettingFromDataTable(table, "Weather.UkMetOfficeSettings", ""))
                            If newSettings IsNot Nothing Then
                                .UkMetOfficeSettings = newSettings
                            End If
                        Catch ex As Exception
                        End Try
                        ' Every weather provider's settings are read whatever Provider was chosen,
                        ' so switching providers later keeps each one's stored configuration.
                        Try
                            Dim newSettings As WeatherSettings.OpenWeatherMapSettingsClass = JsonConvert.DeserializeObject(Of WeatherSettings.OpenWeatherMapSettingsClass)(ReadStringSettingFromDataTable(table, "Weather.OpenWeatherMapSettings", ""))
                            If newSettings IsNot Nothing Then
                                .OpenWeatherMapSettings = newSettings
                            End If
                        Catch ex As Exception
                        End Try
                        Try
                            Dim newSettings As WeatherSettings.AusBOMSettingsClass = JsonConvert.DeserializeObject(Of WeatherSettings.AusBOMSettingsClass)(ReadStringSettingFromDataTable(table, "Weather.AusBOMSettings", ""))
                            If newSettings IsNot Nothing Then
                                .AusBOMSettings = newSettings
                            End If
                        Catch ex As Exception
                        End Try
                        Try
                            Dim newSettings As WeatherSettings.IoMGovWeatherSettingsClass = JsonConvert.DeserializeObject(Of WeatherSettings.IoMGovWeatherSettingsClass)(ReadStringSettingFromDataTable(table, "Weather.IoMGovWeatherSettings", ""))
                            If newSettings IsNot Nothing Then
                                .IoMGovWeatherSettings = newSettings
                            End If
                        Catch ex As Exception
                        End Try
                    End With
                    With _Traffic
                        ' HighwaysEngland is the default traffic provider when none is stored.
                        .Provider = ReadStringSettingFromDataTable(Of TrafficProviderEnum)(table,
                            "Traffic.Provider", TrafficProviderEnum.HighwaysEngland)
                        ' The traffic blobs follow the same pattern as the weather ones. A
                        ' missing, empty or unreadable blob leaves the current settings object in
                        ' place, and each provider has its own Try so one bad blob does not block
                        ' the rest.
                        Try
                            Dim newSettings As TrafficSettings.InrixSettingsClass = JsonConvert.DeserializeObject(Of TrafficSettings.InrixSettingsClass)(ReadStringSettingFromDataTable(table, "Traffic.InrixUkSettings", ""))
                            If newSettings IsNot Nothing Then .InrixUkSettings = newSettings
                        Catch ex As Exception
                        End Try
                        Try
                            Dim newSettings As TrafficSettings.HighwaysEnglandSettingsClass = JsonConvert.DeserializeObject(Of TrafficSettings.HighwaysEnglandSettingsClass)(ReadStringSettingFromDataTable(table, "Traffic.HighwaysEnglandSettings", ""))
                            If newSettings IsNot Nothing Then .HighwaysEnglandSettings = newSettings
                        Catch ex As Exception
                        End Try
                        Try
                            Dim newSettings As TrafficSettings.TrafficScotlandSettingsClass = JsonConvert.DeserializeObject(Of TrafficSettings.TrafficScotlandSettingsClass)(ReadStringSettingFromDataTable(table, "Traffic.TrafficScotlandSettings", ""))
                            If newSettings IsNot Nothing Then .TrafficScotlandSettings = newSettings
                        Catch ex As Exception
                        End Try
                        Try
                            Dim newSettings As TrafficSettings.TrafficWalesSettingsClass = JsonConvert.DeserializeObject(Of TrafficSettings.TrafficWalesSettingsClass)(ReadStringSettingFromDataTable(table, "Traffic.TrafficWalesSettings", ""))
                            If newSettings IsNot Nothing Then .TrafficWalesSettings = newSettings
                        Catch ex As Exception
                        End Try
                        Try
                            Dim newSettings As TrafficSettings.TrafficGenericSettingsClass = JsonConvert.DeserializeObject(Of TrafficSettings.TrafficGenericSettingsClass)(ReadStringSettingFromDataTable(table, "Traffic.TrafficGenericSettings", ""))
                            If newSettings IsNot Nothing Then .TrafficGenericSettings = newSettings
                        Catch ex As Exception
                        End Try
                        Try
                            Dim newSettings As TrafficSettings.HERETrafficSettingsClass = JsonConvert.DeserializeObject(Of TrafficSettings.HERETrafficSettingsClass)(ReadStringSettingFromDataTable(table, "Traffic.HERETrafficSettings", ""))
                            If newSettings IsNot Nothing Then .HereTrafficSettings = newSettings

                        Catch ex As Exception
                        End Try
                    End With
                End Using
            End Using
            ' Reached whenever the outer Try completes, even when the connection list or JSON
            ' blobs failed inside their own handlers.
            Return True

        Catch ex As SqlException
            ' Database errors are reported with their own label. Groups assigned before the
            ' failure keep their new values.
            ___BRDebug.ReportError("reading the station settings from the connection (SqlException)", ex, silentMode)
            Return False

        Catch ex As Exception
            ' Any other exception ends the read with False after reporting. Groups assigned before
            ' the failure keep their new values.
            ___BRDebug.ReportError("reading the station settings from the connection (Exception)", ex, silentMode)
            Return False

        End Try

    End Function

#End Region

End Class
