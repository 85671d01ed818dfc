Imports System.Globalization
Imports System.Data.SqlClient
Imports System.IO
Imports GaldeLio.Common5
Imports GaldeLio.Multimedia5
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' The settings of a whole database, kept in its SettingsV5 table (Item, Value): any value by its
''' key through the indexer, and the groups the program reads (Media, PlayerVolumes, Scheduling,
''' InternetServices, Twitter, Security, Commands, SmartInfo). Keys and defaults are the ones
''' DbCoreShared.WriteDatabaseSettingsAsync writes.
''' </summary>
Public Class DatabaseSettings

    ''' <summary>The largest media id any database may use.</summary>
    Public Const MaximumPossibleMediaId As Integer = Integer.MaxValue

    Private ReadOnly _MyriadDatabase As MyriadDatabase
    Private ReadOnly _Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' The groups start with the defaults written here, and those stay in place when the
    ''' constructor's read fails. Writing a value through the indexer updates only _Values, not
    ''' these typed groups, until LoadSettings runs again.
    ''' </summary>
    Public Property Media As New MediaSettings
    Public Property PlayerVolumes As New PlayerVolumesSettings
    Public Property Scheduling As New SchedulingSettings
    Public Property InternetServices As New InternetServicesSettings
    Public Property Twitter As New TwitterSettings
    Public Property Security As New SecuritySettings
    Public Property Commands As New CommandsSettings
    Public Property SmartInfo As New SmartInfoSettings

    ''' <summary>Reads the settings of the database (when it can be reached).</summary>
    Public Sub New(database As MyriadDatabase)
        _MyriadDatabase = database
        ' Any failure to connect or read is reported, not thrown, so the object is still built.
        ' Values the read did not reach keep their starting state: an empty _Values and group
        ' defaults.
        Try
            Using connection = database.GetNewDbConnection()
                LoadSettings(connection)
            End Using
        Catch ex As Exception
            ___BRDebug.ReportError("reading the database settings", ex, True)
        End Try
    End Sub

    ''' <summary>The digits a media id may have.</summary>
    Public ReadOnly Property MaximumMediaReferenceLength As Integer
        Get
            ' This is the digit count of MaxMediaId. For example, the default 99999 gives 5, and
            ' Integer.MaxValue would give 10.
            Return Media.MaxMediaId.ToString.Length
        End Get
    End Property

    ''' <summary>
    ''' The stored text of a setting, or defaultValue when it is not stored. Setting it stores the
    ''' value in the database (a value equal to defaultValue included).
    ''' </summary>
    Default Public Property Setting(key As String, defaultValue As String) As String
        Get
            ' Only a missing key falls back to defaultValue. A stored empty string is returned as
            ' it is, and LoadSettings stores a NULL Value as an empty string.
            Dim value As String = Nothing
            SyncLock _Values
                If _Values.TryGetValue(key, value) Then Return value
            End SyncLock
            Return defaultValue
        End Get
        Set(value As String)
            ' The database is written before the cache, so an exception from the write leaves
            ' _Values unchanged. Each write opens and disposes its own connection.
            Using connection = _MyriadDatabase.GetNewDbConnection()
                DatabaseFn.WriteSettingToDatabase(connection, key, value, defaultValue)
            End Using
            SyncLock _Values
                ' A Nothing value is cached as defaultValue. A later read then returns
                ' defaultValue, the same as it would for a key that was never stored.
                _Values(key) = If(value, defaultValue)
            End SyncLock
        End Set
    End Property

    ''' <summary>When the clean-up of the media recycle folders last started (UTC); Nothing when never.</summary>
    Public ReadOnly Property LastMediaRecycleCleanupStartedUtc As Date
        Get
            ' When the key is missing or its text will not parse, this is Nothing, which for a
            ' Date is its default of year 1. Callers can test for that to mean "never".
            Return ReadUtcSetting("Housekeeping.LastMediaRecycleCleanupStartedUtc")
        End Get
    End Property

    ''' <summary>Stores now as the start of the clean-up of the media recycle folders.</summary>
    Public Sub SetLastMediaRecycleCleanupStartedDate()
        ' The "o" round-trip format with the invariant culture writes a UTC date with a trailing
        ' Z. ReadUtcSetting parses that back to the same instant.
        Me("Housekeeping.LastMediaRecycleCleanupStartedUtc", "") = Date.UtcNow.ToString("o", CultureInfo.InvariantCulture)
    End Sub

    ''' <summary>When the deletion of expired media last started (UTC); Nothing when never.</summary>
    Public ReadOnly Property LastDeleteExpiredMediaStartedUtc As Date
        Get
            ' This follows the same rule as LastMediaRecycleCleanupStartedUtc. A key that is
            ' absent or cannot be parsed gives the default Date.
            Return ReadUtcSetting("Housekeeping.LastDeleteExpiredMediaStartedUtc")
        End Get
    End Property

    ''' <summary>Stores now as the start of the deletion of expired media.</summary>
    Public Sub SetLastDeleteExpiredMediaStartedDate()
        ' This is written in the same round-trip UTC text as
        ' SetLastMediaRecycleCleanupStartedDate, so ReadUtcSetting can read both the same way.
        Me("Housekeeping.LastDeleteExpiredMediaStartedUtc", "") = Date.UtcNow.ToString("o", CultureInfo.InvariantCulture)
    End Sub

    Private Function ReadUtcSetting(key As String) As Date
        Dim value As Date
        ' AssumeUniversal treats text without an offset as UTC, and AdjustToUniversal converts
        ' text that has an offset into UTC. Either way the result is a UTC date. A missing key
        ' reads as "", which fails to parse.
        If Date.TryParse(Me(key, ""), CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, value) Then Return value
        ' Nothing here is the default Date, which the two Housekeeping properties pass on to mean
        ' "never started".
        Return Nothing
    End Function

    ''' <summary>Reads every setting again, and the groups from them.</summary>
    Public Sub LoadSettings(connection As SqlConnection)
        ' The whole SettingsV5 table is read once into memory. Both the raw _Values cache and
        ' every group below are filled from this one snapshot, not from further queries.
        Dim table As New DataTable
        Using command As New SqlCommand("SELECT [Item],[Value] FROM [SettingsV5]", connection)
            Using adapter As New SqlDataAdapter(command)
                adapter.Fill(table)
            End Using
        End Using
        ' _Values is cleared and refilled under one lock. An indexer read, which takes the same
        ' lock, sees either the whole old set or the whole new set. Keys that are no longer in the
        ' table disappear.
        SyncLock _Values
            _Values.Clear()
            For Each row As DataRow In table.Rows
                ' If two rows share an Item, the later row overwrites the earlier one, because
                ' assigning through the dictionary indexer never throws on duplicates.
                _Values(CStr(row("Item"))) = If(row.IsNull("Value"), "", CStr(row("Value")))
            Next
        End SyncLock

        ' The groups are parsed from the same DataTable after the lock is released. Each call
        ' passes the default that matches the group's own property initializer.
        Media.Load(table)
        With PlayerVolumes
            .GeneralVolume = DatabaseFn.ReadSettingFromDataTable(table, "PlayerVolumes.General", 100)
            .DuckedVolume = DatabaseFn.ReadSettingFromDataTable(table, "PlayerVolumes.Ducked", 75)
            .FadeFirePercent = DatabaseFn.ReadSettingFromDataTable(table, "PlayerVolumes.FadeFirePercent", 65)
        End With
        ' AutoSchedule.ScheduleHoursIntoLogAsync reads this flag to choose between the enhanced
        ' and basic scheduling paths.
        Scheduling.EnhancedMode = DatabaseFn.ReadSettingFromDataTable(table, "Scheduling.EnhancedMode", False)
        Security.LogRemoveLogItemInUserHistory = DatabaseFn.ReadSettingFromDataTable(table, "Security.LogRemoveLogItemInUserHistory", False)
        Commands.ExternalCommandsEnabled = DatabaseFn.ReadSettingFromDataTable(table, "Commands.ExternalCommandsEnabled", False)
        ' Only the UrlsEnum members already in the dictionary are looked up. Each key is
        ' "InternetServices.Urls." followed by the member name, for example
        ' "InternetServices.Urls.WikipediaLookup". Url is replaced while DefaultUrl keeps its
        ' built-in value, which is also the fallback passed in.
        For Each url In InternetServices.Urls
            url.Value.Url = DatabaseFn.ReadSettingFromDataTable(table, "InternetServices.Urls." & url.Key.ToString, url.Value.DefaultUrl)
        Next
        With Twitter
            ' Both values fall back to empty strings, matching the property initializers in
            ' TwitterSettings.
            .AuthorizationToken = DatabaseFn.ReadSettingFromDataTable(table, "Twitter.AuthorizationToken", "")
            .AuthorizationSecret = DatabaseFn.ReadSettingFromDataTable(table, "Twitter.AuthorizationSecret", "")
        End With
        With SmartInfo
            ' The fallbacks here, True, True and 0.7, match the initializers in SmartInfoSettings,
            ' so a missing row leaves the same values as a fresh object.
            .AutoDownloadImages = DatabaseFn.ReadSettingFromDataTable(table, "SmartInfo.AutoDownloadImages", True)
            .AutoUpdateDatabase = DatabaseFn.ReadSettingFromDataTable(table, "SmartInfo.AutoUpdateDatabase", True)
            .SearchMinimumCertainty = DatabaseFn.ReadSettingFromDataTable(table, "SmartInfo.SearchMinimumCertainty", 0.7)
        End With
    End Sub

#Region "Groups"

    ''' <summary>An address the program fetches, with the one it starts from.</summary>
    Public Class UrlSetting
        ''' <summary>
        ''' Url starts equal to DefaultUrl, so an entry that is never loaded still yields its
        ''' built-in address. DefaultUrl is read-only and is set only here.
        ''' </summary>
        Public Sub New(defaultUrl As String)
            Me.DefaultUrl = defaultUrl
            Url = defaultUrl
        End Sub

        Public Property Url As String
        Public ReadOnly Property DefaultUrl As String
    End Class

    Public Class MediaSettings
        ''' <summary>The export file name, before the file's extension, as GetExportFiletitle fills it.</summary>
        Public Const DEF_EXPORTFILENAMEFORMAT As String = "{MediaId} - {Title}"

        ''' <summary>
        ''' The initial value matches the 99999 fallback that Load passes for the
        ''' "Media.LastMediaId" key.
        ''' </summary>
        Public Property MaxMediaId As Integer = 99999
        Public Property EnablePerStationAttributes As Boolean
        Public Property ExternalReferencesMustBeUnique As Boolean
        Public Property ImportSetExtRefToFileTitle As Boolean
        Public Property NewItemsAutoSetExtRef As Boolean
        Public Property NewVoiceLinksPromptForExtRef As Boolean
        Public Property ImportSplitFilenameTitleFirst As Boolean = True
        Public Property AutoExtroThresholdPercent As Integer = 20
        Public Property AutoExtroRecordings As Boolean = True
        Public Property AlwaysAutoExtroOnImport As Boolean = True
        Public Property CDDBEnabled As Boolean = True
        Public Property CDDBServer As String = "freedb.freedb.org"
        Public Property CDDBEmailAddress As String = "cddbsearch@radioplayout.example"
        Public Property CDRipAutoTop As Boolean = True
        ''' <summary>The captions of the custom copyright fields, 1 to 5.</summary>
        Public Property CopyrightCustomCaptions As String() = {"", "", "", "", ""}
        Public Property ExportFilenameDefaultFormat As String = DEF_EXPORTFILENAMEFORMAT
        Public Property ExportCueSheetInformation As Boolean = True
        Public Property UseExportTransportFileFormat As Boolean
        Public Property ExportTransportFileAudioFormat As New AudioFormat
        Public Property ImageSearchDisplayWarning As Boolean = True
        Public Property ImportAudioAutoTop As Boolean = True
        Public Property SetNewItemsToAllowedToSchedule As Boolean = True
        Public Property PeakFilesEnabled As Boolean = True
        Public Property PeakFilesCreateOnImport As Boolean = True
        Public Property PeakFilesCreateWhileRecording As Boolean = True
        Public Property WriteMetadateOnMassChange As Boolean = True
        Public Property SmallImageThumbnailSize As New Size(64, 64)
        Public Property MediumImageThumbnailSize As New Size(256, 256)
        Public Property SmoothEditAllowTimeStretch As Boolean
        Public Property DefaultImageFileExtension As String = "jpg"
        Public Property RecycleDeletedMedia As Boolean = True
        Public Property UseDeleteRecycledItemsAfterDays As Boolean = True
        Public Property DeleteRecycledItemsAfterDays As Integer = 30
        Public Property AutomaticallyDeleteExpiredMedia As Boolean
        Public Property NewAudioFormat As New AudioFormat
        Public Property PreviewAudioFormat As New AudioFormat
        Public Property RemoteHighQualityAudioFormat As New AudioFormat
        Public Property PreviewIntroLeadOut As TimeSpan = TimeSpan.FromSeconds(20)
        Public Property PreviewExtroLeadIn As TimeSpan = TimeSpan.FromSeconds(20)
        ''' <summary>The media search addresses stored under Media.SearchUrls.*, by name.</summary>
        Public Property SearchUrls As New Dictionary(Of String, UrlSetting)

        Friend Sub Load(table As DataTable)
            ' The Double result is converted with CInt. That conversion rounds to the nearest
            ' whole number, with ties going to even, and throws an OverflowException outside the
            ' Integer range. The exception escapes LoadSettings and is reported by the
            ' constructor.
            MaxMediaId = CInt(DatabaseFn.ReadSettingFromDataTable(table, "Media.LastMediaId", 99999.0))
            EnablePerStationAttributes = DatabaseFn.ReadSettingFromDataTable(table, "Media.EnablePerStationAttributes", False)
            ExternalReferencesMustBeUnique = DatabaseFn.ReadSettingFromDataTable(table, "Media.ExternalReferencesMustBeUnique", False)
            ImportSetExtRefToFileTitle = DatabaseFn.ReadSettingFromDataTable(table, "Media.ImportSetExtRefToFileTitle", False)
            NewItemsAutoSetExtRef = DatabaseFn.ReadSettingFromDataTable(table, "Media.NewItemsAutoSetExtRef", False)
            NewVoiceLinksPromptForExtRef = DatabaseFn.ReadSettingFromDataTable(table, "Media.NewVoiceLinksPromptForExtRef", False)
            ImportSplitFilenameTitleFirst = DatabaseFn.ReadSettingFromDataTable(table, "Media.ImportSplitFilenameTitleFirst", True)
            ' The setting is read as a Double and converted with CInt, the same way as MaxMediaId,
            ' with 20 as the fallback.
            AutoExtroThresholdPercent = CInt(DatabaseFn.ReadSettingFromDataTable(table, "Media.AutoExtroThresholdPercent", 20.0))
            AutoExtroRecordings = DatabaseFn.ReadSettingFromDataTable(table, "Media.AutoExtroRecordings", True)
            AlwaysAutoExtroOnImport = DatabaseFn.ReadSettingFromDataTable(table, "Media.AlwaysAutoExtroOnImport", True)
            CDDBEnabled = DatabaseFn.ReadSettingFromDataTable(table, "Media.CDDBEnabled", True)
            CDDBServer = DatabaseFn.ReadSettingFromDataTable(table, "Media.CDDBServer", "freedb.freedb.org")
            CDDBEmailAddress = DatabaseFn.ReadSettingFromDataTable(table, "Media.CDDBEmailAddress", "cddbsearch@radioplayout.example")
            CDRipAutoTop = DatabaseFn.ReadSettingFromDataTable(table, "Media.CDRipAutoTop", True)
            For index As Integer = 1 To CopyrightCustomCaptions.Length
                CopyrightCustomCaptions(index - 1) = DatabaseFn.ReadSettingFromDataTable(table, "Media.CopyrightCustomCaptions." & index.ToInvariantString, "")
            Next
            ExportFilenameDefaultFormat = DatabaseFn.ReadSettingFromDataTable(table, "Media.ExportFilenameDefaultFormat", DEF_EXPORTFILENAMEFORMAT)
            ExportCueSheetInformation = DatabaseFn.ReadSettingFromDataTable(table, "Media.ExportCueSheetInformation", True)
            UseExportTransportFileFormat = DatabaseFn.ReadSettingFromDataTable(table, "Media.UseExportTransportFileFormat", False)
            ' Each audio format is rebuilt as a new object from its stored legacy text, so a
            ' missing key gives a freshly constructed AudioFormat.
            ExportTransportFileAudioFormat = ReadAudioFormat(table, "Media.ExportTransportFileAudioFormat")
            ImageSearchDisplayWarning = DatabaseFn.ReadSettingFromDataTable(table, "Media.ImageSearchDisplayWarning", True)
            ImportAudioAutoTop = DatabaseFn.ReadSettingFromDataTable(table, "Media.ImportAudioAutoTop", True)
            SetNewItemsToAllowedToSchedule = DatabaseFn.ReadSettingFromDataTable(table, "Media.SetNewItemsToAllowedToSchedule", True)
            PeakFilesEnabled = DatabaseFn.ReadSettingFromDataTable(table, "Media.PeakFilesEnabled", True)
            PeakFilesCreateOnImport = DatabaseFn.ReadSettingFromDataTable(table, "Media.PeakFilesCreateOnImport", True)
            PeakFilesCreateWhileRecording = DatabaseFn.ReadSettingFromDataTable(table, "Media.PeakFilesCreateWhileRecording", True)
            WriteMetadateOnMassChange = DatabaseFn.ReadSettingFromDataTable(table, "Media.WriteMetadateOnMassChange", True)
            SmallImageThumbnailSize = ReadSize(table, "Media.SmallImageThumbnailSize", New Size(64, 64))
            MediumImageThumbnailSize = ReadSize(table, "Media.MediumImageThumbnailSize", New Size(256, 256))
            SmoothEditAllowTimeStretch = DatabaseFn.ReadSettingFromDataTable(table, "Media.SmoothEditAllowTimeStretch", False)
            DefaultImageFileExtension = DatabaseFn.ReadSettingFromDataTable(table, "Media.DefaultImageFileExtension", "jpg")
            RecycleDeletedMedia = DatabaseFn.ReadSettingFromDataTable(table, "Media.RecycleDeletedMedia", True)
            UseDeleteRecycledItemsAfterDays = DatabaseFn.ReadSettingFromDataTable(table, "Media.UseDeleteRecycledItemsAfterDays", True)
            DeleteRecycledItemsAfterDays = DatabaseFn.ReadSettingFromDataTable(table, "Media.DeleteRecycledItemsAfterDays", 30)
            AutomaticallyDeleteExpiredMedia = DatabaseFn.ReadSettingFromDataTable(table, "Media.AutomaticallyDeleteExpiredMedia", False)
            NewAudioFormat = ReadAudioFormat(table, "Media.NewAudioFormat")
            PreviewAudioFormat = ReadAudioFormat(table, "Media.PreviewAudioFormat")
            RemoteHighQualityAudioFormat = ReadAudioFormat(table, "Media.RemoteHighQualityAudioFormat")
            PreviewIntroLeadOut = DatabaseFn.ReadSettingFromDataTable(table, "Media.PreviewIntroLeadOut", TimeSpan.FromSeconds(20))
            PreviewExtroLeadIn = DatabaseFn.ReadSettingFromDataTable(table, "Media.PreviewExtroLeadIn", TimeSpan.FromSeconds(20))
            ' The dictionary is cleared first so that entries deleted from the table do not linger
            ' after a reload.
            SearchUrls.Clear()
            ' The trailing * matches any Item that begins with "Media.SearchUrls.". The name is
            ' the rest of the key; for example, "Media.SearchUrls.Lyrics" gives "Lyrics".
            ' SearchUrls uses the default case-sensitive comparer, unlike _Values.
            For Each row As DataRow In table.Select("[Item] LIKE 'Media.SearchUrls.*'")
                Dim name As String = CStr(row("Item")).Substring("Media.SearchUrls.".Length)
                ' These entries have an empty DefaultUrl, so they have no built-in address. A NULL
                ' Value gives an empty Url.
                SearchUrls(name) = New UrlSetting("") With {.Url = If(row.IsNull("Value"), "", CStr(row("Value")))}
            Next
        End Sub

        Private Shared Function ReadAudioFormat(table As DataTable, key As String) As AudioFormat
            Dim stored As String = DatabaseFn.ReadSettingFromDataTable(table, key, "")
            Dim format As New AudioFormat
            ' The test stored > "" is true for any non-empty string. An empty or missing value
            ' leaves the format exactly as it was constructed.
            If stored > "" Then format.LegacySerialisation = stored
            Return format
        End Function

        Private Shared Function ReadSize(table As DataTable, key As String, defaultSize As Size) As Size
            Try
                ' The default is turned into invariant text so that a missing key parses back into
                ' the same Size. Text that fails with a FormatException yields defaultSize. Any
                ' other exception propagates to LoadSettings.
                Return Size.Parse(DatabaseFn.ReadSettingFromDataTable(table, key, defaultSize.ToString(Globalization.CultureInfo.InvariantCulture)))
            Catch ex As FormatException
                Return defaultSize
            End Try
        End Function

        ''' <summary>The audio format media is sent in for a transfer format.</summary>
        Public Function GetAudioFormat(transferFormat As MediaTransferFormatEnum) As AudioFormat
            ' FullQuality, and any value not listed, falls to Case Else and returns
            ' NewAudioFormat.
            Select Case transferFormat
                Case MediaTransferFormatEnum.HighQuality
                    Return RemoteHighQualityAudioFormat
                Case MediaTransferFormatEnum.Preview
                    Return PreviewAudioFormat
                Case Else
                    Return NewAudioFormat
            End Select
        End Function

        ''' <summary>
        ''' A file title for an exported item: format (ExportFilenameDefaultFormat when empty) with
        ''' {MediaId}, {Title} and {Artist} filled in, and characters a file name cannot hold
        ''' removed.
        ''' </summary>
        Public Function GetExportFiletitle(mediaItem As MediaItem, Optional format As String = "") As String
            If mediaItem Is Nothing Then Return ""
            ' An empty or whitespace format uses ExportFilenameDefaultFormat. If that property has
            ' been set to Nothing, the constant is used instead.
            If String.IsNullOrWhiteSpace(format) Then format = If(ExportFilenameDefaultFormat, DEF_EXPORTFILENAMEFORMAT)
            ' String.Replace is ordinal and case-sensitive, so "{title}" is not filled. Unknown
            ' placeholders stay in the text, and their braces survive the invalid-character
            ' filter.
            Dim title As String = format.Replace("{MediaId}", mediaItem.MediaId.ToString).
                                         Replace("{Title}", If(mediaItem.ItemTitle, "")).
                                         Replace("{Artist}", If(mediaItem.ArtistNames, ""))
            ' For example, the default format with MediaId 12 and Title "A/B" gives "12 - A/B",
            ' which becomes "12 - AB". An empty title gives "12 - ", and the trim of spaces and
            ' hyphens turns that into "12".
            Return String.Concat(title.Where(Function(c) Not Path.GetInvalidFileNameChars.Contains(c))).Trim(" "c, "-"c)
        End Function
    End Class

    ''' <summary>Player volumes in percent: normal, ducked, and the level at which a fading item lets the next start.</summary>
    Public Class PlayerVolumesSettings
        ''' <summary>
        ''' These are percentages. The defaults match the fallbacks that LoadSettings passes for the
        ''' PlayerVolumes keys.
        ''' </summary>
        Public Property GeneralVolume As Integer = 100
        Public Property DuckedVolume As Integer = 75
        Public Property FadeFirePercent As Integer = 65

        ''' <summary>
        ''' How long after a fade starts it reaches fadeFirePercent, for a fade from generalVolume
        ''' to silence over fadeDuration.
        ''' </summary>
        Public Function GetFadePreOffset(fadeDuration As TimeSpan, generalVolume As Double, fadeFirePercent As Double) As TimeSpan
            ' This guard avoids dividing by zero; a zero or negative volume gives no offset.
            If generalVolume <= 0 Then Return TimeSpan.Zero
            ' The fade is taken as linear from generalVolume down to zero, and the result is the
            ' share of the duration spent falling to fadeFirePercent. For example, a 10 s fade
            ' with 100 and 65 gives 10 × 35 / 100 = 3.5 s. When fadeFirePercent is at or above
            ' generalVolume, Math.Max makes the offset zero.
            Return TimeSpan.FromTicks(CLng(fadeDuration.Ticks * Math.Max(0, generalVolume - fadeFirePercent) / generalVolume))
        End Function

        Public Function GetFadePreOffset(fadeDuration As TimeSpan) As TimeSpan
            ' This overload uses the stored GeneralVolume and FadeFirePercent, which are Integers
            ' widened to Double.
            Return GetFadePreOffset(fadeDuration, GeneralVolume, FadeFirePercent)
        End Function

        ''' <summary>The rest of a fade once it has reached FadeFirePercent.</summary>
        Public Function GetFadePostDuration(fadeDuration As TimeSpan) As TimeSpan
            ' With the 3.5 s example above, a 10 s fade leaves 6.5 s after it reaches
            ' FadeFirePercent.
            Return fadeDuration - GetFadePreOffset(fadeDuration)
        End Function
    End Class

    Public Class SchedulingSettings
        ''' <summary>Enhanced scheduling keeps category decks for every station.</summary>
        Public Property EnhancedMode As Boolean
    End Class

    Public Class InternetServicesSettings
        ''' <summary>
        ''' The member names form part of the setting keys read in LoadSettings, so renaming a
        ''' member changes which stored key is read.
        ''' </summary>
        Public Enum UrlsEnum
            WikipediaLookup
            IntroBioUrl
            DefaultBioUrl
        End Enum

        ''' <summary>The Wikipedia addresses: search suggestions, and an article's introduction or whole text as XML.</summary>
        Public Property Urls As New Dictionary(Of UrlsEnum, UrlSetting) From {
            {UrlsEnum.WikipediaLookup, New UrlSetting("https://en.wikipedia.org/w/api.php?action=opensearch&format=xml&search=")},
            {UrlsEnum.IntroBioUrl, New UrlSetting("https://en.wikipedia.org/w/api.php?action=query&prop=extracts&exintro&redirects=1&format=xml&titles=")},
            {UrlsEnum.DefaultBioUrl, New UrlSetting("https://en.wikipedia.org/w/api.php?action=query&prop=extracts&redirects=1&format=xml&titles=")}}
    End Class

    Public Class TwitterSettings
        Public Property AuthorizationToken As String = ""
        Public Property AuthorizationSecret As String = ""
    End Class

    Public Class SecuritySettings
        ''' <summary>
        ''' This is loaded from "Security.LogRemoveLogItemInUserHistory" and is False when that row
        ''' is missing.
        ''' </summary>
        Public Property LogRemoveLogItemInUserHistory As Boolean
    End Class

    Public Class CommandsSettings
        ''' <summary>
        ''' This is loaded from "Commands.ExternalCommandsEnabled" and is False when that row is
        ''' missing.
        ''' </summary>
        Public Property ExternalCommandsEnabled As Boolean
    End Class

    Public Class SmartInfoSettings
        Public Property AutoDownloadImages As Boolean = True
        Public Property AutoUpdateDatabase As Boolean = True
        Public Property SearchMinimumCertainty As Double = 0.7
    End Class

#End Region

End Class

''' <summary>The quality media is sent in to another location.</summary>
Public Enum MediaTransferFormatEnum
    ''' <summary>
    ''' GetAudioFormat has no case for FullQuality, so this value reaches its Case Else and gets
    ''' NewAudioFormat.
    ''' </summary>
    FullQuality
    HighQuality
    Preview
End Enum
