Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.IO
Imports System.Runtime.Serialization

''' <summary>
''' The station setting groups and choices that ReadSettings, WriteSettingsAsync and the playout
''' engine use. Defaults match the ones ReadSettings applies when nothing is stored.
''' </summary>
Partial Public Class StationSettings

#Region "Choices"

    ''' <summary>Where a sweeper sits against the item it plays over.</summary>
    Public Enum SweeperPositionEnum
        IntroStart
        IntroEnd
        VoiceEnd
        Dry
        Top
        Middle
        Bottom
        PlayFirstSweeper
        SelectRandom
        TailSweeper
        LeadInSweeper
    End Enum

    ''' <summary>Which items auto-trim may fade or shorten.</summary>
    Public Enum AutoTrimRulesEnum
        None
        All
        AutoAndForceFade
        AutoAndForceFadeAll
        AlwaysFade
        AlwaysFadeAll
        NonClock
        NonClockOrAaaWithNoBreak
        NonClockOrAaaWithNoBreakOrMusicNotPlayedWithinSeparation
        Aaa
        AllItems
        PreHourItems
        IdentInHourItems
        IdentPreHourItems
        NoItems
        Manual
        Always
        Fast
        [Short]
        Smart
    End Enum

    ''' <summary>How auto-trim may fade an item it shortens.</summary>
    Public Enum AutoTrimAllowFadeModeEnum
        NoAutoTrimFade
        FadeWherePossible
        FadeAndSoftFade
        AutoFadeOverrun
    End Enum

    ''' <summary>Which items auto-trim drops first when an hour overruns.</summary>
    Public Enum AutoTrimDropModeEnum
        Standard
        FromEndOfHourBackwardsAnywhere
        AnitcipatedLateAudioStart
    End Enum

    ''' <summary>How an underrunning hour is filled.</summary>
    Public Enum AutoFillModeEnum
        DontAutoFill
        NoAutoFill
        UseAssignmentGrid
    End Enum

    ''' <summary>What a split break sends as now-playing information.</summary>
    Public Enum SplitBreakNowPlayingEnum
        SendEachAdvertItem
    End Enum

    ''' <summary>Whether log import or scheduling comes first, or what is running now.</summary>
    Public Enum LogImportPriorityEnum
        None
        ImportThenSchedule
        ScheduleFirst
        LogImportOnly
        Importing
    End Enum

    ''' <summary>The source of the weather reports.</summary>
    Public Enum WeatherProviderEnum
        None
        UkMetOffice
        WeatherWatcher
        OpenWeatherMapOrg
        AustralianBom
        IomGov
    End Enum

    ''' <summary>The forecast period read from OpenWeatherMap.</summary>
    Public Enum OpenWeatherMapPeriodEnum
        Current
        Forecast
    End Enum

    ''' <summary>The units OpenWeatherMap reports in.</summary>
    Public Enum OpenWeatherMapUnitsEnum
        Standard
        Metric
        Imperial
    End Enum

    ''' <summary>The Bureau of Meteorology forecast location.</summary>
    Public Enum AusBOMLocationEnum
        Sydney
        Melbourne
        Brisbane
        Perth
        Adelaide
        Hobart
        Darwin
        Canberra
    End Enum

    ''' <summary>The source of the traffic reports.</summary>
    Public Enum TrafficProviderEnum
        None
        Disabled
        HighwaysEngland
        Bauer
        Bauer2
        Smpp
        SmppDmd
    End Enum

    ''' <summary>The Highways England region reported on.</summary>
    Public Enum HighwaysEnglandRegionsEnum
        All
    End Enum

    ''' <summary>The language of HERE traffic reports.</summary>
    Public Enum HERELanguageEnum
        English
    End Enum

#End Region

