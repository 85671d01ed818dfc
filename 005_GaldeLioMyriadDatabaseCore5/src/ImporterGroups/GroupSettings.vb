' Keeps one importer group's options as bindable properties: source location, file selection,
' check timing, destination and item overrides. Setters store a value only when it changes, then
' raise PropertyChanged for it and for each read-only summary built from it, such as
' ExampleSourceFilename, CheckTimeDescription, DestinationMediaSummary and PreserveAnyDetails.
' Some setters also adjust related options: a new SourceType rewrites credential, subfolder and
' post-import settings, and media-id file matching moves a database-range destination to a
' specific range. Json.NET attributes decide which members are saved, in which form, and when the
' attribute list is written.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports GaldeLio.MyriadMediaEngineCore5
Imports Newtonsoft.Json
Imports MyriadMedia

Namespace ImporterGroups
''' <summary>
''' Instances hold state only. Nothing in this class loads, saves or runs an import. Other code
''' reads these properties, and UI bindings follow changes through INotifyPropertyChanged.
''' </summary>
Public Class GroupSettings
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' A public parameterless constructor lets Json.NET and designers create instances. Every
    ''' default comes from the field initializers below, so changing a default means changing its
    ''' initializer, and also its DefaultValue attribute where one exists.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises PropertyChanged synchronously on the caller's thread; with no subscribers, RaiseEvent
    ''' does nothing. Setters call it for their own name and for each derived read-only property
    ''' whose result they affect, so a binding to a summary refreshes when one of its inputs
    ''' changes. Protected Friend lets subclasses and code in this assembly raise notifications as
    ''' well.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' IsCollapsed has no JsonIgnore, so it is saved with the group along with the import options.
    ''' </summary>
    Private _IsCollapsed As Boolean = False
    Public Property IsCollapsed As Boolean
        Get
            Return _IsCollapsed
        End Get
        Set(ByVal value As Boolean)
            ' Every value-type setter in this class has this shape: compare, store, notify.
            ' Comparing first means that writing the same value again raises no notification and
            ' re-runs no dependent logic.
            If Not _IsCollapsed.Equals(value) Then
                _IsCollapsed = value
                NotifyPropertyChanged(NameOf(IsCollapsed))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Decides which of CheckInterval, CheckAtHourly or CheckAtDaily CheckTimeDescription reports.
    ''' The other two keep their stored values while they are not selected.
    ''' </summary>
    Public Enum CheckTypeEnum
        Periodic
        SpecificTimeHourly
        SpecificTimeDaily
    End Enum

    ''' <summary>
    ''' The DefaultValue here must stay in step with the Periodic initializer on the field below.
    ''' </summary>
    <DefaultValue(CheckTypeEnum.Periodic)>
    <JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
    Private _CheckType As CheckTypeEnum = CheckTypeEnum.Periodic
    Public Property CheckType As CheckTypeEnum
        Get
            Return _CheckType
        End Get
        Set(ByVal value As CheckTypeEnum)
            If Not _CheckType.Equals(value) Then
                _CheckType = value
                NotifyPropertyChanged(NameOf(CheckType))
                ' CheckTimeDescription picks its wording from CheckType, so it is announced as
                ' well.
                NotifyPropertyChanged(NameOf(CheckTimeDescription))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The Description attributes hold display text for each source. SourceType is stored by member
    ''' name through StringEnumConverter, so renaming a member stops saved groups that use the old
    ''' name from reading that value.
    ''' </summary>
    Public Enum SourceTypeEnum As Integer
        <Description("Local or Network File location")>
        Files
        <Description("FTP Server")>
        FTP
        <Description("HTTP Url")>
        HTTP
    End Enum

    Private _SourceType As SourceTypeEnum = SourceTypeEnum.Files
    ''' <summary>
    ''' DefaultValue Files matches the field initializer. A new group that stays on Files never runs
    ''' the Files branch of the setter, but the values that branch would set already equal their
    ''' initial values (RequiresCredentials False, IncludeSubDirectories True).
    ''' </summary>
    <DefaultValue(SourceTypeEnum.Files)>
    <JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
    Public Property SourceType As SourceTypeEnum
        Get
            Return _SourceType
        End Get
        Set(ByVal value As SourceTypeEnum)
            If Not _SourceType.Equals(value) Then
                _SourceType = value
                NotifyPropertyChanged(NameOf(SourceType))
                ' ExampleSourceFilename takes a different branch for each source type, so it is
                ' announced here.
                NotifyPropertyChanged(NameOf(ExampleSourceFilename))
                ' Per-source defaults are applied after the notifications. Each assignment goes
                ' through a public setter and raises its own notification. Files clears
                ' RequiresCredentials and turns on subfolder scanning; FTP requires credentials
                ' and sets PostImportAction to DeleteFile; HTTP changes nothing. These run on
                ' every change, so setting SourceType after RequiresCredentials,
                ' IncludeSubDirectories or PostImportAction overwrites them. When assigning
                ' several properties, set SourceType first.
                Select Case _SourceType
                    Case SourceTypeEnum.Files
                        RequiresCredentials = False
                        IncludeSubDirectories = True
                    Case SourceTypeEnum.FTP
                        RequiresCredentials = True
                        PostImportAction = PostImportActionEnum.DeleteFile
                    Case SourceTypeEnum.HTTP
                End Select
            End If
        End Set
    End Property

    ''' <summary>
    ''' Replacing SourceBaseUri, lets try to keep current saved group files compatible
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private _FileSourcePath As String = ""
    ''' <summary>
    ''' Path used for the Files source. ExampleSourceFilename does not read it, so a change here
    ''' raises only its own notification.
    ''' </summary>
    Public Property FileSourcePath As String
        Get
            Return _FileSourcePath
        End Get
        Set(ByVal value As String)
            ' String setters treat a Nothing field as changed, so writing Nothing over Nothing
            ' still notifies. String.Equals is ordinal and case-sensitive: "C:\In" replacing
            ' "c:\in" counts as a change.
            If _FileSourcePath Is Nothing OrElse Not _FileSourcePath.Equals(value) Then
                _FileSourcePath = value
                NotifyPropertyChanged(NameOf(FileSourcePath))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Obsolete with error set, so compiled code cannot use it, but reflection-based setting still
    ''' reaches the setter, which carries an older Uri value across into FileSourcePath. The getter
    ''' always returns Nothing.
    ''' </summary>
    <Obsolete("Use FileSourcePath instead", True)>
    Public Property SourceBaseUri As Uri
        Get
            Return Nothing
        End Get
        Set(ByVal value As Uri)
            'attempt to preserve and port to new property
            If value?.OriginalString IsNot Nothing Then
                ' VB string comparison treats Nothing as an empty string, so this is True when
                ' FileSourcePath is Nothing or empty. A path that is already set is kept rather
                ' than replaced by the older value.
                If FileSourcePath <= "" Then
                    ' Any exception from the assignment is swallowed, so a bad older value leaves
                    ' FileSourcePath as it was instead of reaching the caller.
                    Try
                        FileSourcePath = value.OriginalString
                    Catch ex As Exception

                    End Try
                End If
            End If
        End Set
    End Property

    Private _FtpSourcePath As String
    ''' <summary>
    ''' Parsed with New Uri by ExampleSourceFilename when SourceType is FTP, so it must then hold an
    ''' absolute URI with scheme and host, or reading that example throws.
    ''' </summary>
    Public Property FtpSourcePath As String
        Get
            Return _FtpSourcePath
        End Get
        Set(ByVal value As String)
            If _FtpSourcePath Is Nothing OrElse Not _FtpSourcePath.Equals(value) Then
                _FtpSourcePath = value
                NotifyPropertyChanged(NameOf(FtpSourcePath))
            End If
        End Set
    End Property

    ''' <summary>
    ''' DownloadConstraint has no string converter attached. A default Json.NET setup therefore
    ''' stores its numeric value, and reordering these members changes what saved groups mean.
    ''' </summary>
    Public Enum DownloadConstraintEnum
        NewOrChanged
        Everything
    End Enum

    ''' <summary>
    ''' Defaults to NewOrChanged, the first member.
    ''' </summary>
    Private _DownloadConstraint As DownloadConstraintEnum = DownloadConstraintEnum.NewOrChanged
    Public Property DownloadConstraint As DownloadConstraintEnum
        Get
            Return _DownloadConstraint
        End Get
        Set(ByVal value As DownloadConstraintEnum)
            If Not _DownloadConstraint.Equals(value) Then
                _DownloadConstraint = value
                NotifyPropertyChanged(NameOf(DownloadConstraint))
            End If
        End Set
    End Property

    Private _HttpSourcePath As String
    ''' <summary>
    ''' Read by ExampleSourceFilename through New Uri when SourceType is HTTP, so it must then be an
    ''' absolute URI.
    ''' </summary>
    Public Property HttpSourcePath As String
        Get
            Return _HttpSourcePath
        End Get
        Set(ByVal value As String)
            If _HttpSourcePath Is Nothing OrElse Not _HttpSourcePath.Equals(value) Then
                _HttpSourcePath = value
                NotifyPropertyChanged(NameOf(HttpSourcePath))
            End If
        End Set
    End Property

    Private _RequiresCredentials As Boolean
    ''' <summary>
    ''' Also written by the SourceType setter: forced False for Files, forced True for FTP, and left
    ''' as it is for HTTP.
    ''' </summary>
    Public Property RequiresCredentials As Boolean
        Get
            Return _RequiresCredentials
        End Get
        Set(ByVal value As Boolean)
            If Not _RequiresCredentials.Equals(value) Then
                _RequiresCredentials = value
                NotifyPropertyChanged(NameOf(RequiresCredentials))
            End If
        End Set
    End Property

    Private _Username As String
    Public Property Username As String
        Get
            Return _Username
        End Get
        Set(ByVal value As String)
            If _Username Is Nothing OrElse Not _Username.Equals(value) Then
                _Username = value
                NotifyPropertyChanged(NameOf(Username))
            End If
        End Set
    End Property

    Private _Password As String
    Public Property Password As String
        Get
            Return _Password
        End Get
        Set(ByVal value As String)
            If _Password Is Nothing OrElse Not _Password.Equals(value) Then
                _Password = value
                NotifyPropertyChanged(NameOf(Password))
            End If
        End Set
    End Property

    Private _FtpPassiveMode As Boolean
    Public Property FtpPassiveMode As Boolean
        Get
            Return _FtpPassiveMode
        End Get
        Set(ByVal value As Boolean)
            If Not _FtpPassiveMode.Equals(value) Then
                _FtpPassiveMode = value
                NotifyPropertyChanged(NameOf(FtpPassiveMode))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts at 21, the standard FTP control port.
    ''' </summary>
    Private _FtpPort As Integer = 21
    Public Property FtpPort As Integer
        Get
            Return _FtpPort
        End Get
        Set(ByVal value As Integer)
            If Not _FtpPort.Equals(value) Then
                _FtpPort = value
                NotifyPropertyChanged(NameOf(FtpPort))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Defaults to True. The Files branch of the SourceType setter sets it back to True; other
    ''' sources leave it unchanged.
    ''' </summary>
    Private _IncludeSubDirectories As Boolean = True
    <DefaultValue(True)>
    Public Property IncludeSubDirectories As Boolean
        Get
            Return _IncludeSubDirectories
        End Get
        Set(ByVal value As Boolean)
            If Not _IncludeSubDirectories.Equals(value) Then
                _IncludeSubDirectories = value
                NotifyPropertyChanged(NameOf(IncludeSubDirectories))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Drives both GetSourceFilenamePattern and ExampleSourceFilename. SpecificFileOnly uses
    ''' SpecificSourceFilename. FilesStartingWithMediaId builds prefix, padding, a sample id and
    ''' suffix for the example. AnyFile uses prefix*suffix. The property stores it by name.
    ''' </summary>
    Public Enum SourceFileSelectionTypeEnum
        SpecificFileOnly
        FilesStartingWithMediaId
        AnyFile
    End Enum

    Private _SourceFileSelectionType As SourceFileSelectionTypeEnum = SourceFileSelectionTypeEnum.SpecificFileOnly
    <DefaultValue(SourceFileSelectionTypeEnum.SpecificFileOnly)>
    <JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
    Public Property SourceFileSelectionType As SourceFileSelectionTypeEnum
        Get
            Return _SourceFileSelectionType
        End Get
        Set(ByVal value As SourceFileSelectionTypeEnum)
            If Not _SourceFileSelectionType.Equals(value) Then
                _SourceFileSelectionType = value
                ' Runs before the notifications, so listeners to SourceFileSelectionType already
                ' see the adjusted DestinationMediaRangeType, which its own setter has announced.
                ' Only UseDatabaseRanges is replaced; a SpecificMediaId destination is kept. The
                ' switch happens only on entering this selection type, so the range type can later
                ' be set back to UseDatabaseRanges directly.
                If _SourceFileSelectionType = SourceFileSelectionTypeEnum.FilesStartingWithMediaId AndAlso
                   DestinationMediaRangeType = DestinationMediaRangeTypeEnum.UseDatabaseRanges Then
                    'ensures because database destinations dont really have much meaning for figuring out which file goes there
                    DestinationMediaRangeType = DestinationMediaRangeTypeEnum.SpecificMediaRange
                End If
                NotifyPropertyChanged(NameOf(SourceFileSelectionType))
                NotifyPropertyChanged(NameOf(ExampleSourceFilename))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Used only in SpecificFileOnly mode. ExampleSourceFilename then returns it exactly as stored
    ''' and appends no extension.
    ''' </summary>
    Private _SpecificSourceFilename As String = ""
    <DefaultValue("")>
    Public Property SpecificSourceFilename As String
        Get
            Return _SpecificSourceFilename
        End Get
        Set(ByVal value As String)
            If _SpecificSourceFilename Is Nothing OrElse Not _SpecificSourceFilename.Equals(value) Then
                _SpecificSourceFilename = value
                NotifyPropertyChanged(NameOf(SpecificSourceFilename))
            End If
        End Set
    End Property
    ''' <summary>
    ''' Start of every non-specific pattern. Both ExampleSourceFilename and GetSourceFilenamePattern
    ''' read it, so its setter also announces the example.
    ''' </summary>
    Private _SourceFilenamePrefix As String = ""
    <DefaultValue("")>
    Public Property SourceFilenamePrefix As String
        Get
            Return _SourceFilenamePrefix
        End Get
        Set(ByVal value As String)
            If _SourceFilenamePrefix Is Nothing OrElse Not _SourceFilenamePrefix.Equals(value) Then
                _SourceFilenamePrefix = value
                NotifyPropertyChanged(NameOf(SourceFilenamePrefix))
                NotifyPropertyChanged(NameOf(ExampleSourceFilename))
            End If
        End Set
    End Property
    ''' <summary>
    ''' Goes after the '*' wildcard: prefix "NEWS_" with suffix "_final" gives the pattern
    ''' "NEWS_*_final".
    ''' </summary>
    Private _SourceFilenameSuffix As String = ""
    <DefaultValue("")>
    Public Property SourceFilenameSuffix As String
        Get
            Return _SourceFilenameSuffix
        End Get
        Set(ByVal value As String)
            If _SourceFilenameSuffix Is Nothing OrElse Not _SourceFilenameSuffix.Equals(value) Then
                _SourceFilenameSuffix = value
                NotifyPropertyChanged(NameOf(SourceFilenameSuffix))
                NotifyPropertyChanged(NameOf(ExampleSourceFilename))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Builds a sample filename for display only. JsonIgnore keeps it out of saved files, so its
    ''' Uri parsing never runs while a group is serialized.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property ExampleSourceFilename As String
        Get
            ' Starts from the match pattern. The Files branches for SpecificFileOnly and AnyFile
            ' keep it, the media-id branch rebuilds it, and the FTP and HTTP branches replace it.
            Dim Filename As String = GetSourceFilenamePattern()
            Select Case SourceType
                Case SourceTypeEnum.Files
                    Select Case SourceFileSelectionType
                        Case SourceFileSelectionTypeEnum.SpecificFileOnly
                            'just return that
                            Return Filename
                        ' Worked case: prefix "A", UseSkipFilenameChars on, SkipFilenameChars 2,
                        ' empty suffix and extensions "wav,mp3". The prefix is padded to "Ax",
                        ' grows to "Ax12345 Title-Artist*", and ends as "Ax12345
                        ' Title-Artist*.wav". With StripNonNumericChars on, the sample id reads
                        ' "123-45".
                        Case SourceFileSelectionTypeEnum.FilesStartingWithMediaId
                            Dim MediaIdExample As String = "12345"
                            If StripNonNumericChars Then MediaIdExample = "123-45"
                            ' String.Format with "{0}" turns a Nothing prefix into an empty
                            ' string, so the padding and concatenation below never work on
                            ' Nothing.
                            Filename = String.Format("{0}", SourceFilenamePrefix)
                            ' Padding only fills a prefix shorter than SkipFilenameChars. A prefix
                            ' of that length or longer is left as it is, so "ABC" with a count of
                            ' 2 stays "ABC". A count of zero or less adds nothing.
                            If UseSkipFilenameChars And SkipFilenameChars > 0 Then
                                If Filename.Length < SkipFilenameChars Then
                                    ' Appends SkipFilenameChars minus the prefix length of 'x'
                                    ' characters. An empty prefix with a count of 2 gives "xx".
                                    Filename &= "".PadLeft(SkipFilenameChars - Filename.Length, "x"c)
                                End If
                            End If
                            Filename &= MediaIdExample & " Title-Artist"
                            Filename &= String.Format("*{0}", SourceFilenameSuffix)
                        Case Else
                            'use SourceFilenamePrefix.*SourceFilenameSuffix for filename in display
                    End Select
                    ' Both Files branches that reach here, media-id and AnyFile, get a dot and
                    ' then the first listed extension. With an empty or Nothing extension list the
                    ' result ends in the dot, for example "NEWS_*.".
                    Filename &= "."
                    ' VB's > against an empty string is False for Nothing as well as for "", so
                    ' Split only runs on real text. Only the first comma-separated entry is used,
                    ' untrimmed.
                    If SourceFilenameExtensions > "" Then
                        Dim extensions() As String = Split(SourceFilenameExtensions, ",")
                        Filename &= extensions.FirstOrDefault
                    End If
                Case SourceTypeEnum.FTP
                    ' New Uri throws for Nothing or for a relative path. The filename is the text
                    ' after the last '/' of the URI path: a path ending "/in/news.mp3" gives
                    ' "news.mp3", and a path ending in '/' gives an empty string.
                    Dim FtpSourceUri = New Uri(FtpSourcePath)
                    Filename = FtpSourceUri.LocalPath.Substring(FtpSourceUri.LocalPath.LastIndexOf("/") + 1)
                Case SourceTypeEnum.HTTP
                    ' Same extraction as the FTP case, applied to HttpSourcePath. LocalPath
                    ' excludes the query string, so no query text appears in the result.
                    Dim HttpSourceUri = New Uri(HttpSourcePath)
                    Filename = HttpSourceUri.LocalPath.Substring(HttpSourceUri.LocalPath.LastIndexOf("/") + 1)
                Case Else
            End Select
            Return Filename
        End Get
    End Property
    ''' <summary>
    ''' Returns the match pattern itself, not a sample. SpecificFileOnly gives
    ''' SpecificSourceFilename; every other selection type gives prefix*suffix. Interpolating
    ''' Nothing yields an empty string, so with no prefix and no suffix the result is "*".
    ''' </summary>
    Public Function GetSourceFilenamePattern() As String
        Dim filename As String
        Select Case SourceFileSelectionType
            Case SourceFileSelectionTypeEnum.SpecificFileOnly
                'just return that
                filename = $"{SpecificSourceFilename}"
            Case Else
                'use SourceFilenamePrefix.*SourceFilenameSuffix for filename in display
                filename = $"{SourceFilenamePrefix}*{SourceFilenameSuffix}"
        End Select
        Return filename
    End Function

    ''' <summary>
    ''' Comma-separated extensions without dots. The initializer and the DefaultValue attribute
    ''' below both hold "wav,mp3" and should change together.
    ''' </summary>
    Private _SourceFilenameExtensions As String = "wav,mp3"
    ''' <summary>
    ''' if empty values match everything / should process all extensions of whatever type
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <DefaultValue("wav,mp3")>
    Public Property SourceFilenameExtensions As String
        Get
            Return _SourceFilenameExtensions
        End Get
        Set(ByVal value As String)
            If _SourceFilenameExtensions Is Nothing OrElse Not _SourceFilenameExtensions.Equals(value) Then
                _SourceFilenameExtensions = value
                NotifyPropertyChanged(NameOf(SourceFilenameExtensions))
                NotifyPropertyChanged(NameOf(ExampleSourceFilename))
            End If
        End Set
    End Property


    ''' <summary>
    ''' PostImportAction defaults to ClearArchiveFlag. The FTP branch of the SourceType setter
    ''' switches it to DeleteFile, and no other branch switches it back when the source changes
    ''' again.
    ''' </summary>
    Public Enum PostImportActionEnum
        ClearArchiveFlag
        DeleteFile
        None
    End Enum

    Private _PostImportAction As PostImportActionEnum = PostImportActionEnum.ClearArchiveFlag
    <DefaultValue(PostImportActionEnum.ClearArchiveFlag)>
    Public Property PostImportAction As PostImportActionEnum
        Get
            Return _PostImportAction
        End Get
        Set(ByVal value As PostImportActionEnum)
            If Not _PostImportAction.Equals(value) Then
                _PostImportAction = value
                NotifyPropertyChanged(NameOf(PostImportAction))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Defaults to True, matching its DefaultValue attribute.
    ''' </summary>
    Private _MoveFileOnFailure As Boolean = True
    <DefaultValue(True)>
    Public Property MoveFileOnFailure As Boolean
        Get
            Return _MoveFileOnFailure
        End Get
        Set(ByVal value As Boolean)
            If Not _MoveFileOnFailure.Equals(value) Then
                _MoveFileOnFailure = value
                NotifyPropertyChanged(NameOf(MoveFileOnFailure))
            End If
        End Set
    End Property

    ''' <summary>
    ''' A non-short-circuit Or of the two preserve flags; both flags' setters announce it. It is
    ''' get-only and has no JsonIgnore, so Json.NET writes it out but has nothing to set when
    ''' reading.
    ''' </summary>
    Public ReadOnly Property PreserveAnyDetails As Boolean
        Get
            Return PreserveExistingSchedulingDetails Or PreserveExistingDetails
        End Get
    End Property


    ''' <summary>
    ''' Defaults to one minute, so CheckTimeDescription starts as "Every 60 seconds".
    ''' </summary>
    Private _CheckInterval As TimeSpan = TimeSpan.FromMinutes(1)
    Public Property CheckInterval As TimeSpan
        Get
            Return _CheckInterval
        End Get
        Set(ByVal value As TimeSpan)
            If Not _CheckInterval.Equals(value) Then
                _CheckInterval = value
                NotifyPropertyChanged(NameOf(CheckInterval))
                NotifyPropertyChanged(NameOf(CheckTimeDescription))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Offset within the hour, defaulting to 58 minutes, which reads "Hourly, at 58:00 past the
    ''' hour". Only its Minutes and Seconds parts are exposed for editing, and the description
    ''' format ignores any hours part.
    ''' </summary>
    Private _CheckAtHourly As TimeSpan = TimeSpan.FromMinutes(58)
    Public Property CheckAtHourly As TimeSpan
        Get
            Return _CheckAtHourly
        End Get
        Set(ByVal value As TimeSpan)
            If Not _CheckAtHourly.Equals(value) Then
                _CheckAtHourly = value
                NotifyPropertyChanged(NameOf(CheckAtHourly))
                ' The minute and second editors read this value, so they refresh whichever of the
                ' three properties made the change.
                NotifyPropertyChanged(NameOf(CheckAtHourlyMinutes))
                NotifyPropertyChanged(NameOf(CheckAtHourlySeconds))
                NotifyPropertyChanged(NameOf(CheckTimeDescription))
            End If
        End Set
    End Property
    ''' <summary>
    ''' Editor view of the minute part, kept out of JSON because CheckAtHourly already holds it.
    ''' </summary>
    <JsonIgnore>
    Public Property CheckAtHourlyMinutes As Integer
        Get
            Return _CheckAtHourly.Minutes
        End Get
        Set(ByVal value As Integer)
            If Not _CheckAtHourly.Minutes.Equals(value) Then
                ' Rebuilds the span through the CheckAtHourly setter, which raises its own
                ' notifications, and resets hours to zero. The TimeSpan constructor carries
                ' overflow: 75 minutes with 30 seconds becomes 1:15:30, so Minutes then reads 15
                ' and the description shows "15:30". A negative value gives a negative span.
                CheckAtHourly = New TimeSpan(0, value, _CheckAtHourly.Seconds)
                NotifyPropertyChanged(NameOf(CheckAtHourlyMinutes))
            End If
        End Set
    End Property
    <JsonIgnore>
    Public Property CheckAtHourlySeconds As Integer
        Get
            Return _CheckAtHourly.Seconds
        End Get
        Set(ByVal value As Integer)
            If Not _CheckAtHourly.Seconds.Equals(value) Then
                ' Works like the minute setter: 90 seconds with 5 minutes becomes 0:06:30, so
                ' Seconds then reads 30 and Minutes reads 6.
                CheckAtHourly = New TimeSpan(0, _CheckAtHourly.Minutes, value)
                NotifyPropertyChanged(NameOf(CheckAtHourlySeconds))
            End If
        End Set
    End Property


    ''' <summary>
    ''' No initializer, so it starts at TimeSpan.Zero and a daily check reads "Once a day at
    ''' 00:00:00" until it is set.
    ''' </summary>
    Private _CheckAtDaily As TimeSpan
    Public Property CheckAtDaily As TimeSpan
        Get
            Return _CheckAtDaily
        End Get
        Set(ByVal value As TimeSpan)
            If Not _CheckAtDaily.Equals(value) Then
                _CheckAtDaily = value
                NotifyPropertyChanged(NameOf(CheckAtDaily))
                NotifyPropertyChanged(NameOf(CheckTimeDescription))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Periodic formats TotalSeconds in the current culture, so 1.5 minutes reads "Every 90
    ''' seconds" and fractional seconds use the culture's decimal separator. Daily uses TimeSpan's
    ''' default constant format, hh:mm:ss with a day part when there is one. Hourly uses the custom
    ''' "mm\:ss" format; the colon must be escaped there, and hours are dropped.
    ''' </summary>
    Public ReadOnly Property CheckTimeDescription As String
        Get
            Select Case CheckType
                Case CheckTypeEnum.Periodic
                    Return String.Format("Every {0} seconds", CheckInterval.TotalSeconds.ToString)
                Case CheckTypeEnum.SpecificTimeDaily
                    Return String.Format("Once a day at {0}", CheckAtDaily)
                Case CheckTypeEnum.SpecificTimeHourly
                    Return String.Format("Hourly, at {0} past the hour", CheckAtHourly.ToString("mm\:ss"))
                ' Any CheckType value outside the three named members gives an empty description.
                Case Else
                    Return ""
            End Select
        End Get
    End Property


    ''' <summary>
    ''' Defaults to BasicMediaItem and is stored by name through StringEnumConverter.
    ''' </summary>
    Private _DestinationMediaItemType As DestinationTypeEnum = DestinationTypeEnum.BasicMediaItem
    <DefaultValue(DestinationTypeEnum.BasicMediaItem)>
    <JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
    Public Property DestinationMediaItemType As DestinationTypeEnum
        Get
            Return _DestinationMediaItemType
        End Get
        Set(ByVal value As DestinationTypeEnum)
            If Not _DestinationMediaItemType.Equals(value) Then
                _DestinationMediaItemType = value
                ' The two Destination... booleans are computed from this value, so both are
                ' announced.
                NotifyPropertyChanged(NameOf(DestinationMediaItemType))
                NotifyPropertyChanged(NameOf(DestinationIsMediaItemType))
                NotifyPropertyChanged(NameOf(DestinationIsDirectory))
            End If
        End Set
    End Property

    ''' <summary>
    ''' For any destination type exactly one of this and DestinationIsDirectory is True: Directory
    ''' selects the directory path, and every other type counts as a media item type.
    ''' </summary>
    Public ReadOnly Property DestinationIsMediaItemType As Boolean
        Get
            Select Case _DestinationMediaItemType
                Case DestinationTypeEnum.Directory
                    Return False
                Case Else
                    Return True
            End Select
        End Get
    End Property

    Public ReadOnly Property DestinationIsDirectory As Boolean
        Get
            Select Case _DestinationMediaItemType
                Case DestinationTypeEnum.Directory
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Read by DestinationMediaSummary only when the destination type is Directory.
    ''' </summary>
    Private _FileDestinationPath As String = ""
    Public Property FileDestinationPath As String
        Get
            Return _FileDestinationPath
        End Get
        Set(ByVal value As String)
            If _FileDestinationPath Is Nothing OrElse Not _FileDestinationPath.Equals(value) Then
                _FileDestinationPath = value
                NotifyPropertyChanged(NameOf(FileDestinationPath))
            End If
        End Set
    End Property

    Private _ResetTransportFileItemType As Boolean
    ''' <summary>
    ''' I dont see the point of this. but maybe there is one.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ResetTransportFileItemType As Boolean
        Get
            Return _ResetTransportFileItemType
        End Get
        Set(ByVal value As Boolean)
            If Not _ResetTransportFileItemType.Equals(value) Then
                _ResetTransportFileItemType = value
                NotifyPropertyChanged(NameOf(ResetTransportFileItemType))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The Description attributes hold display text. The SourceFileSelectionType setter replaces
    ''' UseDatabaseRanges with SpecificMediaRange when media-id file matching is chosen.
    ''' </summary>
    Public Enum DestinationMediaRangeTypeEnum
        <Description("Use a specific ID")>
        SpecificMediaId
        <Description("Use the database ranges")>
        UseDatabaseRanges
        <Description("Into a specific range of Media IDs")>
        SpecificMediaRange
    End Enum

    ''' <summary>
    ''' Defaults to SpecificMediaId, matching its DefaultValue, and is stored by name.
    ''' </summary>
    Private _DestinationMediaRangeType As DestinationMediaRangeTypeEnum = DestinationMediaRangeTypeEnum.SpecificMediaId
    <DefaultValue(DestinationMediaRangeTypeEnum.SpecificMediaId)>
    <JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
    Public Property DestinationMediaRangeType As DestinationMediaRangeTypeEnum
        Get
            Return _DestinationMediaRangeType
        End Get
        Set(ByVal value As DestinationMediaRangeTypeEnum)
            If Not _DestinationMediaRangeType.Equals(value) Then
                _DestinationMediaRangeType = value
                NotifyPropertyChanged(NameOf(DestinationMediaRangeType))
                NotifyPropertyChanged(NameOf(DestinationMediaSummary))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gates SkipFilenameChars. While it is off, the count is kept but the example filename adds no
    ''' padding.
    ''' </summary>
    Private _UseSkipFilenameChars As Boolean
    Public Property UseSkipFilenameChars As Boolean
        Get
            Return _UseSkipFilenameChars
        End Get
        Set(ByVal value As Boolean)
            If Not _UseSkipFilenameChars.Equals(value) Then
                _UseSkipFilenameChars = value
                NotifyPropertyChanged(NameOf(UseSkipFilenameChars))
                NotifyPropertyChanged(NameOf(ExampleSourceFilename))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Defaults to 2. ExampleSourceFilename treats zero or less the same as the switch being off.
    ''' </summary>
    Private _SkipFilenameChars As Integer = 2
    <DefaultValue(2)>
    Public Property SkipFilenameChars As Integer
        Get
            Return _SkipFilenameChars
        End Get
        Set(ByVal value As Integer)
            If Not _SkipFilenameChars.Equals(value) Then
                _SkipFilenameChars = value
                NotifyPropertyChanged(NameOf(SkipFilenameChars))
                NotifyPropertyChanged(NameOf(ExampleSourceFilename))
            End If
        End Set
    End Property

    ''' <summary>
    ''' While this is on, the sample id in ExampleSourceFilename changes from "12345" to "123-45".
    ''' </summary>
    Private _StripNonNumericChars As Boolean
    Public Property StripNonNumericChars As Boolean
        Get
            Return _StripNonNumericChars
        End Get
        Set(ByVal value As Boolean)
            If Not _StripNonNumericChars.Equals(value) Then
                _StripNonNumericChars = value
                NotifyPropertyChanged(NameOf(StripNonNumericChars))
                NotifyPropertyChanged(NameOf(ExampleSourceFilename))
            End If
        End Set
    End Property

    Private _UseOffsetMediaId As Boolean
    ''' <summary>
    ''' Neither this flag nor OffsetMediaId feeds any summary here, so their setters raise only
    ''' their own notifications.
    ''' </summary>
    Public Property UseOffsetMediaId As Boolean
        Get
            Return _UseOffsetMediaId
        End Get
        Set(ByVal value As Boolean)
            If Not _UseOffsetMediaId.Equals(value) Then
                _UseOffsetMediaId = value
                NotifyPropertyChanged(NameOf(UseOffsetMediaId))
            End If
        End Set
    End Property

    Private _OffsetMediaId As Integer = 1000
    <DefaultValue(1000)>
    Public Property OffsetMediaId As Integer
        Get
            Return _OffsetMediaId
        End Get
        Set(ByVal value As Integer)
            If Not _OffsetMediaId.Equals(value) Then
                _OffsetMediaId = value
                NotifyPropertyChanged(NameOf(OffsetMediaId))
            End If
        End Set
    End Property

    ''' <summary>
    ''' With the default of 9001, a SpecificMediaId destination summarizes as "9001".
    ''' </summary>
    Private _SpecificMediaId As Integer = 9001
    Public Property SpecificMediaId As Integer
        Get
            Return _SpecificMediaId
        End Get
        Set(ByVal value As Integer)
            If Not _SpecificMediaId.Equals(value) Then
                _SpecificMediaId = value
                NotifyPropertyChanged(NameOf(SpecificMediaId))
                NotifyPropertyChanged(NameOf(DestinationMediaSummary))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The default range of 9001 to 9099 summarizes as "9001-9099". Start and end are stored
    ''' independently of each other.
    ''' </summary>
    Private _SpecificMediaRangeStartId As Integer = 9001
    Public Property SpecificMediaRangeStartId As Integer
        Get
            Return _SpecificMediaRangeStartId
        End Get
        Set(ByVal value As Integer)
            If Not _SpecificMediaRangeStartId.Equals(value) Then
                _SpecificMediaRangeStartId = value
                NotifyPropertyChanged(NameOf(SpecificMediaRangeStartId))
                NotifyPropertyChanged(NameOf(DestinationMediaSummary))
            End If
        End Set
    End Property
    Private _SpecificMediaRangeEndId As Integer = 9099
    Public Property SpecificMediaRangeEndId As Integer
        Get
            Return _SpecificMediaRangeEndId
        End Get
        Set(ByVal value As Integer)
            If Not _SpecificMediaRangeEndId.Equals(value) Then
                _SpecificMediaRangeEndId = value
                NotifyPropertyChanged(NameOf(SpecificMediaRangeEndId))
                NotifyPropertyChanged(NameOf(DestinationMediaSummary))
            End If
        End Set
    End Property

    ''' <summary>
    ''' One-line description of where imports go. It is recomputed on every read and is not saved.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property DestinationMediaSummary As String
        Get
            If DestinationIsMediaItemType Then
                Select Case _DestinationMediaRangeType

                    Case DestinationMediaRangeTypeEnum.SpecificMediaId
                        Return ToInvariantString(_SpecificMediaId)
                    Case DestinationMediaRangeTypeEnum.SpecificMediaRange
                        Return $"{ToInvariantString(_SpecificMediaRangeStartId)}-{ToInvariantString(_SpecificMediaRangeEndId)}"
                    Case Else
                        ' UseDatabaseRanges, and any other range value, names the destination item
                        ' type. CType converts the DestinationTypeEnum's numeric value to
                        ' MyriadItemTypes, so the two enums must give each item type the same
                        ' number. The name is wrapped in single quotes and followed by " range".
                        Return "'" & MediaEngCoreShared.GetItemTypeName(CType(_DestinationMediaItemType, MyriadItemTypes), GaldeLio.Common5.ItemDescriptionTypeEnum.Normal) & "' range"
                End Select
            End If
            If DestinationIsDirectory Then
                ' If() turns a Nothing destination path into an empty string.
                Return If(FileDestinationPath, "")
            End If
            Return "Unknown"
        End Get
    End Property

    ''' <summary>
    ''' Defaults to True, matching its DefaultValue attribute.
    ''' </summary>
    Private _OverwriteDestination As Boolean = True
    <DefaultValue(True)>
    Public Property OverwriteDestination As Boolean
        Get
            Return _OverwriteDestination
        End Get
        Set(ByVal value As Boolean)
            If Not _OverwriteDestination.Equals(value) Then
                _OverwriteDestination = value
                NotifyPropertyChanged(NameOf(OverwriteDestination))
            End If
        End Set
    End Property

    Private _OverwriteCheckByExtRef As Boolean = False
    Public Property OverwriteCheckByExtRef As Boolean
        Get
            Return _OverwriteCheckByExtRef
        End Get
        Set(ByVal value As Boolean)
            If Not _OverwriteCheckByExtRef.Equals(value) Then
                _OverwriteCheckByExtRef = value
                NotifyPropertyChanged(NameOf(OverwriteCheckByExtRef))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Either this flag or PreserveExistingSchedulingDetails makes PreserveAnyDetails True, so this
    ''' setter announces that property too.
    ''' </summary>
    Private _PreserveExistingDetails As Boolean
    <DefaultValue(False)>
    Public Property PreserveExistingDetails As Boolean
        Get
            Return _PreserveExistingDetails
        End Get
        Set(ByVal value As Boolean)
            If Not _PreserveExistingDetails.Equals(value) Then
                _PreserveExistingDetails = value
                NotifyPropertyChanged(NameOf(PreserveExistingDetails))
                NotifyPropertyChanged(NameOf(PreserveAnyDetails))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Each override below pairs a Use... flag with a value property. The two are stored
    ''' independently, so turning a flag off keeps its value for when it is turned back on, and both
    ''' are saved.
    ''' </summary>
    Private _UseOverrideItemTitle As Boolean
    <DefaultValue(False)>
    Public Property UseOverrideItemTitle As Boolean
        Get
            Return _UseOverrideItemTitle
        End Get
        Set(ByVal value As Boolean)
            If Not _UseOverrideItemTitle.Equals(value) Then
                _UseOverrideItemTitle = value
                NotifyPropertyChanged(NameOf(UseOverrideItemTitle))
            End If
        End Set
    End Property

    Private _OverrideItemTitle As String
    ''' <summary>
    ''' Starts as Nothing, unlike the source filename strings, which start empty.
    ''' </summary>
    Public Property OverrideItemTitle As String
        Get
            Return _OverrideItemTitle
        End Get
        Set(ByVal value As String)
            If _OverrideItemTitle Is Nothing OrElse Not _OverrideItemTitle.Equals(value) Then
                _OverrideItemTitle = value
                NotifyPropertyChanged(NameOf(OverrideItemTitle))
            End If
        End Set
    End Property

    Private _UseOverrideFirstArtistName As Boolean
    <DefaultValue(False)>
    Public Property UseOverrideFirstArtistName As Boolean
        Get
            Return _UseOverrideFirstArtistName
        End Get
        Set(ByVal value As Boolean)
            If Not _UseOverrideFirstArtistName.Equals(value) Then
                _UseOverrideFirstArtistName = value
                NotifyPropertyChanged(NameOf(UseOverrideFirstArtistName))
            End If
        End Set
    End Property

    Private _OverrideFirstArtistName As String
    Public Property OverrideFirstArtistName As String
        Get
            Return _OverrideFirstArtistName
        End Get
        Set(ByVal value As String)
            If _OverrideFirstArtistName Is Nothing OrElse Not _OverrideFirstArtistName.Equals(value) Then
                _OverrideFirstArtistName = value
                NotifyPropertyChanged(NameOf(OverrideFirstArtistName))
            End If
        End Set
    End Property

    Private _UseOverrideItemDescription As Boolean
    Public Property UseOverrideItemDescription As Boolean
        Get
            Return _UseOverrideItemDescription
        End Get
        Set(ByVal value As Boolean)
            If Not _UseOverrideItemDescription.Equals(value) Then
                _UseOverrideItemDescription = value
                NotifyPropertyChanged(NameOf(UseOverrideItemDescription))
            End If
        End Set
    End Property

    Private _OverrideItemDescription As String
    Public Property OverrideItemDescription As String
        Get
            Return _OverrideItemDescription
        End Get
        Set(ByVal value As String)
            If _OverrideItemDescription Is Nothing OrElse Not _OverrideItemDescription.Equals(value) Then
                _OverrideItemDescription = value
                NotifyPropertyChanged(NameOf(OverrideItemDescription))
            End If
        End Set
    End Property

    Private _UseOverrideExternalReference As Boolean
    Public Property UseOverrideExternalReference As Boolean
        Get
            Return _UseOverrideExternalReference
        End Get
        Set(ByVal value As Boolean)
            If Not _UseOverrideExternalReference.Equals(value) Then
                _UseOverrideExternalReference = value
                NotifyPropertyChanged(NameOf(UseOverrideExternalReference))
            End If
        End Set
    End Property

    Private _OverrideExternalReference As String
    Public Property OverrideExternalReference As String
        Get
            Return _OverrideExternalReference
        End Get
        Set(ByVal value As String)
            If _OverrideExternalReference Is Nothing OrElse Not _OverrideExternalReference.Equals(value) Then
                _OverrideExternalReference = value
                NotifyPropertyChanged(NameOf(OverrideExternalReference))
            End If
        End Set
    End Property

    Private _UseOverrideIsSweeper As Boolean
    Public Property UseOverrideIsSweeper As Boolean
        Get
            Return _UseOverrideIsSweeper
        End Get
        Set(ByVal value As Boolean)
            If Not _UseOverrideIsSweeper.Equals(value) Then
                _UseOverrideIsSweeper = value
                NotifyPropertyChanged(NameOf(UseOverrideIsSweeper))
            End If
        End Set
    End Property

    Private _OverrideIsSweeper As Boolean
    Public Property OverrideIsSweeper As Boolean
        Get
            Return _OverrideIsSweeper
        End Get
        Set(ByVal value As Boolean)
            If Not _OverrideIsSweeper.Equals(value) Then
                _OverrideIsSweeper = value
                NotifyPropertyChanged(NameOf(OverrideIsSweeper))
            End If
        End Set
    End Property

    Private _UseOverrideEnding As Boolean
    Public Property UseOverrideEnding As Boolean
        Get
            Return _UseOverrideEnding
        End Get
        Set(ByVal value As Boolean)
            If Not _UseOverrideEnding.Equals(value) Then
                _UseOverrideEnding = value
                NotifyPropertyChanged(NameOf(UseOverrideEnding))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Dim at class level declares a Private field, just like the Private fields above.
    ''' </summary>
    Dim _OverrideEnding As MediaItem.MediaEndingEnum = MediaItem.MediaEndingEnum.NonSpecific
    Public Property OverrideEnding As MediaItem.MediaEndingEnum
        Get
            Return _OverrideEnding
        End Get
        Set(ByVal value As MediaItem.MediaEndingEnum)
            If Not _OverrideEnding.Equals(value) Then
                _OverrideEnding = value
                NotifyPropertyChanged(NameOf(OverrideEnding))
            End If
        End Set
    End Property

    Dim _UseOverrideCustomColors As Boolean
    Public Property UseOverrideCustomColors As Boolean
        Get
            Return _UseOverrideCustomColors
        End Get
        Set(ByVal value As Boolean)
            If Not _UseOverrideCustomColors.Equals(value) Then
                _UseOverrideCustomColors = value
                NotifyPropertyChanged(NameOf(UseOverrideCustomColors))
            End If
        End Set
    End Property

    ''' <summary>
    ''' WPF colour structures, white text on a red background by default. Equals compares colour
    ''' values, not references.
    ''' </summary>
    Dim _OverrideTextColor As System.Windows.Media.Color = System.Windows.Media.Colors.White
    'convert back to Rgba if necessary: System.Drawing.ColorTranslator.FromHtml("#FF000000")
    Public Property OverrideTextColor As System.Windows.Media.Color
        Get
            Return _OverrideTextColor
        End Get
        Set(ByVal value As System.Windows.Media.Color)
            If Not _OverrideTextColor.Equals(value) Then
                _OverrideTextColor = value
                NotifyPropertyChanged(NameOf(OverrideTextColor))
            End If
        End Set
    End Property

    Dim _OverrideBackColor As System.Windows.Media.Color = System.Windows.Media.Colors.Red
    Public Property OverrideBackColor As System.Windows.Media.Color
        Get
            Return _OverrideBackColor
        End Get
        Set(ByVal value As System.Windows.Media.Color)
            If Not _OverrideBackColor.Equals(value) Then
                _OverrideBackColor = value
                NotifyPropertyChanged(NameOf(OverrideBackColor))
            End If
        End Set
    End Property

    Dim _UseOverrideAutoTop As Boolean
    Public Property UseOverrideAutoTop As Boolean
        Get
            Return _UseOverrideAutoTop
        End Get
        Set(ByVal value As Boolean)
            If Not _UseOverrideAutoTop.Equals(value) Then
                _UseOverrideAutoTop = value
                NotifyPropertyChanged(NameOf(UseOverrideAutoTop))
            End If
        End Set
    End Property

    Dim _UseOverrideNormalisation As Boolean
    Public Property UseOverrideNormalisation As Boolean
        Get
            Return _UseOverrideNormalisation
        End Get
        Set(ByVal value As Boolean)
            If Not _UseOverrideNormalisation.Equals(value) Then
                _UseOverrideNormalisation = value
                NotifyPropertyChanged(NameOf(UseOverrideNormalisation))
            End If
        End Set
    End Property

    ''' <summary>
    ''' No initializer, so this starts at the enum's zero value.
    ''' </summary>
    Dim _NormaliseMode As MyriadMedia.NormaliseModeEnum
    Public Property NormaliseMode As MyriadMedia.NormaliseModeEnum
        Get
            Return _NormaliseMode
        End Get
        Set(ByVal value As MyriadMedia.NormaliseModeEnum)
            If Not _NormaliseMode.Equals(value) Then
                _NormaliseMode = value
                NotifyPropertyChanged(NameOf(NormaliseMode))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Peak and RMS levels default to 63 and 37. Both setters compare with Double.Equals.
    ''' </summary>
    Dim _NormaliseLevelPeak As Double = 63
    Public Property NormaliseLevelPeak As Double
        Get
            Return _NormaliseLevelPeak
        End Get
        Set(ByVal value As Double)
            If Not _NormaliseLevelPeak.Equals(value) Then
                _NormaliseLevelPeak = value
                NotifyPropertyChanged(NameOf(NormaliseLevelPeak))
            End If
        End Set
    End Property

    Dim _NormaliseLevelRMS As Double = 37
    Public Property NormaliseLevelRMS As Double
        Get
            Return _NormaliseLevelRMS
        End Get
        Set(ByVal value As Double)
            If Not _NormaliseLevelRMS.Equals(value) Then
                _NormaliseLevelRMS = value
                NotifyPropertyChanged(NameOf(NormaliseLevelRMS))
            End If
        End Set
    End Property

    Dim _GenerateRemotePreviews As Boolean
    Public Property GenerateRemotePreviews As Boolean
        Get
            Return _GenerateRemotePreviews
        End Get
        Set(ByVal value As Boolean)
            If Not _GenerateRemotePreviews.Equals(value) Then
                _GenerateRemotePreviews = value
                NotifyPropertyChanged(NameOf(GenerateRemotePreviews))
            End If
        End Set
    End Property

    Dim _UseOverrideIntroStart As Boolean
    Public Property UseOverrideIntroStart As Boolean
        Get
            Return _UseOverrideIntroStart
        End Get
        Set(ByVal value As Boolean)
            If Not _UseOverrideIntroStart.Equals(value) Then
                _UseOverrideIntroStart = value
                NotifyPropertyChanged(NameOf(UseOverrideIntroStart))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Intro start and end have no initializer, so both start at TimeSpan.Zero.
    ''' </summary>
    Dim _OverrideIntroStart As TimeSpan
    Public Property OverrideIntroStart As TimeSpan
        Get
            Return _OverrideIntroStart
        End Get
        Set(ByVal value As TimeSpan)
            If Not _OverrideIntroStart.Equals(value) Then
                _OverrideIntroStart = value
                NotifyPropertyChanged(NameOf(OverrideIntroStart))
            End If
        End Set
    End Property

    Dim _UseOverrideIntroEnd As Boolean
    Public Property UseOverrideIntroEnd As Boolean
        Get
            Return _UseOverrideIntroEnd
        End Get
        Set(ByVal value As Boolean)
            If Not _UseOverrideIntroEnd.Equals(value) Then
                _UseOverrideIntroEnd = value
                NotifyPropertyChanged(NameOf(UseOverrideIntroEnd))
            End If
        End Set
    End Property

    Dim _OverrideIntroEnd As TimeSpan
    Public Property OverrideIntroEnd As TimeSpan
        Get
            Return _OverrideIntroEnd
        End Get
        Set(ByVal value As TimeSpan)
            If Not _OverrideIntroEnd.Equals(value) Then
                _OverrideIntroEnd = value
                NotifyPropertyChanged(NameOf(OverrideIntroEnd))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Absolute and Relative each have their own TimeSpan property below. Both spans are kept
    ''' whichever type is chosen, and None is the default.
    ''' </summary>
    Public Enum OverrideExtroTypeEnum
        None
        Absolute
        Relative
    End Enum

    Dim _OverrideExtroType As OverrideExtroTypeEnum = OverrideExtroTypeEnum.None
    <DefaultValue(OverrideExtroTypeEnum.None)>
    Public Property OverrideExtroType As OverrideExtroTypeEnum
        Get
            Return _OverrideExtroType
        End Get
        Set(ByVal value As OverrideExtroTypeEnum)
            If Not _OverrideExtroType.Equals(value) Then
                _OverrideExtroType = value
                NotifyPropertyChanged(NameOf(OverrideExtroType))
            End If
        End Set
    End Property

    Dim _OverrideExtroAbsolute As TimeSpan
    Public Property OverrideExtroAbsolute As TimeSpan
        Get
            Return _OverrideExtroAbsolute
        End Get
        Set(ByVal value As TimeSpan)
            If Not _OverrideExtroAbsolute.Equals(value) Then
                _OverrideExtroAbsolute = value
                NotifyPropertyChanged(NameOf(OverrideExtroAbsolute))
            End If
        End Set
    End Property

    Dim _OverrideExtroRelative As TimeSpan
    Public Property OverrideExtroRelative As TimeSpan
        Get
            Return _OverrideExtroRelative
        End Get
        Set(ByVal value As TimeSpan)
            If Not _OverrideExtroRelative.Equals(value) Then
                _OverrideExtroRelative = value
                NotifyPropertyChanged(NameOf(OverrideExtroRelative))
            End If
        End Set
    End Property

    Dim _UseOverrideEndDate As Boolean
    Public Property UseOverrideEndDate As Boolean
        Get
            Return _UseOverrideEndDate
        End Get
        Set(ByVal value As Boolean)
            If Not _UseOverrideEndDate.Equals(value) Then
                _UseOverrideEndDate = value
                NotifyPropertyChanged(NameOf(UseOverrideEndDate))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The end and delete overrides each pair a day count with a TimeSpan. This class only stores
    ''' them and never combines them into a date. Defaults: end is 0 days and 4 hours; delete is 1
    ''' day and zero time.
    ''' </summary>
    Dim _OverrideEndDateDays As Integer = 0
    Public Property OverrideEndDateDays As Integer
        Get
            Return _OverrideEndDateDays
        End Get
        Set(ByVal value As Integer)
            If Not _OverrideEndDateDays.Equals(value) Then
                _OverrideEndDateDays = value
                NotifyPropertyChanged(NameOf(OverrideEndDateDays))
            End If
        End Set
    End Property

    Dim _OverrideEndDateTime As TimeSpan = TimeSpan.FromHours(4)
    Public Property OverrideEndDateTime As TimeSpan
        Get
            Return _OverrideEndDateTime
        End Get
        Set(ByVal value As TimeSpan)
            If Not _OverrideEndDateTime.Equals(value) Then
                _OverrideEndDateTime = value
                NotifyPropertyChanged(NameOf(OverrideEndDateTime))
            End If
        End Set
    End Property

    Dim _UseOverrideDeleteDate As Boolean
    Public Property UseOverrideDeleteDate As Boolean
        Get
            Return _UseOverrideDeleteDate
        End Get
        Set(ByVal value As Boolean)
            If Not _UseOverrideDeleteDate.Equals(value) Then
                _UseOverrideDeleteDate = value
                NotifyPropertyChanged(NameOf(UseOverrideDeleteDate))
            End If
        End Set
    End Property

    Dim _OverrideDeleteDateDays As Integer = 1
    Public Property OverrideDeleteDateDays As Integer
        Get
            Return _OverrideDeleteDateDays
        End Get
        Set(ByVal value As Integer)
            If Not _OverrideDeleteDateDays.Equals(value) Then
                _OverrideDeleteDateDays = value
                NotifyPropertyChanged(NameOf(OverrideDeleteDateDays))
            End If
        End Set
    End Property

    Dim _OverrideDeleteDateTime As TimeSpan
    <DataMember(EmitDefaultValue:=True)>
    Public Property OverrideDeleteDateTime As TimeSpan
        Get
            Return _OverrideDeleteDateTime
        End Get
        Set(ByVal value As TimeSpan)
            If Not _OverrideDeleteDateTime.Equals(value) Then
                _OverrideDeleteDateTime = value
                NotifyPropertyChanged(NameOf(OverrideDeleteDateTime))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Declared here but used by AllowSchedule further down, whose default is InhibitScheduling.
    ''' </summary>
    Public Enum AllowScheduleOptionsEnum
        InhibitScheduling
        UseExisting
        AllowScheduling
    End Enum

    Dim _PreserveExistingSchedulingDetails As Boolean
    <DefaultValue(False)>
    Public Property PreserveExistingSchedulingDetails As Boolean
        Get
            Return _PreserveExistingSchedulingDetails
        End Get
        Set(ByVal value As Boolean)
            If Not _PreserveExistingSchedulingDetails.Equals(value) Then
                _PreserveExistingSchedulingDetails = value
                NotifyPropertyChanged(NameOf(PreserveExistingSchedulingDetails))
                ' This flag is the second input of PreserveAnyDetails, so that property is
                ' announced from here as well.
                NotifyPropertyChanged(NameOf(PreserveAnyDetails))
            End If
        End Set
    End Property

    Dim _UseOverrideCategoryNumber As Boolean
    Public Property UseOverrideCategoryNumber As Boolean
        Get
            Return _UseOverrideCategoryNumber
        End Get
        Set(ByVal value As Boolean)
            If Not _UseOverrideCategoryNumber.Equals(value) Then
                _UseOverrideCategoryNumber = value
                NotifyPropertyChanged(NameOf(UseOverrideCategoryNumber))
            End If
        End Set
    End Property

    Dim _OverrideCategoryNumber As Integer
    Public Property OverrideCategoryNumber As Integer
        Get
            Return _OverrideCategoryNumber
        End Get
        Set(ByVal value As Integer)
            If Not _OverrideCategoryNumber.Equals(value) Then
                _OverrideCategoryNumber = value
                NotifyPropertyChanged(NameOf(OverrideCategoryNumber))
            End If
        End Set
    End Property

    Dim _AllowSchedule As AllowScheduleOptionsEnum = AllowScheduleOptionsEnum.InhibitScheduling
    Public Property AllowSchedule As AllowScheduleOptionsEnum
        Get
            Return _AllowSchedule
        End Get
        Set(ByVal value As AllowScheduleOptionsEnum)
            If Not _AllowSchedule.Equals(value) Then
                _AllowSchedule = value
                NotifyPropertyChanged(NameOf(AllowSchedule))
            End If
        End Set
    End Property

    Private _UseOverrideItemAttributes As Boolean
    ''' <summary>
    ''' Neither this flag nor IgnoreSourceItemAttributes is tied, in this class, to whether
    ''' OverrideItemAttributes holds anything.
    ''' </summary>
    Public Property UseOverrideItemAttributes As Boolean
        Get
            Return _UseOverrideItemAttributes
        End Get
        Set(ByVal value As Boolean)
            If Not _UseOverrideItemAttributes.Equals(value) Then
                _UseOverrideItemAttributes = value
                NotifyPropertyChanged(NameOf(UseOverrideItemAttributes))
            End If
        End Set
    End Property

    Private _IgnoreSourceItemAttributes As Boolean
    Public Property IgnoreSourceItemAttributes As Boolean
        Get
            Return _IgnoreSourceItemAttributes
        End Get
        Set(ByVal value As Boolean)
            If Not _IgnoreSourceItemAttributes.Equals(value) Then
                _IgnoreSourceItemAttributes = value
                NotifyPropertyChanged(NameOf(IgnoreSourceItemAttributes))
            End If
        End Set
    End Property
    ''' <summary>
    ''' Starts as an empty list. If Nothing is assigned later, for example from a JSON null, the
    ''' next read replaces it with a fresh empty list, so the getter never returns Nothing.
    ''' </summary>
    Private _OverrideItemAttributes As List(Of ItemAttribute) = New List(Of ItemAttribute)
    Public Property OverrideItemAttributes As List(Of ItemAttribute)
        Get
            If _OverrideItemAttributes Is Nothing Then _OverrideItemAttributes = New List(Of ItemAttribute)
            Return _OverrideItemAttributes
        End Get
        Set(ByVal value As List(Of ItemAttribute))
            ' List Equals is reference equality. Assigning a different list with the same items
            ' still notifies, and adding or removing items on the current list raises nothing.
            If _OverrideItemAttributes Is Nothing OrElse Not _OverrideItemAttributes.Equals(value) Then
                _OverrideItemAttributes = value
                NotifyPropertyChanged(NameOf(OverrideItemAttributes))
            End If
        End Set
    End Property
    ''' <summary>
    ''' required to prevent serialization of unused panel
    ''' </summary>
    Public Function ShouldSerializeOverrideItemAttributes() As Boolean
        ' Json.NET calls ShouldSerialize plus the property name before writing that property.
        ' Reading the field rather than the property avoids creating a list just to check it.
        ' Nothing or an empty list keeps the attribute list out of the file.
        If _OverrideItemAttributes Is Nothing Then Return False
        If _OverrideItemAttributes.Count < 1 Then Return False
        Return True
    End Function

    Dim _RemoveAdvertRequestedPlays As Boolean
    Public Property RemoveAdvertRequestedPlays As Boolean
        Get
            Return _RemoveAdvertRequestedPlays
        End Get
        Set(ByVal value As Boolean)
            If Not _RemoveAdvertRequestedPlays.Equals(value) Then
                _RemoveAdvertRequestedPlays = value
                NotifyPropertyChanged(NameOf(RemoveAdvertRequestedPlays))
            End If
        End Set
    End Property

    Dim _PreventTimeStretching As Boolean
    Public Property PreventTimeStretching As Boolean
        Get
            Return _PreventTimeStretching
        End Get
        Set(ByVal value As Boolean)
            If Not _PreventTimeStretching.Equals(value) Then
                _PreventTimeStretching = value
                NotifyPropertyChanged(NameOf(PreventTimeStretching))
            End If
        End Set
    End Property

    ''' <summary>
    ''' appears to do very little: see IsEnabled property on ImportGroup
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Dim _NotificationsEnabled As Boolean = False
    ''' <summary>
    ''' Defaults to False. It is a plain stored flag that no other property here reads.
    ''' </summary>
    Public Property NotificationsEnabled As Boolean
        Get
            Return _NotificationsEnabled
        End Get
        Set(ByVal value As Boolean)
            If Not _NotificationsEnabled.Equals(value) Then
                _NotificationsEnabled = value
                NotifyPropertyChanged(NameOf(NotificationsEnabled))
            End If
        End Set
    End Property
End Class
End Namespace
