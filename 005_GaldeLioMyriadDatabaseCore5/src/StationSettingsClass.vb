' Reports a station's configuration to the metrics service as a series of telemetry events, one
' per settings area, and then calls SetLastSettingsSummarisedDate. SendStationSettingsMetrics
' takes properties common to every event, copies them afresh for each area, adds that area's keys
' and passes the result to TrackEvent under a fixed event name. Nothing is sent and the summary
' date is not touched unless metrics are initialized. Values become strings in one of three ways:
' numbers and durations through ToInvariantString, enums through ToString, and booleans and some
' other values by implicit conversion. Lists and media ids are reduced to counts or presence
' flags.
Imports GaldeLio.Common5
Imports GaldeLio.HardwareServiceCore5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadCore5.Connections
Imports GaldeLio.MyriadDatabaseCore5.Stations.Settings.Connections


Partial Public Class StationSettings


    ''' <summary>
    ''' sharedProps is only read, never modified, because each section copies it into its own
    ''' dictionary. A key it holds appears in every event. If a section assigns the same key, the
    ''' section's value wins for that one event only.
    ''' </summary>
    Public Sub SendStationSettingsMetrics(ByVal sharedProps As Dictionary(Of String, String))

        ' When metrics are not initialized the whole method does nothing, including the
        ' SetLastSettingsSummarisedDate call at the end.
        If Metrics.IsInitialized Then

            With MainLogs
                ' Main log import
                Dim Props As Dictionary(Of String, String) = New Dictionary(Of String, String)(sharedProps)
                ' The import priority is read from LogImport, not from MainLogs, yet it is
                ' reported in the main-log event.
                Props("LogImportPriority") = LogImport.Priority.ToString()
                Props("FilenameFormat") = .FilenameFormat
                Props("IsImportEnabled") = .IsImportEnabled
                Props("UseUTCForFilenames") = .UseUTCForFilenames
                Props("MediaFieldIsExternalReference") = .MediaFieldIsExternalReference
                Props("UseHourOffset") = .UseHourOffset
                ' HourOffset is sent alongside UseHourOffset regardless of that flag, so the
                ' offset is reported even when it is not in use.
                Props("HourOffset") = .HourOffset
                ' Nothing is passed as the third TrackEvent argument here and in every later call,
                ' so only the string dictionary carries data.
                _Metrics.TrackEvent("MainLogsSettings", Props, Nothing)
            End With

            With AdvertLogs
                ' Advert Log import
                Dim Props As Dictionary(Of String, String) = New Dictionary(Of String, String)(sharedProps)

                Props("FilenameFormat") = .FilenameFormat
                Props("IsImportEnabled") = .IsImportEnabled
                Props("UseUTCForFilenames") = .UseUTCForFilenames
                Props("MediaFieldIsExternalReference") = .MediaFieldIsExternalReference
                ' Only the number of advert file paths is sent, never the paths themselves; an
                ' empty list is reported as 0.
                Props("NumberFilePaths") = .FilePaths.Count

                _Metrics.TrackEvent("AdvertLogsSettings", Props, Nothing)
            End With

            With AutoHooks
                ' Auto hook settings
                Dim Props As Dictionary(Of String, String) = New Dictionary(Of String, String)(sharedProps)
                Props("IncludeAdverts") = .IncludeAdverts
                Props("IncludeLinks") = .IncludeLinks
                Props("IncludeMediaItems") = .IncludeMediaItems
                Props("IncludeNews") = .IncludeNews
                Props("IncludeSongs") = .IncludeSongs

                ' In this nested With block a leading dot refers to AutoHooks.Defaults, not to
                ' AutoHooks itself.
                With .Defaults
                    Props("SelectionMode") = .SelectionMode.ToString()
                    Props("NumberItems") = .NumberItems.ToInvariantString()
                    Props("NumberHours") = .NumberHours.ToInvariantString()
                    ' Media ids are reduced to presence flags: an id of 0 counts as unset and is
                    ' reported as False, and any other id, such as 1234, as True. The ids
                    ' themselves are not sent.
                    Props("HasStartMediaId") = (.StartMediaId <> 0)
                    Props("HasSeparatorMediaId") = (.SeparatorMediaId <> 0)
                    Props("HasEndMediaId") = (.EndMediaId <> 0)
                    Props("HasAlternateMediaId") = (.AlternateMediaId <> 0)
                    Props("StopAtNextHook") = .StopAtNextHook
                End With
                _Metrics.TrackEvent("AutoHookSettings", Props, Nothing)

            End With

            With AutoTrim
                ' Auto trim settings
                Dim Props As Dictionary(Of String, String) = New Dictionary(Of String, String)(sharedProps)

                Props("AutoTrimAllowFadeMode") = .AutoTrimAllowFadeMode.ToString()
                Props("AutoTrimRules") = .AutoTrimRules.ToString()
                Props("ForceFadeLastItemBeforeHourEnd") = .ForceFadeLastItemBeforeHourEnd.ToString()
                Props("ForceFadeLastItemBeforeAbTime") = .ForceFadeLastItemBeforeAbTime.ToString()
                Props("MaxTrimLastItemIsEnabled") = .MaxTrimLastItemIsEnabled
                ' Durations are sent as total milliseconds, so a TimeSpan of 1.5 seconds becomes
                ' 1500. Every duration key in this method uses that same unit.
                Props("MaxTrimEachItemDuration") = .MaxTrimEachItemDuration.TotalMilliseconds.ToInvariantString
                Props("AudioNormalFadeDuration") = .AudioNormalFadeDuration.TotalMilliseconds.ToInvariantString
                Props("DropMode") = .DropMode.ToString()
                Props("AllowLinksToBeDroppedWhenSongsAreDropped") = .AllowLinksToBeDroppedWhenSongsAreDropped
                Props("EnableTimeStretch") = .EnableTimeStretch
                ' The stretch and shrink percentages are assigned as they are, without going
                ' through ToInvariantString like the other numbers.
                Props("MaxTimeStretchPercentage") = .MaxTimeStretchPercentage
                Props("MaxTimeShrinkPercentage") = .MaxTimeShrinkPercentage
                Props("TimeStretchPreservePitch") = .TimeStretchPreservePitch
                Props("AllowFadeItemsPreVoiceLinks") = .AllowFadeItemsPreVoiceLinks
                Props("AllowFadeNonSongItemsPreVoiceLinks") = .AllowFadeNonSongItemsPreVoiceLinks
                Props("AutoFillMode") = .AutoFillMode

                _Metrics.TrackEvent("AutoTrimSettings", Props, Nothing)
            End With


            With InternetServices
                ' Internet services settings

            End With

            With Library
                Dim Props As Dictionary(Of String, String) = New Dictionary(Of String, String)(sharedProps)
                ' The library event carries a single setting on top of the shared properties.
                Props("ItemHistoryDisplayDays") = .ItemHistoryDisplayDays.ToInvariantString
                _Metrics.TrackEvent("LibrarySettings", Props, Nothing)
            End With


            With LogDisplay
                ' Log display settings
                Dim Props As Dictionary(Of String, String) = New Dictionary(Of String, String)(sharedProps)
                Props("PreferMediaItemTitles") = .PreferMediaItemTitles
                Props("DisplayReferenceTimes") = .DisplayReferenceTimes
                Props("AdvertsSymbol") = .AdvertsSymbol.ToString()
                Props("PreferMediaItemTitles") = .PreferMediaItemTitles
                Props("UseColorsFromMediaItems") = .UseColorsFromMediaItems
                _Metrics.TrackEvent("LogDisplaySettings", Props, Nothing)
            End With

            With LogEditing
                Dim Props As Dictionary(Of String, String) = New Dictionary(Of String, String)(sharedProps)
                Props("NewItemsStopAtEnd") = .NewItemsStopAtEnd
                ' Log editing likewise contributes one setting to its own event.
                _Metrics.TrackEvent("LogEditingSettings", Props, Nothing)
            End With

            With NowPlaying
                ' Now playing settings
                Dim Props As Dictionary(Of String, String) = New Dictionary(Of String, String)(sharedProps)
                Props("AllowManualUpdate") = .AllowManualUpdate
                Props("NumberHoursToCheck") = .NumberHoursToCheck.ToInvariantString()
                ' The number of upcoming items sent is reported through ToInvariantString, the
                ' same as NumberHoursToCheck.
                Props("SendNextItemsCount") = .SendNextItemsCount.ToInvariantString()
                Props("ClearOnCurrentItemStopped") = .ClearOnCurrentItemStopped
                Props("WriteBillboardFile") = .WriteBillboardFile

                _Metrics.TrackEvent("NowPlayingSettings", Props, Nothing)
            End With

            With Connections
                ' Connections settings
                Dim Props As Dictionary(Of String, String)
                Props = New Dictionary(Of String, String)(sharedProps)
                Props("Count") = Connections.Where(Function(c) c.ConnectionType = ConnectionTypeEnum.Encoder).Count.ToInvariantString()
                Props("EnabledCount") = Connections.Where(Function(c) c.ConnectionType = ConnectionTypeEnum.Encoder And c.IsEnabled).Count.ToInvariantString()
                Props("LocalHostCount") = Connections.Where(Function(c) c.ConnectionType = ConnectionTypeEnum.Encoder And c.ComputerAddress.Equals("localhost", StringComparison.InvariantCultureIgnoreCase)).Count.ToInvariantString()
                _Metrics.TrackEvent("EncoderConnections", Props, Nothing)
            End With

            With Connections
                Dim Props As Dictionary(Of String, String)
                Props = New Dictionary(Of String, String)(sharedProps)
                ' These are the same three counts, taken over Informer connections instead of
                ' Encoder ones. They are sent under the event name Ocp5Connections.
                Props("Count") = Connections.Where(Function(c) c.ConnectionType = ConnectionTypeEnum.Informer).Count.ToInvariantString()
                Props("EnabledCount") = Connections.Where(Function(c) c.ConnectionType = ConnectionTypeEnum.Informer And c.IsEnabled).Count.ToInvariantString()
                Props("LocalHostCount") = Connections.Where(Function(c) c.ConnectionType = ConnectionTypeEnum.Informer And c.ComputerAddress.Equals("localhost", StringComparison.InvariantCultureIgnoreCase)).Count.ToInvariantString()
                _Metrics.TrackEvent("Ocp5Connections", Props, Nothing)
            End With

            With Ocp
                ' Ocp settings
                Dim Props As Dictionary(Of String, String) = New Dictionary(Of String, String)(sharedProps)
                ' The IsEnabled key carries EffectiveEnabled rather than a raw flag, so the event
                ' reports whatever EffectiveEnabled yields.
                Props("IsEnabled") = .EffectiveEnabled
                Props("ComputerPort") = .ComputerPort.ToInvariantString()

                _Metrics.TrackEvent("OcpSettings", Props, Nothing)
            End With

            With Qae
                ' Qae settings
                Dim Props As Dictionary(Of String, String) = New Dictionary(Of String, String)(sharedProps)
                Props("AutoRestartIsEnabled") = .AutoRestartIsEnabled
                Props("FadeAudioOnLogGo") = .FadeAudioOnLogGo
                Props("FadeAudioOnPlayerPlay") = .FadeAudioOnPlayerPlay
                ' The three cue and cache limits are integers sent through ToInvariantString.
                Props("MaxNumberCuedActiveItems") = .MaxNumberCuedActiveItems.ToInvariantString()
                Props("AdditionalActiveItemsToCache") = .AdditionalActiveItemsToCache.ToInvariantString()
                Props("MaxNumberFullyCuedActiveMediaItems") = .MaxNumberFullyCuedActiveMediaItems.ToInvariantString()
                ' Both fade durations and the pre-cue duration use milliseconds, matching the auto
                ' trim durations.
                Props("GoFadeDuration") = .GoFadeDuration.TotalMilliseconds.ToInvariantString
                Props("PlayerFadeDuration") = .PlayerFadeDuration.TotalMilliseconds.ToInvariantString
                Props("PreCueIsDelayed") = .PreCueIsDelayed
                Props("PreCueDuration") = .PreCueDuration.TotalMilliseconds.ToInvariantString
                Props("WriteAdvertReconciliation") = .WriteAdvertReconciliation
                Props("SweeperPosition") = .SweeperPosition.ToString()
                Props("WaitForAbsoluteTimes") = .WaitForAbsoluteTimes.ToString()

                _Metrics.TrackEvent("QaeSettings", Props, Nothing)
            End With

            With SegueEditor
                ' Segue editor settings
                Dim Props As Dictionary(Of String, String) = New Dictionary(Of String, String)(sharedProps)
                Props("AutoDetectVoiceLinkExtro") = .AutoDetectVoiceLinkExtro
                Props("NormaliseNewLinks") = .NormaliseNewLinks
                Props("SetNewLinksToBeKilled") = .SetNewLinksToBeKilled
                ' The kill-after-days value is sent even when SetNewLinksToBeKilled is false.
                Props("SetNewLinksToBeKilledAfterDays") = .SetNewLinksToBeKilledAfterDays.ToInvariantString()

                _Metrics.TrackEvent("SegEditSettings", Props, Nothing)
            End With

            With Split
                ' Split settings
                Dim Props As Dictionary(Of String, String) = New Dictionary(Of String, String)(sharedProps)
                ' As in the Ocp event, IsEnabled here reports EffectiveEnabled.
                Props("IsEnabled") = .EffectiveEnabled
                Props("SplitType") = .SplitType
                Props("ConnectToSplitMaster") = .ConnectToSplitMaster
                Props("SendDumpOnGo") = .SendDumpOnGo
                Props("SplitBreakNowPlaying") = .SplitBreakNowPlaying
                ' The discrepancy threshold is converted to total milliseconds; NumberHoursToQuery
                ' just below is assigned directly.
                Props("FlagDiscrepancyDuration") = .FlagDiscrepancyDuration.TotalMilliseconds.ToInvariantString()
                Props("WaitUntilComplete") = .WaitUntilComplete
                Props("NumberHoursToQuery") = .NumberHoursToQuery
                Props("IsSplitBreakTimeStretchingEnabled") = .IsSplitBreakTimeStretchingEnabled
                Props("IsSplitGroupTimeStretchingEnabled") = .IsSplitGroupTimeStretchingEnabled

                _Metrics.TrackEvent("SplitSettings", Props, Nothing)
            End With

            With Scheduling
                ' Scheduling settings
                Dim Props As Dictionary(Of String, String) = New Dictionary(Of String, String)(sharedProps)
                Props("AutoScheduleHoursAhead") = .AutoScheduleHoursAhead
                Props("AutoScheduleCustomDays") = .AutoScheduleCustomDays
                ' Only the minutes-past-hour value goes through ToInvariantString; the two
                ' neighbouring scheduling values are assigned directly.
                Props("AutoScheduleHoursAheadMinsPastHour") = .AutoScheduleHoursAheadMinsPastHour.ToInvariantString()
                Props("DelayAdvertLogMerge") = .DelayAdvertLogMerge.ToString()
                Props("RemoveLogEntriesIsEnabled") = .RemoveLogEntriesIsEnabled
                ' The underrun threshold is reported in milliseconds like every other duration, so
                ' a threshold of 2 minutes becomes 120000.
                Props("ReportLogUnderrunningThreshold") = .ReportLogUnderrunningThreshold.TotalMilliseconds.ToInvariantString()
                Props("AutoWarningsReportAfterMainLogImport") = .AutoWarningsReportAfterMainLogImport
                Props("AutoWarningsReportAfterAdvertLogImport") = .AutoWarningsReportAfterAdvertLogImport
                Props("KeepTestedItemsList") = .KeepTestedItemsList
                Props("RemoveTestedItemsAfterDays") = .RemoveTestedItemsAfterDays.ToInvariantString()
                ' The advert scheduling options from here to the end of the block all go through
                ' ToString.
                Props("ScheduleAdverts") = .ScheduleAdverts.ToString()
                Props("AdvertsDiagnosticMode") = .AdvertsDiagnosticMode.ToString()
                Props("AdvertsForceFullSchedule") = .AdvertsForceFullSchedule.ToString()
                Props("LimitMaxAdvertBreakDuration") = .LimitMaxAdvertBreakDuration.ToString()
                Props("LimitMaxAdvertsInBreak") = .LimitMaxAdvertsInBreak.ToString()
                _Metrics.TrackEvent("SchedulingSettings", Props, Nothing)
            End With

            With Traffic
                ' Traffic settings
                Dim Props As Dictionary(Of String, String) = New Dictionary(Of String, String)(sharedProps)
                ' Traffic and weather each send only their provider, as separate events with the
                ' same Provider key.
                Props("Provider") = .Provider.ToString()
                _Metrics.TrackEvent("TrafficSettings", Props, Nothing)
            End With

            With Weather
                ' Weather settings
                Dim Props As Dictionary(Of String, String) = New Dictionary(Of String, String)(sharedProps)
                Props("Provider") = .Provider.ToString()
                _Metrics.TrackEvent("WeatherSettings", Props, Nothing)
            End With

            ' This call runs only after every event above has been tracked, in the order shown,
            ' and never when metrics are uninitialized.
            SetLastSettingsSummarisedDate()

        End If


    End Sub

End Class
