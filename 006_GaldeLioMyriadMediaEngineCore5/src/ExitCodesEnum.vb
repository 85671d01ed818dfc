''' <summary>
''' Values which can be retuned as the Exit Code
''' </summary>
Public Enum ExitCodesEnum
    ''' <summary>
    ''' Only Ok is zero. Every other code, including Cancelled, is a nonzero process exit code.
    ''' </summary>
    Ok = 0
    NoProfileSelected = 1
    ValidationFailed = 2
    ServerVersionTooOld = 8
    ServerVersionTooNew = 9
    PlayoutSettingsLoadFailed = 11
    LegacyPlayoutLoadFailed = 12
    SharedSettingsLoadFailed = 13
    SetupWizardCancelled = 14
    LoadMediaEngineFailed = 21
    NoStationSelected = 41
    InvalidStationSelected = 42
    NoDatabasesFound = 51
    NoDatabaseSelected = 52
    DirectoryOpenFailed = 58
    DatabaseOpenFailed = 59
    LocationFailed = 81
    LoginFailed = 91
    ' Out of memory not used
    NotEnoughDiskSpace = 95
    VSRuntimesMissing = 96
    Unlicensed = 97
    PreviewVersionExpired = 98
    ' already running means that another instance of PlayoutSettings is active
    AlreadyRunning = 99
    ''' <summary>
    ''' Codes are grouped in numeric bands, for example 121 to 124 for dates and 161 to 172 for
    ''' files and media ids. Callers see only the number, so never renumber.
    ''' </summary>
    OtherFailure = 100
    Cancelled = 101
    NoActionSpecified = 121
    InvalidStartDate = 122
    InvalidEndDate = 123
    StartAfterEnd = 124
    FilenameNotSpecified = 161
    FileNotFound = 162
    MediaIdNotSpecified = 171
    MediaIdInvalid = 172
End Enum