#Region "Groups"

    Public Class SegueEditorSettingsClass
        <DataMember> Public Property NormaliseNewLinks As Boolean = True
        <DataMember> Public Property AutoDetectVoiceLinkExtro As Boolean = True
        <DataMember> Public Property SetNewLinksToBeKilled As Boolean
        <DataMember> Public Property SetNewLinksToBeKilledAfterDays As Integer = 30
    End Class

    ''' <summary>
    ''' The hook items and counts new auto hooks start from (Defaults), and which item kinds a hook
    ''' takes its excerpts from.
    ''' </summary>
    Public Class AutoHookSettingsClass
        <DataMember> Public Property Defaults As New AutoHookParams
        <DataMember> Public Property IncludeSongs As Boolean = True
        <DataMember> Public Property IncludeLinks As Boolean
        <DataMember> Public Property IncludeAdverts As Boolean
        <DataMember> Public Property IncludeMediaItems As Boolean
        <DataMember> Public Property IncludeNews As Boolean
    End Class

    Public Class SchedulingSettings
        <DataMember> Public Property AutoScheduleHoursAhead As Integer
        <DataMember> Public Property AutoScheduleCustomDays As Integer = 3
        <DataMember> Public Property AutoScheduleHoursAheadMinsPastHour As Integer = 40
        <DataMember> Public Property DelayAdvertLogMerge As Boolean
        <DataMember> Public Property RemoveLogEntriesIsEnabled As Boolean = True
        <DataMember> Public Property RemoveLogEntriesAfterDays As Integer = 90
        <DataMember> Public Property ReportLogUnderrunningThreshold As TimeSpan = TimeSpan.FromMinutes(60)
        <DataMember> Public Property AutoWarningsReportAfterMainLogImport As Boolean
        <DataMember> Public Property AutoWarningsReportAfterAdvertLogImport As Boolean
        <DataMember> Public Property ItemSepWarningThreshold As TimeSpan = TimeSpan.FromHours(2)
        <DataMember> Public Property ItemSepYestTomWarningThreshold As TimeSpan = TimeSpan.FromHours(2)
        <DataMember> Public Property ArtistSepWarningThreshold As TimeSpan = TimeSpan.FromHours(1.5)
        <DataMember> Public Property KeepTestedItemsList As Boolean
        <DataMember> Public Property RemoveTestedItemsAfterDays As Integer = 10
        <DataMember> Public Property ScheduleAdverts As Boolean
        <DataMember> Public Property LimitMaxAdvertsInBreak As Boolean
        <DataMember> Public Property MaxAdvertsInBreak As Integer = 10
        <DataMember> Public Property LimitMaxAdvertBreakDuration As Boolean
        <DataMember> Public Property MaxAdvertBreakDuration As TimeSpan = TimeSpan.FromMinutes(3)
        <DataMember> Public Property AdvertsForceFullSchedule As Boolean
        <DataMember> Public Property AdvertsDiagnosticMode As Boolean
    End Class

    Public Class LibrarySettings
        <DataMember> Public Property ItemHistoryDisplayDays As Integer = 28
    End Class

    ''' <summary>The station's position, for its weather and traffic reports.</summary>
    Public Class InternetServicesSettings
        <DataMember> Public Property LocationLatitude As Double = 53.718212
        <DataMember> Public Property LocationLongitude As Double = -0.428109
    End Class

    Partial Public Class WeatherSettings
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Friend Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        <DataMember> Public Property Provider As WeatherProviderEnum = WeatherProviderEnum.UkMetOffice
        <DataMember> Public Property UkMetOfficeSettings As New UkMetOfficeSettingsClass
        <DataMember> Public Property OpenWeatherMapSettings As New OpenWeatherMapSettingsClass
        <DataMember> Public Property AusBOMSettings As New AusBOMSettingsClass
        <DataMember> Public Property IoMGovWeatherSettings As New IoMGovWeatherSettingsClass

        Partial Public Class UkMetOfficeSettingsClass
            Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

            Protected Friend Sub NotifyPropertyChanged(propName As String)
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
            End Sub
        End Class
    End Class

#End Region

End Class
