' Loads station settings from a key/value settings table into the setting groups held by this
' partial class, and writes per-item-type colours and flags back to the database.
' ReadLegacySettingsFromSettingsTable reads the whole SettingsV5 table into a DataTable once, then
' assigns each group property from a named row through DatabaseFn.ReadSettingFromDataTable,
' passing a default for rows that are absent. Item types and log locations are delegated to helper
' subs that build their key names from a prefix. The typed readers near the end look up a row by
' its Item column and take NumericValue or StringValue, with booleans held as zero/nonzero numbers
' and time spans as seconds. The item-type reader and writer use identical key names and defaults,
' so a value written by one is read back by the other.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Windows.Media
Imports GaldeLio.Common5
Imports GaldeLio.Directory5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadMediaEngineCore5

Imports GaldeLio.MyriadDatabaseCore5.StationSettings

Partial Public Class StationSettings
    Implements INotifyPropertyChanged

#Region "Item Details"

    ''' <summary>
    ''' Fills one item type's colours and flags from a settings DataTable through this class's typed
    ''' readers. Keys take the form "MyriadItemType.&lt;enum member name&gt;.&lt;setting&gt;". A
    ''' null table or item leaves the item untouched.
    ''' </summary>
    Private Sub ReadMyriadItemTypeDetailsFromDatatable(settingsDatatable As DataTable, myriadItemDetails As MyriadItemTypeDetailsClass)
        If settingsDatatable Is Nothing OrElse myriadItemDetails Is Nothing Then Exit Sub

        With myriadItemDetails
            ' Enum.GetName gives the member name, e.g. "MyriadItemType.Song". For a value not
            ' defined in the enum it returns Nothing, and VB concatenation treats Nothing as
            ' empty, so the prefix becomes just "MyriadItemType.".
            Dim Prefix As String = "MyriadItemType." & [Enum].GetName(GetType(MyriadItemTypes), .ItemType)

            ' The stored string is parsed by WPF's ColorConverter. The default is the default
            ' colour's own ToString text, which the converter parses back. If the conversion
            ' throws or the result cannot be cast to Color, the default colour is assigned
            ' instead, so a bad stored value never stops the load.
            Try : .BackColor = CType(ColorConverter.ConvertFromString(ReadStringSettingFromDataTable(settingsDatatable, Prefix & ".Color", .DefaultBackColor.ToString)), Color)
            Catch ex As Exception : .BackColor = .DefaultBackColor
            End Try

            Try : .TextColor = CType(ColorConverter.ConvertFromString(ReadStringSettingFromDataTable(settingsDatatable, Prefix & ".TextColor", .DefaultTextColor.ToString)), Color)
            Catch ex As Exception : .TextColor = .DefaultTextColor
            End Try

            ' Only auto-trim-capable types have this flag. Its default is True for songs and False
            ' for every other type. The writer computes the same default, so the two sides agree
            ' on what an unstored value means.
            If .IsAutoTrimCapable Then
                Dim DefaultValue As Boolean = (.ItemType = MyriadItemTypes.Song)
                .AutoTrimmable = ReadBooleanSettingFromDataTable(settingsDatatable, Prefix & ".AutoTrimmable", DefaultValue)
            End If

            ' The two OCP flags are read only for types that can send to OCP; other types keep
            ' whatever values they already have.
            If .CanSendToOcp Then
                .OcpSendIfCurrent = ReadBooleanSettingFromDataTable(settingsDatatable, Prefix & ".OcpSendIfCurrent", .OcpSendIfCurrentDefault)
                .OcpSendIfNext = ReadBooleanSettingFromDataTable(settingsDatatable, Prefix & ".OcpSendIfNext", .OcpSendIfNextDefault)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Writes the same keys that ReadMyriadItemTypeDetailsFromDatatable reads, passing each value
    ''' together with its default. Renaming a key here without changing both readers would orphan
    ''' the stored value. A null connection or item makes this a no-op.
    ''' </summary>
    Friend Sub WriteMyriadItemTypeDetailsToDatabase(connection As SqlConnection, item As MyriadItemTypeDetailsClass, silentMode As Boolean)
        If connection Is Nothing OrElse item Is Nothing Then Exit Sub

        With item
            Dim Prefix As String = "MyriadItemType." & [Enum].GetName(GetType(MyriadItemTypes), .ItemType)
            ' Colours are stored as Color.ToString text, the format ColorConverter parses on read.
            ' The text colour follows the same pattern on the next line.
            WriteStringSettingToDatabase(connection, Prefix & ".Color", .BackColor.ToString, .DefaultBackColor.ToString, silentMode)
            WriteStringSettingToDatabase(connection, Prefix & ".TextColor", .TextColor.ToString, .DefaultTextColor.ToString, silentMode)

            ' The default passed here must match the one computed in both readers, True only for
            ' Song, or unstored and stored values would be treated inconsistently.
            If .IsAutoTrimCapable Then
                Dim DefaultValue As Boolean = (.ItemType = MyriadItemTypes.Song)
                WriteBooleanSettingToDatabase(connection, Prefix & ".AutoTrimmable", .AutoTrimmable, DefaultValue, silentMode)
            End If

            If .CanSendToOcp Then
                WriteBooleanSettingToDatabase(connection, Prefix & ".OcpSendIfCurrent", .OcpSendIfCurrent, .OcpSendIfCurrentDefault, silentMode)
                WriteBooleanSettingToDatabase(connection, Prefix & ".OcpSendIfNext", .OcpSendIfNext, .OcpSendIfNextDefault, silentMode)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Loads every setting group from the SettingsV5 table in a single query, then looks each value
    ''' up by name in memory. Returns True only when all groups have been read. It returns False on
    ''' a null connection, on a table with fewer than ten rows, or on any exception, which is passed
    ''' to ReportError with silentMode. Settings missing from the table take the defaults given in
    ''' each call.
    ''' </summary>
    Private Function ReadLegacySettingsFromSettingsTable(cn As SqlConnection, silentMode As Boolean) As Boolean
        If cn Is Nothing Then Return False

        Try
            Using Command As New SqlCommand("SELECT * From SettingsV5", cn)
                Using Adapter As New SqlDataAdapter(Command)
                    ' AddWithKey copies the table's primary-key information into the DataTable
                    ' schema while it is filled.
                    Adapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                    Dim SettingsDatatable As New DataTable
                    Adapter.Fill(SettingsDatatable)
                    ' A table with fewer than ten rows is taken as not holding these settings. The
                    ' function returns before any group is touched, so current values stay as they
                    ' were, and the Using blocks still dispose the adapter and command.
                    If SettingsDatatable.Rows.Count < 10 Then Return False

                    'QAE
                    With _Qae
                        ' The QAE group. Durations are TimeSpans and the two cue limits are
                        ' counts, each with its own fallback when the row is missing.
                        .SweeperPosition = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "QAE.SweeperPosition",
                            SweeperPositionEnum.IntroStart)

                        .JumpToNowBeforeStarting = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "QAE.JumpToNowBeforeStarting",
                            False)

                        .AutoRestartDelayDuration = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "QAE.AutoRestartDelayDuration",
                            TimeSpan.FromSeconds(10))

                        .MaxNumberCuedActiveItems = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "QAE.MaxNumberCuedActiveItems",
                            2)

                        .MaxNumberFullyCuedActiveMediaItems = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "QAE.MaxNumberFullyCuedActiveMediaItems",
                            1)

                        .PreCueDuration = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "QAE.PreCueDuration",
                            TimeSpan.FromSeconds(30))

                        .PreCueIsDelayed = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "QAE.PreCueIsDelayed",
                            True)

                        .MinimumCalculationDuration = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "QAE.MinimumCalculationDuration",
                            TimeSpan.FromSeconds(15))

                        .GoFadeDuration = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "QAE.GoFadeDuration",
                            TimeSpan.FromSeconds(4))

                        .FadeAudioOnLogGo = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "QAE.FadeAudioOnLogGo",
                            True)

                        .FadeAudioOnPlayerPlay = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "QAE.FadeAudioOnPlayerPlay",
                            True)

                        ' The key name does not match the property name: PlayerFadeDuration is
                        ' read from "QAE.FadeAudioOnPlayerPlayDuration".
                        .PlayerFadeDuration = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "QAE.FadeAudioOnPlayerPlayDuration",
                            TimeSpan.FromSeconds(4))

                        .WriteAdvertReconciliation = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "QAE.WriteAdvertReconciliation",
                            True)
                    End With

                    'AutoTrim
                    With _AutoTrim
                        ' The AutoTrim group. Two stored flags each feed a pair of properties, as
                        ' the following assignments show.
                        .MaxTrimLastItemDuration = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "AutoTrim.MaxTrimLastItemDuration",
                            TimeSpan.FromSeconds(90))

                        .MaxTrimLastItemIsEnabled = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "AutoTrim.MaxTrimLastItemIsEnabled",
                            False)

                        .MaxTrimEachItemDuration = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "AutoTrim.MaxTrimEachItemDuration",
                            TimeSpan.FromSeconds(10))

                        .AudioNormalFadeDuration = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "AutoTrim.AudioNormalFadeDuration",
                            TimeSpan.FromSeconds(4))

                        ' Only one stored flag exists for forced fades. It is read into
                        ' ForceFadeLastItemBeforeAbTime and then copied to
                        ' ForceFadeLastItemBeforeHourEnd, so both start out equal.
                        .ForceFadeLastItemBeforeAbTime = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "AutoTrim.ForceFadeLastItem",
                            True)
                        .ForceFadeLastItemBeforeHourEnd = .ForceFadeLastItemBeforeAbTime

                        .AutoTrimRules = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "AutoTrim.AutoTrimRules",
                            AutoTrimRulesEnum.AutoAndForceFade)

                        .AllowFadeItemsPreVoiceLinks = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "AutoTrim.AllowFadeItemsPreVoiceLinks",
                            True)
                        ' Non-song pre-link fading has no key of its own in this table and
                        ' inherits the value just read for AllowFadeItemsPreVoiceLinks.
                        .AllowFadeNonSongItemsPreVoiceLinks = .AllowFadeItemsPreVoiceLinks

                        .AutoFillMode = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "AutoTrim.AutoFillMode",
                            AutoFillModeEnum.UseAssignmentGrid)
                    End With

                    'Split
                    With _Split
                        ' A True Split.IsEnabled maps to the NetworkSE split type. When it is
                        ' False or missing, SplitType is not assigned and keeps its current value
                        ' rather than being reset.
                        If DatabaseFn.ReadSettingFromDataTable(
                                       SettingsDatatable,
                                       "Split.IsEnabled",
                                       False) = True Then
                            .SplitType = SplitSettingsClass.SplitTypeEnum.NetworkSE
                        End If

                        .ComputerAddress = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "Split.ComputerAddress",
                            "localhost")

                        .ComputerPort = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "Split.ComputerPort",
                            6969)

                        .SendDumpOnGo = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "Split.SendDumpOnGo",
                            True)

                        .WaitUntilComplete = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "Split.WaitUntilComplete",
                            True)

                        .NumberHoursToQuery = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "Split.NumberHoursToQuery",
                            2)

                        ' The discrepancy threshold defaults to half a second when the row is
                        ' absent.
                        .FlagDiscrepancyDuration = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "Split.FlagDiscrepancyDuration",
                            TimeSpan.FromSeconds(0.5))
                    End With

                    'Library
                    With _Library
                        .ItemHistoryDisplayDays = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "Library.ItemHistoryDisplayDays",
                            28)
                    End With

                    'Log Editing
                    With _LogEditing
                        .NewItemsStopAtEnd = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "LogEditing.NewItemsStopAtEnd",
                            False)
                    End With

                    'Log Display
                    With _LogDisplay
                        .DisplayTimingFromLog = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "LogDisplay.DisplayTimingFromLog",
                            False)

                        .PreferMediaItemTitles = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "LogDisplay.PreferMediaItemTitles",
                            False)

                        .DisplayReferenceTimes = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "LogDisplay.DisplayReferenceTimes",
                            False)

                        .UseColorsFromMediaItems = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "LogDisplay.UseColorsFromMediaItems",
                            False)

                        .AdvertsSymbol = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "LogDisplay.AdvertsSymbol",
                            CurrencyEnum.None)
                    End With

                    'Read all myriad item types
                    For Each Item As MyriadItemTypeDetailsClass In _MyriadItemTypeDetails
                        ' Each item type already in _MyriadItemTypeDetails is filled by the legacy
                        ' reader, which uses the same keys as the typed reader but goes through
                        ' DatabaseFn. Types absent from the collection are not created here.
                        ReadMyriadItemTypeDetailsFromLegacyDatatable(SettingsDatatable, Item)
                    Next

                    'Scheduling
                    With _Scheduling
                        ' The Scheduling group: an on/off flag with a day count for log-entry
                        ' removal, plus separation and underrun thresholds as TimeSpans.
                        .RemoveLogEntriesIsEnabled = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "Scheduling.RemoveLogEntriesIsEnabled",
                            True)

                        .RemoveLogEntriesAfterDays = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "Scheduling.RemoveLogEntriesAfterDays",
                            90)

                        .ReportLogUnderrunningThreshold = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "Scheduling.ReportLogUnderrunningThreshold",
                            TimeSpan.FromMinutes(60))

                        .ItemSepWarningThreshold = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "Scheduling.ItemSepWarningThreshold",
                            TimeSpan.FromHours(2))

                        .ItemSepYestTomWarningThreshold = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "Scheduling.ItemSepYestTomWarningThreshold",
                            TimeSpan.FromHours(2))

                        .ArtistSepWarningThreshold = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "Scheduling.ArtistSepWarningThreshold",
                            TimeSpan.FromHours(1.5))
                    End With

                    'OCP
                    With _Ocp
                        ' The OCP group. Address and port default separately, so a table with only
                        ' one of them still yields a full pair.
                        .IsEnabled = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "OCP.IsEnabled",
                            False)

                        .ComputerAddress = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "OCP.ComputerAddress",
                            "localhost")

                        .ComputerPort = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "OCP.ComputerPort",
                            1)
                    End With

                    'Now Playing
                    With _NowPlaying
                        ' The Now Playing properties are stored under "OCP." keys, not under a Now
                        ' Playing prefix.
                        .SendNextItemsCount = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "OCP.SendNextItemsCount",
                            1)

                        .NumberHoursToCheck = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "OCP.NumberHoursToCheck",
                            2)

                        .AllowManualUpdate = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "OCP.AllowManualUpdate",
                            False)
                    End With

                    'Segue Editor
                    With _SegueEditor
                        ' The Segue Editor group. The kill-after day count is read even when
                        ' SetNewLinksToBeKilled is False.
                        .NormaliseNewLinks = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "SegueEditor.NormaliseNewLinks",
                            True)

                        .AutoDetectVoiceLinkExtro = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "SegueEditor.AutoDetectVoiceLinkExtro",
                            True)

                        .SetNewLinksToBeKilled = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "SegueEditor.SetNewLinksToBeKilled",
                            False)

                        .SetNewLinksToBeKilledAfterDays = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "SegueEditor.SetNewLinksToBeKilledAfterDays",
                            30)
                    End With

                    'Main Logs Location
                    ReadLogsLocationFromLegacyDatatable(SettingsDatatable, MainLogs)
                    ' The default path is applied only after reading, because
                    ' ReadLogsLocationFromLegacyDatatable replaces FilePaths with a fresh
                    ' collection. If the stored data yields no path, a relative default folder is
                    ' used.
                    If Not MainLogs.HasFilePath Then MainLogs.FirstFilePath = "Logs\Main"

                    ' Advert logs go through the same reader with their own SettingsPrefix, and
                    ' fall back to their own default folder when no path is found.
                    ReadLogsLocationFromLegacyDatatable(SettingsDatatable, AdvertLogs)
                    If Not AdvertLogs.HasFilePath Then AdvertLogs.FirstFilePath = "Logs\Adverts"

                    'PSI AutoHook
                    With _AutoHooks
                        ' Inside this nested With, a leading dot refers to _AutoHooks.Defaults.
                        ' After its End With, the Include flags below apply to _AutoHooks itself.
                        With .Defaults
                            .StartMediaId = DatabaseFn.ReadSettingFromDataTable(
                                SettingsDatatable,
                                "AutoHooks.StartMediaId",
                                0)

                            .SeparatorMediaId = DatabaseFn.ReadSettingFromDataTable(
                                SettingsDatatable,
                                "AutoHooks.SeparatorMediaId",
                                0)

                            .EndMediaId = DatabaseFn.ReadSettingFromDataTable(
                                SettingsDatatable,
                                "AutoHooks.EndMediaId",
                                0)

                            .AlternateMediaId = DatabaseFn.ReadSettingFromDataTable(
                                SettingsDatatable,
                                "AutoHooks.AlternateMediaId",
                                0)

                            .NumberItems = DatabaseFn.ReadSettingFromDataTable(
                                SettingsDatatable,
                                "AutoHooks.NumberItems",
                                3)

                            .NumberHours = DatabaseFn.ReadSettingFromDataTable(
                                SettingsDatatable,
                                "AutoHooks.NumberHours",
                                1)

                            .SelectionMode = DatabaseFn.ReadSettingFromDataTable(
                                SettingsDatatable,
                                "AutoHooks.SelectionMode",
                                AutoHookParams.SelectionModeEnum.Next)

                            .StopAtNextHook = DatabaseFn.ReadSettingFromDataTable(
                                SettingsDatatable,
                                "AutoHooks.StopAtNextHook",
                                True)
                        End With

                        ' These content-type flags apply to _AutoHooks as a whole, not to its
                        ' Defaults. Only songs are included by default.
                        .IncludeSongs = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "AutoHooks.IncludeSongs",
                            True)

                        .IncludeLinks = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "AutoHooks.IncludeLinks",
                            False)

                        .IncludeAdverts = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "AutoHooks.IncludeAdverts",
                            False)

                        .IncludeMediaItems = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "AutoHooks.IncludeMediaItems",
                            False)

                        .IncludeNews = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "AutoHooks.IncludeNews",
                            False)
                    End With

                    'Internet Services
                    With _InternetServices
                        ' Latitude and longitude are read as Decimal values, with fixed defaults
                        ' used when the rows are missing.
                        .LocationLatitude = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "InternetServices.LocationLatitude",
                            53.718212D)

                        .LocationLongitude = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "InternetServices.LocationLongitude",
                            -0.428109D)
                    End With

                    ' The traffic provider is read first. Each provider's settings are then stored
                    ' as JSON text and deserialised one at a time.
                    With _Traffic
                        .Provider = DatabaseFn.ReadSettingFromDataTable(
                            SettingsDatatable,
                            "Traffic.Provider",
                            TrafficProviderEnum.HighwaysEngland)

                        ' A missing row yields an empty string. If deserialisation throws or
                        ' returns Nothing, the existing settings object is kept. The empty Catch
                        ' confines a bad entry to this provider, so the other providers and the
                        ' overall load are unaffected.
                        Try
                            Dim s As TrafficSettings.InrixSettingsClass = Newtonsoft.Json.JsonConvert.DeserializeObject(Of TrafficSettings.InrixSettingsClass)(
                                DatabaseFn.ReadSettingFromDataTable(
                                    SettingsDatatable,
                                    "Traffic.InrixUkSettings",
                                    ""))

                            If s IsNot Nothing Then
                                .InrixUkSettings = s
                            End If
                        Catch ex As Exception

                        End Try

                        ' This block and each one that follows handle one provider in the same
                        ' way: replace the settings only with a non-Nothing result, and ignore any
                        ' error.
                        Try
                            Dim s As TrafficSettings.HighwaysEnglandSettingsClass = Newtonsoft.Json.JsonConvert.DeserializeObject(Of TrafficSettings.HighwaysEnglandSettingsClass)(
                                DatabaseFn.ReadSettingFromDataTable(
                                    SettingsDatatable,
                                    "Traffic.HighwaysEnglandSettings",
                                    ""))

                            If s IsNot Nothing Then
                                .HighwaysEnglandSettings = s
                            End If
                        Catch ex As Exception

                        End Try

                        Try
                            Dim s As TrafficSettings.TrafficScotlandSettingsClass = Newtonsoft.Json.JsonConvert.DeserializeObject(Of TrafficSettings.TrafficScotlandSettingsClass)(
                                DatabaseFn.ReadSettingFromDataTable(
                                    SettingsDatatable,
                                    "Traffic.TrafficScotlandSettings",
                                    ""))

                            If s IsNot Nothing Then
                                .TrafficScotlandSettings = s
                            End If
                        Catch ex As Exception

                        End Try

                        Try
                            Dim s As TrafficSettings.TrafficWalesSettingsClass = Newtonsoft.Json.JsonConvert.DeserializeObject(Of TrafficSettings.TrafficWalesSettingsClass)(
                                DatabaseFn.ReadSettingFromDataTable(
                                    SettingsDatatable,
                                    "Traffic.TrafficWalesSettings",
                                    ""))

                            If s IsNot Nothing Then
                                .TrafficWalesSettings = s
                            End If
                        Catch ex As Exception

                        End Try

                        Try
                            Dim s As TrafficSettings.TrafficGenericSettingsClass = Newtonsoft.Json.JsonConvert.DeserializeObject(Of TrafficSettings.TrafficGenericSettingsClass)(
                                DatabaseFn.ReadSettingFromDataTable(
                                    SettingsDatatable,
                                    "Traffic.TrafficGenericSettings",
                                    ""))

                            If s IsNot Nothing Then
                                .TrafficGenericSettings = s
                            End If
                        Catch ex As Exception

                        End Try
                    End With

                End Using
            End Using
            ' Reached only after every group has been read and both Using blocks have disposed
            ' their objects.
            Return True
        Catch Ex As SqlException
            ReportError("reading the legacy database settings from the connection (SqlException)", Ex, silentMode)
            Return False
        Catch ex As Exception
            ReportError("reading the legacy database settings from the connection (Exception)", ex, silentMode)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The legacy counterpart of ReadMyriadItemTypeDetailsFromDatatable. It uses the same keys,
    ''' defaults and fallbacks, but reads through DatabaseFn.ReadSettingFromDataTable. Null
    ''' arguments make it a no-op.
    ''' </summary>
    Private Sub ReadMyriadItemTypeDetailsFromLegacyDatatable(settingsDatatable As DataTable, myriadItemDetails As MyriadItemTypeDetailsClass)
        If settingsDatatable Is Nothing OrElse myriadItemDetails Is Nothing Then Exit Sub

        With myriadItemDetails
            Dim Prefix As String = "MyriadItemType." & [Enum].GetName(GetType(MyriadItemTypes), .ItemType)

            ' As in the typed reader, any parse or cast failure falls back to the default colour.
            Try : .BackColor = CType(ColorConverter.ConvertFromString(DatabaseFn.ReadSettingFromDataTable(settingsDatatable, Prefix & ".Color", .DefaultBackColor.ToString)), Color)
            Catch ex As Exception : .BackColor = .DefaultBackColor
            End Try

            Try : .TextColor = CType(ColorConverter.ConvertFromString(DatabaseFn.ReadSettingFromDataTable(settingsDatatable, Prefix & ".TextColor", .DefaultTextColor.ToString)), Color)
            Catch ex As Exception : .TextColor = .DefaultTextColor
            End Try

            ' The same song-only default as the other reader and the writer.
            If .IsAutoTrimCapable Then
                Dim DefaultValue As Boolean = (.ItemType = MyriadItemTypes.Song)
                .AutoTrimmable = DatabaseFn.ReadSettingFromDataTable(settingsDatatable, Prefix & ".AutoTrimmable", DefaultValue)
            End If

            If .CanSendToOcp Then
                .OcpSendIfCurrent = DatabaseFn.ReadSettingFromDataTable(settingsDatatable, Prefix & ".OcpSendIfCurrent", .OcpSendIfCurrentDefault)
                .OcpSendIfNext = DatabaseFn.ReadSettingFromDataTable(settingsDatatable, Prefix & ".OcpSendIfNext", .OcpSendIfNextDefault)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Reads one log location and handles two stored layouts. If NumberFilePaths is missing (read
    ''' as -1), a single FilePath key is used, and import is switched on only when that path is
    ''' non-empty. Otherwise IsImportEnabled is read from its own key, and paths come from FilePath1
    ''' to FilePathN with blank entries skipped. For example, NumberFilePaths = 3 with FilePath2
    ''' blank gives two paths. These calls pass "value" as the fourth argument, where the string
    ''' readers below pass "StringValue".
    ''' </summary>
    Private Sub ReadLogsLocationFromLegacyDatatable(settingsDatatable As DataTable, logsLocation As LogFilesLocation)
        If settingsDatatable Is Nothing OrElse logsLocation Is Nothing Then Exit Sub

        With logsLocation
            Dim NewPaths As New ObservableCollection(Of String)
            ' -1 is the marker for a row that is absent. A stored 0 takes the numbered branch,
            ' where the loop does not run and FilePaths ends up empty.
            Dim NumberFilePaths As Integer = DatabaseFn.ReadSettingFromDataTable(settingsDatatable, .SettingsPrefix & ".NumberFilePaths", -1)

            If NumberFilePaths = -1 Then
                Dim NewFilePath As String = DatabaseFn.ReadSettingFromDataTable(settingsDatatable, .SettingsPrefix & ".FilePath", "", "value")
                ' In VB, a string compares greater than "" when it is non-empty, and Nothing
                ' compares as "", so only non-empty paths are added. A whitespace-only path passes
                ' this test, unlike the IsNullOrWhiteSpace check in the numbered branch.
                If NewFilePath > "" Then
                    NewPaths.Add(NewFilePath)
                    ' In the single-path layout, IsImportEnabled is never read from the table. It
                    ' is set to True only when a path exists, and otherwise left as it was.
                    .IsImportEnabled = True
                End If
            Else
                .IsImportEnabled = DatabaseFn.ReadSettingFromDataTable(settingsDatatable, .SettingsPrefix & ".IsImportEnabled", False, "value")
                For SettingsId As Integer = 1 To NumberFilePaths
                    Dim NewFilePath As String = ""
                    NewFilePath = DatabaseFn.ReadSettingFromDataTable(settingsDatatable, .SettingsPrefix & ".FilePath" & SettingsId, "", "value")
                    If Not String.IsNullOrWhiteSpace(NewFilePath) Then NewPaths.Add(NewFilePath)
                Next
            End If
            ' The whole collection is replaced, so paths held before the call are discarded even
            ' when no new path was found.
            .FilePaths = NewPaths


            ' The remaining filename settings are read in both layouts, each with its own default
            ' format, prefix and suffix.
            .FilenameFormat = DatabaseFn.ReadSettingFromDataTable(settingsDatatable, .SettingsPrefix & ".FilenameFormat", "yyMMdd", "value")
            .UseUTCForFilenames = DatabaseFn.ReadSettingFromDataTable(settingsDatatable, .SettingsPrefix & ".UseUTCForFilenames", False, "value")

            .Prefix = DatabaseFn.ReadSettingFromDataTable(settingsDatatable, .SettingsPrefix & ".Prefix", "", "value")

            .Suffix = DatabaseFn.ReadSettingFromDataTable(settingsDatatable, .SettingsPrefix & ".Suffix", ".log", "value")

            ' RelatedSuffix is read only for locations with RelatedSuffixEnabled; other locations
            ' keep their current value.
            If .RelatedSuffixEnabled Then
                .RelatedSuffix = DatabaseFn.ReadSettingFromDataTable(settingsDatatable, .SettingsPrefix & ".RelatedSuffix", ".rec", "value")
            End If
        End With
    End Sub

    ''' <summary>
    ''' Marked Obsolete with error = True, so any call to it fails to compile. Callers must use the
    ''' typed readers below.
    ''' </summary>
    <Obsolete("Use corresponding ReadStringSettingFromDatatable or ReadNumericSettingFromDatatable Functions", True)>
    Public Function ReadSettingFromDataTable(Of T As Structure)(dataTable As DataTable, itemName As String, defaultValue As T) As T
        Return Nothing
    End Function

    ''' <summary>
    ''' Booleans are stored as numbers, and the default is passed through CType to Integer, which
    ''' gives -1 for True and 0 for False in VB. On read, any nonzero value is True: a stored 1 or
    ''' -1 gives True, and 0 gives False.
    ''' </summary>
    Public Function ReadBooleanSettingFromDataTable(dataTable As DataTable, itemName As String, defaultValue As Boolean) As Boolean
        Return (ReadNumericSettingFromDataTable(dataTable, itemName, CType(defaultValue, Integer)) <> 0)
    End Function

    ''' <summary>
    ''' Time spans are stored as total seconds. A default of 4 seconds is passed as 4.0, and a
    ''' stored 90 comes back as 00:01:30.
    ''' </summary>
    Public Function ReadTimeSpanSettingFromDataTable(dataTable As DataTable, itemName As String, defaultValue As TimeSpan) As TimeSpan
        Return TimeSpan.FromSeconds(ReadNumericSettingFromDataTable(dataTable, itemName, defaultValue.TotalSeconds))
    End Function

    ''' <summary>
    ''' Finds the row whose Item column equals itemName using DataTable.Select, and returns its
    ''' NumericValue as Double. Single quotes in the name are doubled so the name stays a valid
    ''' literal in the filter expression. If several rows match, only the first is used. A null
    ''' table, a blank name, no matching row, or any exception (such as a missing Item column)
    ''' returns defaultValue.
    ''' </summary>
    Public Function ReadNumericSettingFromDataTable(dataTable As DataTable, itemName As String, defaultValue As Double) As Double
        If dataTable Is Nothing Then Return defaultValue
        If String.IsNullOrWhiteSpace(itemName) Then Return defaultValue

        Try
            Dim Rows As DataRow() = dataTable.Select(String.Format("[Item]='{0}'", itemName.Replace("'", "''")))

            If Rows Is Nothing OrElse Rows.Count = 0 Then
                Return defaultValue
            Else
                ' NumericValue is taken through DatabaseFn.SafeItem with defaultValue, then
                ' converted with CDbl. A conversion failure is caught below and also returns the
                ' default.
                Return CDbl(DatabaseFn.SafeItem(Rows(0), "NumericValue", defaultValue))
            End If
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function

    ''' <summary>
    ''' Reads text from the StringValue column through DatabaseFn, with the caller's default.
    ''' </summary>
    Public Function ReadStringSettingFromDataTable(dataTable As DataTable, itemName As String, defaultValue As String) As String
        Return DatabaseFn.ReadSettingFromDataTable(dataTable, itemName, defaultValue, "StringValue")
    End Function

    ''' <summary>
    ''' The overload for structure types, such as enums, also reads from the StringValue column, so
    ''' such values are kept as text.
    ''' </summary>
    Public Function ReadStringSettingFromDataTable(Of T As Structure)(dataTable As DataTable, itemName As String, defaultValue As T) As T
        Return DatabaseFn.ReadSettingFromDataTable(dataTable, itemName, defaultValue, "StringValue")
    End Function

    ''' <summary>
    ''' Marked Obsolete with error = True, so it cannot be called. Writes must go through the typed
    ''' writers.
    ''' </summary>
    <Obsolete("Use corresponding WriteStringSetting or WriteNumericSetting Functions", True)>
    Private Function WriteSettingToDatabase(Of T As Structure)(connection As SqlConnection, itemName As String, itemValue As T, defaultValue As T, Optional silentMode As Boolean = False) As Boolean
        Return Nothing
    End Function

    ''' <summary>
    ''' Stores an enum, or any other type, as its ToString text through the string writer, with the
    ''' default converted the same way. A value written here is read back by the generic
    ''' ReadStringSettingFromDataTable overload.
    ''' </summary>
    Friend Function WriteEnumSettingToDatabase(Of t)(cn As SqlConnection, itemName As String, itemValue As t, defaultValue As t, silentMode As Boolean) As Boolean
        Return WriteStringSettingToDatabase(cn, itemName, itemValue.ToString, defaultValue.ToString, silentMode)
    End Function

#End Region

End Class
