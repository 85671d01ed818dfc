Imports System.ComponentModel
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Runtime.Serialization
Imports GaldeLio.Common5
Imports GaldeLio.Common5.DispatchService
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadCore5.ModCoreShared
Imports GaldeLio.MyriadDatabaseCore5.Notifications
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.ImporterSettings
Imports GaldeLio.Multimedia5
Imports FluentFTP
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Data.Common
Imports GaldeLio.MyriadCore5
Imports CsvHelper.Configuration
Imports System.Text.RegularExpressions
Imports GaldeLio.MyriadDatabaseCore5.Notifications.ChannelBase
Imports System.Net
Imports GaldeLio.MyriadDatabaseCore5.MyriadMedia
Imports System.Globalization
Imports System.Security.Cryptography

Namespace ImporterGroups

    ''' <summary>
    ''' One instance per configured group. It implements both IProgress interfaces so the group
    ''' itself can be handed as the progress sink: FluentFTP downloads report FtpProgress and the
    ''' HTTP download loop reports a Single percentage. Both reports land in
    ''' Progress.CurrentActionProgress.
    ''' </summary>
    Public Class ImporterGroup
        Implements IProgress(Of FtpProgress)
        Implements IProgress(Of Single)
        Implements INotifyPropertyChanged
        Implements IDisposable

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Raised synchronously on whichever thread changes the property; background checks and the
        ''' notification task can therefore raise it off the UI thread. Setters call it only when
        ''' the value really changes, and some setters also raise it for dependent read-only
        ''' properties.
        ''' </summary>
        Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        ''' <summary>
        ''' One record per FTP file already processed: the host-prefixed remote path and the server
        ''' modified time seen when it was imported. WriteDALFile persists each record as one
        ''' "path|time" line and ReadDALFile loads them back.
        ''' </summary>
        Private Class DALEntry
            Public Filepath As String
            Public LastModifed As DateTime
        End Class

        ''' <summary>
        ''' Used only by OnCounterCompleted for the daily and hourly check types. A failed scheduled
        ''' check is retried up to 24 times, 5 seconds apart, so about two minutes of retries before
        ''' the group returns to its normal schedule.
        ''' </summary>
        Public Const RETRY_LIMIT = 24
        Public Const RETRY_WAIT = 5
        ''' <summary>
        ''' Equal to Int32.MaxValue (2,147,483,647 bytes). An HTTP response whose ContentLength
        ''' exceeds it is refused before any bytes are written. A ContentLength of -1, sent when the
        ''' server gives no length, passes this test.
        ''' </summary>
        Public Const MAX_FILE_SIZE = 2147483647
        Public Const FTP_RETRY = 10

        ''' <summary>
        ''' Receives one TrackEvent and one AppCenterTrackEvent call per attempted import, carrying
        ''' the settings dictionary from GetMetricsProperties and the result metric.
        ''' </summary>
        Private ReadOnly _ObjectWatcher As New ObjectWatcher(Me)

        Private ReadOnly _MyriadDatabase As MyriadDatabase
        ''' <summary>
        ''' The database supplies file locations, media access, persistent storage for the
        ''' last-checked and last-import values, and the notification manager. Field initialisers
        ''' run before this body, so the Countdown created at the _Counter declaration is replaced
        ''' here by one constructed with 50. That replacement is the instance InitialiseGroup wires
        ''' up and Dispose releases.
        ''' </summary>
        Public Sub New(ByVal database As MyriadDatabase)
            _MyriadDatabase = database
            _Counter = New Countdown(50)
        End Sub

        Private disposedValue As Boolean

        ''' <summary>
        ''' Standard dispose pattern; the Countdown is the only resource released. disposedValue
        ''' makes repeated Dispose calls do nothing after the first.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not disposedValue Then
                If disposing Then
                    _Counter?.Dispose()
                End If
                disposedValue = True
            End If
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in 'Dispose(disposing As Boolean)' above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' Set by InitialiseGroup to a file in the media folder named from the database name and
        ''' Reference padded to two digits; e.g. database "Main" with Reference 3 gives
        ''' "IG-Main-03.dal". Nothing reads or writes the list file before that call.
        ''' </summary>
        Private _DALFilePath As String

        ''' <summary>
        ''' In-memory copy of the list file. Lookups in UpdateDALList and FileIsInDALAndUpToDate
        ''' match paths case-insensitively, so at most one entry exists per path regardless of
        ''' casing.
        ''' </summary>
        Private ReadOnly _DALFileList As New List(Of DALEntry)

        ''' <summary>
        ''' An arbitrary reference to distinquish between the Groups being used. Doesn't need to be unique, but normally would be.
        ''' </summary>
        ''' <returns></returns>
        Public Property Reference As Integer
            Get
                ' Reference is reused widely: in the list-file name, the HTTP temporary file name,
                ' GetLogPath, the storage calls for last-checked and last-import values, and the
                ' key passed when sending notifications.
                Return _Reference
            End Get
            Set(value As Integer)
                If Not _Reference.Equals(value) Then
                    _Reference = value
                    NotifyPropertyChanged(NameOf(Reference))
                End If
            End Set
        End Property
        Private _Reference As Integer

        Public Property GroupName As String
            Get
                ' Reading the name has a side effect: a null or whitespace name is replaced by the
                ' default and stored, without raising PropertyChanged. Every log item and
                ' notification therefore carries a non-empty group name.
                If String.IsNullOrWhiteSpace(_GroupName) Then _GroupName = "My Group"
                Return _GroupName
            End Get
            Set(value As String)
                ' The null test comes first because calling Equals on Nothing would throw. When
                ' the field is Nothing, any assignment counts as a change and raises the event,
                ' even an assignment of Nothing.
                If _GroupName Is Nothing OrElse Not _GroupName.Equals(value) Then
                    _GroupName = value
                    NotifyPropertyChanged(NameOf(GroupName))
                End If
            End Set
        End Property
        Private _GroupName As String

        Public Property IsEnabled As Boolean
            Get
                Return _IsEnabled
            End Get
            Set(value As Boolean)
                If Not _IsEnabled.Equals(value) Then
                    _IsEnabled = value
                    ' Re-enabling recomputes the countdown from now, so a daily or hourly group
                    ' aims at its next slot rather than a stale duration. Disabling does not stop
                    ' the counter; OnCounterCompleted then only reschedules without checking.
                    If _IsEnabled Then
                        SetCountdownDuration()
                    End If
                    NotifyPropertyChanged(NameOf(IsEnabled))
                End If
            End Set
        End Property
        Private _IsEnabled As Boolean = True

        Public Property LocationID As Integer
            Get
                Return _LocationID
            End Get
            Set(value As Integer)
                If Not _LocationID.Equals(value) Then
                    _LocationID = value
                    NotifyPropertyChanged(NameOf(LocationID))
                End If
            End Set
        End Property
        Private _LocationID As Integer

        Public Property LastModifiedDateUtc As DateTime
            Get
                Return _LastModifiedDateUtc
            End Get
            Set(value As DateTime)
                If Not _LastModifiedDateUtc.Equals(value) Then
                    _LastModifiedDateUtc = value
                    NotifyPropertyChanged(NameOf(LastModifiedDateUtc))
                End If
            End Set
        End Property
        Private _LastModifiedDateUtc As DateTime

        ''' <summary>
        ''' Set after every timed or manual check, whether or not it succeeded, and persisted
        ''' through ImporterGroupStorage.
        ''' </summary>
        Public Property LastCheckedDateUtc As DateTime
            Get
                Return _LastCheckedDateUtc
            End Get
            Set(value As DateTime)
                If Not _LastCheckedDateUtc.Equals(value) Then
                    _LastCheckedDateUtc = value
                    NotifyPropertyChanged(NameOf(LastCheckedDateUtc))
                End If
            End Set
        End Property
        Private _LastCheckedDateUtc As DateTime

        Public Property LastSuccessfulImportDateUtc As DateTime
            Get
                Return _LastSuccessfulImportDateUtc
            End Get
            Set(value As DateTime)
                ' The two read-only properties derive from this field, so bound views are told to
                ' refresh them together with it.
                If Not _LastSuccessfulImportDateUtc.Equals(value) Then
                    _LastSuccessfulImportDateUtc = value
                    NotifyPropertyChanged(NameOf(LastSuccessfulImportDateUtc))
                    NotifyPropertyChanged(NameOf(LastSuccessfulImportDateLocal))
                    NotifyPropertyChanged(NameOf(HasLastSuccessfulImportDate))
                End If
            End Set
        End Property
        Private _LastSuccessfulImportDateUtc As DateTime

        Public ReadOnly Property HasLastSuccessfulImportDate As Boolean
            Get
                ' A time-only VB date literal falls on the minimum date, so it equals the default
                ' DateTime. The property is therefore False until an import has succeeded or a
                ' stored value has been loaded.
                Return _LastSuccessfulImportDateUtc <> #12:00:00 AM#
            End Get
        End Property

        Public ReadOnly Property LastSuccessfulImportDateLocal As DateTime
            Get
                Return LastSuccessfulImportDateUtc.ToLocalTime
            End Get
        End Property

        ''' <summary>
        ''' Feeds the range hunt in CheckForNewFilesToImportAsync. When overwriting is allowed, the
        ''' next import targets the ID after this one, so a group cycles through its range.
        ''' </summary>
        Public Property LastSuccessfulImportMediaId As Integer
            Get
                Return _LastSuccessfulImportMediaId
            End Get
            Set(value As Integer)
                If Not _LastSuccessfulImportMediaId.Equals(value) Then
                    _LastSuccessfulImportMediaId = value
                    NotifyPropertyChanged(NameOf(LastSuccessfulImportMediaId))
                End If
            End Set
        End Property
        Private _LastSuccessfulImportMediaId As Integer

        ''' <summary>
        ''' Display text for the countdown. OnCounterSecondChanged refreshes it every second, and
        ''' CheckForNewFilesToImportAsync sets it to "Now" while a check runs.
        ''' </summary>
        Public Property TimeToNextCheck As String
            Get
                Return _TimeToNextCheck
            End Get
            Set(value As String)
                If _TimeToNextCheck Is Nothing OrElse Not _TimeToNextCheck.Equals(value) Then
                    _TimeToNextCheck = value
                    NotifyPropertyChanged(NameOf(TimeToNextCheck))
                End If
            End Set
        End Property
        Private _TimeToNextCheck As String = ""

        ''' <summary>
        ''' Declared WithEvents so the Handles clause below forwards its changes. Assigning a new
        ''' object through the Settings property detaches the handler from the old object and
        ''' attaches it to the new one.
        ''' </summary>
        Private WithEvents _Settings As New GroupSettings()
        Public Event SettingsPropertyChanged As EventHandler(Of PropertyChangedEventArgs)

        ''' <summary>
        ''' Keeps the original sender, so subscribers see the GroupSettings object that changed
        ''' rather than this group.
        ''' </summary>
        Private Sub _Settings_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _Settings.PropertyChanged
            RaiseEvent SettingsPropertyChanged(sender, e)
        End Sub

        Public Property Settings As GroupSettings
            Get
                Return _Settings
            End Get
            Set(value As GroupSettings)
                If _Settings Is Nothing OrElse Not _Settings.Equals(value) Then
                    _Settings = value
                    NotifyPropertyChanged(NameOf(Settings))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Converts the older single override category number into an equivalent item attribute. It
        ''' only acts when no attribute overrides exist yet, so a second call changes nothing.
        ''' Example: UseOverrideCategoryNumber True with number 7 becomes one Category attribute for
        ''' station 0, index 1, number 7; attribute overrides are switched on and the old fields are
        ''' cleared.
        ''' </summary>
        Friend Sub ImportLegacyCategorySettings()
            If Settings Is Nothing Then Exit Sub
            With Settings
                If .UseOverrideCategoryNumber AndAlso .OverrideItemAttributes.Count = 0 Then
                    .OverrideItemAttributes.Add(New ItemAttribute(0, AttributeTypeInfo.AttributesTypeEnum.Category, 1, .OverrideCategoryNumber))
                    .UseOverrideItemAttributes = True
                    .UseOverrideCategoryNumber = False
                    .OverrideCategoryNumber = 0
                End If
            End With
        End Sub

        Public Property NotificationSubscriptions As List(Of Subscription)
            Get
                Return _NotificationSubscriptions
            End Get
            Set(value As List(Of Subscription))
                If _NotificationSubscriptions Is Nothing OrElse Not _NotificationSubscriptions.Equals(value) Then
                    _NotificationSubscriptions = value
                    NotifyPropertyChanged(NameOf(NotificationSubscriptions))
                End If
            End Set
        End Property
        Private _NotificationSubscriptions As List(Of Subscription)

        ''' <summary>
        ''' Set to Started by InitialiseGroup and to Stopped by ShutdownGroup. Checks set
        ''' SourceIsInvalid when the folder path is unusable or no extensions are configured, and
        ''' SourceIsUnavailable when a valid folder is missing.
        ''' </summary>
        Public Property Status As StatusEnum
            Get
                Return _Status
            End Get
            Set(value As StatusEnum)
                If Not _Status.Equals(value) Then
                    _Status = value
                    NotifyPropertyChanged(NameOf(Status))
                End If
            End Set
        End Property
        Private _Status As StatusEnum = StatusEnum.Stopped

        Public Enum StatusEnum
            Stopped
            Started
            SourceIsInvalid
            SourceIsUnavailable
        End Enum

        Friend Enum EmailStatusReasonEnum
            Success = 0
            Failed = 1
            Retryable = 2
        End Enum

        ''' <summary>
        ''' A fresh ProgressClass is created for each phase (listing, downloading, deleting,
        ''' importing) and set back to Nothing between phases. The two Report methods write to it
        ''' only while it exists.
        ''' </summary>
        Public Property Progress As ProgressClass
            Get
                Return _Progress
            End Get
            Set(value As ProgressClass)
                If _Progress Is Nothing OrElse Not _Progress.Equals(value) Then
                    _Progress = value
                    NotifyPropertyChanged(NameOf(Progress))
                End If
            End Set
        End Property
        Private _Progress As ProgressClass

        ''' <summary>
        ''' Passed to CanEditMediaItem before each import; the user's edit rights decide whether the
        ''' destination item may be replaced.
        ''' </summary>
        Public ApplicationUser As MyriadUser

        ''' <summary>
        ''' Counts consecutive failed scheduled checks. It goes back to zero after a successful
        ''' check or once RETRY_LIMIT is exceeded.
        ''' </summary>
        Private _RetryAttempts As Integer

        ''' <summary>
        ''' Returns False only when there are no Settings. The order matters: the list file is
        ''' located and loaded before the counter starts, so the first FTP check can skip unchanged
        ''' files. Logging is configured before the first AddToLog. Handlers are attached before the
        ''' duration is computed and the counter started.
        ''' </summary>
        Public Function InitialiseGroup(ByVal logPath As String, ByVal silentMode As Boolean) As Boolean
            ___BRDebug.EnterMethod()

            If Settings Is Nothing Then Return False

            With Settings
                Dim msg As String = $"Starting Group '{GroupName}'"
                ___BRDebug.Append(msg)

                _DALFilePath = Path.Combine(_MyriadDatabase.FileLocations.Media, $"IG-{_MyriadDatabase.DatabaseName}-{Reference:D2}.dal")
                ReadDALFile()

                ' The log file flags are combined bitwise, giving per-day files that are indexed
                ' uniquely and include the computer name.
                Logging.SetupLogging(logPath, Nothing, AppLog.FileFlags.UseUniqueFileIndex Or AppLog.FileFlags.UseFilePerDay Or AppLog.FileFlags.UseComputerName, silentMode)

                ' These events have no Handles clauses, so they are wired explicitly here.
                ' ShutdownGroup removes the same delegates.
                AddHandler _Counter.CountdownCompleted, AddressOf OnCounterCompleted
                AddHandler _Counter.SecondChanged, AddressOf OnCounterSecondChanged
                SetCountdownDuration()
                _Counter.Start()

                Status = StatusEnum.Started
                AddToLog("Initialise")
            End With

            ___BRDebug.ExitMethod()
            Return True
        End Function

        ''' <summary>
        ''' The handlers are removed before the counter stops, so this counter triggers no further
        ''' check or time-text update. Counter settings and the list file are left as they are for a
        ''' later InitialiseGroup.
        ''' </summary>
        Public Sub ShutdownGroup()
            ___BRDebug.EnterMethod()

            RemoveHandler _Counter.CountdownCompleted, AddressOf OnCounterCompleted
            RemoveHandler _Counter.SecondChanged, AddressOf OnCounterSecondChanged
            _Counter?.Stop()
            Status = StatusEnum.Stopped
            AddToLog("Shutdown")

            ___BRDebug.ExitMethod()
        End Sub

#Region "DAL File Handling"

        ''' <summary>
        ''' Rebuilds the in-memory list from disk, one entry per "path|time" line. A line without a
        ''' pipe throws on index 1 and is skipped by the empty Catch. A line whose time does not
        ''' parse is also skipped. A missing file simply leaves the list empty.
        ''' </summary>
        Private Sub ReadDALFile()
            _DALFileList.Clear()
            If Not File.Exists(_DALFilePath) Then Exit Sub
            Dim lines = File.ReadAllLines(_DALFilePath)
            For Each line In lines
                Try
                    Dim splitLine = Split(line, "|")
                    Dim fileDate As DateTime
                    If DateTime.TryParse(splitLine(1), fileDate) Then
                        Dim thisEntry As New DALEntry With {
                            .Filepath = splitLine(0),
                            .LastModifed = fileDate
                        }
                        _DALFileList.Add(thisEntry)
                    End If
                Catch ex As Exception

                End Try
            Next
        End Sub

        ''' <summary>
        ''' Rewrites the whole file on every call, writing times in round-trip "o" format so
        ''' ReadDALFile can parse them back. A write failure is only logged to debug output, so the
        ''' in-memory list can then be ahead of the file.
        ''' </summary>
        Private Sub WriteDALFile()
            Dim sb As New Text.StringBuilder
            For Each entry In _DALFileList
                sb.AppendLine(entry.Filepath & "|" & entry.LastModifed.ToString("o"))
            Next
            Try
                File.WriteAllText(_DALFilePath, sb.ToString)
            Catch ex As Exception
                ___BRDebug.Append(5, $"Failed to write DAL File: {ex.Message}")
            End Try

        End Sub

        ''' <summary>
        ''' Insert-or-update keyed on the path, matched case-insensitively. The file is written
        ''' after every single update, so files imported before a crash are not downloaded again
        ''' after restart.
        ''' </summary>
        Private Sub UpdateDALList(ByVal filepath As String, ByVal lastModified As DateTime)
            Dim thisEntry = _DALFileList.Where(Function(f) f.Filepath.Equals(filepath, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault
            If thisEntry Is Nothing Then
                thisEntry = New DALEntry
                _DALFileList.Add(thisEntry)
            End If
            thisEntry.Filepath = filepath
            thisEntry.LastModifed = lastModified
            WriteDALFile()
        End Sub

#End Region

#Region "Counter"

        Private WithEvents _Counter As Countdown = New Countdown()

        ''' <summary>
        ''' Runs once per second while counting. The remaining time passes through RoundUpToSecond
        ''' before TrimmedTime formats it with the minutes-and-seconds option.
        ''' </summary>
        Private Sub OnCounterSecondChanged(sender As Object, e As EventArgs)
            TimeToNextCheck = TrimmedTime(RoundUpToSecond(_Counter.TimeRemaining), TrimTimeParts.LMinsSecs)
        End Sub

        ''' <summary>
        ''' Chooses the next duration from the check type. Periodic uses the fixed interval. Daily
        ''' aims at today's check time, or tomorrow's once today's has passed. Hourly aims at the
        ''' offset within this hour, or the next hour. Check types not listed leave the duration
        ''' unchanged, and any exception is reported while the previous duration is kept.
        ''' </summary>
        Private Sub SetCountdownDuration()
            Try
                If _Counter Is Nothing Then Return
                Select Case Settings.CheckType
                    Case GroupSettings.CheckTypeEnum.Periodic
                        _Counter.CountdownDuration = Settings.CheckInterval
                    Case GroupSettings.CheckTypeEnum.SpecificTimeDaily
                        ' Example: at 14:30 with a daily time of 09:00, the time has passed, so
                        ' the duration is tomorrow 00:00 + 9h - now = 18h30m. At 08:15 the else
                        ' branch gives 45 minutes. At exactly 09:00 the else branch gives zero.
                        If Settings.CheckAtDaily < Now.TimeOfDay Then
                            _Counter.CountdownDuration = Now.Date.AddDays(1) + Settings.CheckAtDaily - Now
                        Else
                            _Counter.CountdownDuration = Settings.CheckAtDaily - Now.TimeOfDay
                        End If
                    Case GroupSettings.CheckTypeEnum.SpecificTimeHourly
                        ' Example with an hourly offset of 15 minutes: at 10:05 the duration is
                        ' 10:15 - now = 10 minutes; at 10:20 it is 11:00 + 15m - now = 55 minutes.
                        ' The comparison ignores milliseconds, but the subtraction from Now
                        ' includes them.
                        Dim startOfHour As Date = Now.Date.AddHours(Now.Hour)
                        If New TimeSpan(0, Now.Minute, Now.Second) < Settings.CheckAtHourly Then
                            _Counter.CountdownDuration = startOfHour.Add(Settings.CheckAtHourly) - Now
                        Else
                            _Counter.CountdownDuration = startOfHour.AddHours(1).Add(Settings.CheckAtHourly) - Now
                        End If
                End Select

            Catch ex As Exception
                ___BRDebug.ReportError("setting the countdown timer until the next check", ex, False)
            End Try
        End Sub

#End Region

#Region "Check Now"

        ''' <summary>
        ''' Excluded from data-contract serialisation. Whether it can execute follows
        ''' _CheckingInProgress, and the CheckingInProgress setter refreshes that state.
        ''' </summary>
        <IgnoreDataMember>
        Public ReadOnly Property CheckNowCommand As New Prism.Commands.DelegateCommand(AddressOf ExecuteCheckNowAsync, AddressOf CanExecuteCheckNow)

        ''' <summary>
        ''' Async Sub bound to the command, so nothing awaits it; all errors from the check are
        ''' caught and logged here. The counter is stopped for the duration and restarted with a
        ''' freshly computed duration, so the next timed check is measured from the end of this
        ''' manual one. Unlike OnCounterCompleted, the result is ignored and no retry is scheduled.
        ''' </summary>
        Private Async Sub ExecuteCheckNowAsync()

            _Counter.Stop()
            Try
                Await CheckForNewFilesToImportAsync()
            Catch ex As Exception
                AddToLog($"Error detected while checking files: {If(ex.InnerException?.Message, ex.Message)}")
            End Try

            ' Cleared here as well because an exception from the check leaves CheckingInProgress
            ' True and the last Progress object in place.
            Progress = Nothing
            CheckingInProgress = False

            LastCheckedDateUtc = DateTime.UtcNow
            ' The storage write is not awaited, so the counter restarts without waiting for it to
            ' complete.
            _MyriadDatabase.ImporterGroupStorage.WriteImporterLastCheckedAsync(Reference, LastCheckedDateUtc, True)

            SetCountdownDuration()
            _Counter.Start()

        End Sub

        Private Function CanExecuteCheckNow() As Boolean
            Return Not _CheckingInProgress
        End Function

#End Region

        ''' <summary>
        ''' Only this class sets it. Re-evaluating the command goes through the DispatchService
        ''' Invoke helper, because checks change this flag from whatever thread the async
        ''' continuation runs on. TimeToNextCheck is also re-announced so its display can follow the
        ''' checking state.
        ''' </summary>
        Public Property CheckingInProgress As Boolean
            Get
                Return _CheckingInProgress
            End Get
            Private Set(value As Boolean)
                If Not _CheckingInProgress.Equals(value) Then
                    _CheckingInProgress = value
                    Global.GaldeLio.SmoothStream5.DispatchService.Invoke(Sub() CheckNowCommand.RaiseCanExecuteChanged())
                    NotifyPropertyChanged(NameOf(CheckingInProgress))
                    NotifyPropertyChanged(NameOf(TimeToNextCheck))
                End If
            End Set
        End Property
        Private _CheckingInProgress As Boolean

        ''' <summary>
        ''' FluentFTP reports download progress as a percentage, which is copied straight into the
        ''' current action progress.
        ''' </summary>
        Public Sub Report(value As FluentFTP.FtpProgress) Implements IProgress(Of FtpProgress).Report
            If Progress IsNot Nothing Then
                Progress.CurrentActionProgress = value.Progress
            End If
        End Sub

        ''' <summary>
        ''' Used by the HTTP download loop, which reports 0-100 percentages as Single.
        ''' </summary>
        Public Sub Report(value As Single) Implements IProgress(Of Single).Report
            If Progress IsNot Nothing Then
                Progress.CurrentActionProgress = CDbl(value)
            End If
        End Sub

        ''' <summary>
        ''' True only when the file is listed and its recorded time is at least the server's time.
        ''' Example: recorded 10:00 and server 10:00 means skip; server 10:05 means download again.
        ''' A file not in the list always returns False.
        ''' </summary>
        Private Function FileIsInDALAndUpToDate(ByVal filename As String, ByVal fileLastModifiedUtc As DateTime) As Boolean
            Dim foundFile As Boolean = False
            Dim thisEntry = _DALFileList.Where(Function(f) f.Filepath.Equals(filename, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault
            If thisEntry IsNot Nothing Then
                ' If entry is newer or same as the one we have, return true;
                If thisEntry.LastModifed >= fileLastModifiedUtc Then
                    foundFile = True
                End If
            End If
            Return foundFile
        End Function

        ''' <summary>
        ''' FluentFTP trace output is forwarded to the debug log at level 5, prefixed with the trace
        ''' level.
        ''' </summary>
        Private Sub OnFtpLogEvent(arg1 As FtpTraceLevel, arg2 As String)
            ___BRDebug.Append(5, $"{arg1.ToString}: {arg2}")
        End Sub

        ''' <summary>
        ''' Returns -1 when digits are present but do not convert to an Integer, and the caller
        ''' skips such files. When no digits are present it returns 0 (plus any offset), and the
        ''' caller then chooses an ID by range instead. Example: "01234_Song 2.mp3" with stripping
        ''' off becomes "01234      2", the first field "01234" gives 1234, and an offset of 1000
        ''' makes 2234.
        ''' </summary>
        Friend Function ResolveMediaIdFromFilename(filename As String) As Integer
            Dim thisHDRef As Integer = 0
            With _Settings

                Dim justFilename As String = IO.Path.GetFileNameWithoutExtension(filename)
                ' Removes a fixed prefix before any digits are read; e.g. skipping 2 turns
                ' "AB01234" into "01234". A name no longer than the skip count becomes empty and
                ' yields 0. Both operands of the non-short-circuit And are always evaluated.
                If .UseSkipFilenameChars And .SkipFilenameChars > 0 Then
                    If justFilename.Length > .SkipFilenameChars Then
                        justFilename = justFilename.Substring(.SkipFilenameChars)
                    Else
                        justFilename = ""
                    End If
                End If

                ' Stripping joins every digit in the name: "01234_Song 2" gives "012342", which is
                ' 12342. A very long digit run overflows CInt, which lands in the Catch and
                ' returns -1.
                If .StripNonNumericChars Then
                    Dim numString = Regex.Replace(justFilename, "[^\d]", "")
                    If numString > "" Then
                        Try
                            thisHDRef = CInt(Val(numString))
                        Catch ex As Exception
                            ___BRDebug.Append("filename '" & filename & "' does not start with a valid Media Id:" & .SpecificMediaId)
                            AddToLog($"Couldn't find a valid Media Id at the start of the filename '{filename}'")
                            Return -1
                        End Try
                    End If
                Else
                    ' Without stripping, non-digits become spaces and only the first
                    ' space-separated field is kept, so later numbers in the title are ignored. A
                    ' name that starts with non-digits produces leading spaces here, so the skip
                    ' option above is what removes such prefixes.
                    Dim numString = Regex.Replace(justFilename, "[^\d]", " ")
                    If numString > "" Then
                        numString = ParseLine(numString, 0, " ")
                        Try
                            thisHDRef = CInt(Val(numString))
                        Catch ex As Exception
                            ___BRDebug.Append("filename '" & filename & "' does not start with a valid Media Id:" & .SpecificMediaId)
                            AddToLog($"Couldn't find a valid Media Id at the start of the filename '{filename}'")
                            Return -1
                        End Try
                    End If
                End If

                ' Apply offset if required
                If .UseOffsetMediaId Then
                    thisHDRef += .OffsetMediaId
                End If

            End With

            Return thisHDRef
        End Function

        ''' <summary>
        ''' Copies the current item's descriptive fields into the Force values of the import so the
        ''' new file keeps them. Only the first artist survives, nullable dates are converted to
        ''' UTC, and attributes are copied into a new list. Callers run this before SetOverrides, so
        ''' a group override replaces a preserved value wherever both apply.
        ''' </summary>
        Private Sub PreserveExistingDetails(fileSettings As ImportFileSettings, ByVal currentMediaItem As MediaItem)
            ___BRDebug.EnterMethod()

            With fileSettings
                .ForceItemTitle = currentMediaItem.ItemTitle
                If currentMediaItem.Artists.Count > 0 Then
                    .ForceFirstArtistName = currentMediaItem.Artists.FirstOrDefault.ArtistName
                End If
                .ForceItemDescription = currentMediaItem.ItemDescription
                .ForceDisplayAs = currentMediaItem.DisplayAs
                .ForceDisplayBy = currentMediaItem.DisplayBy
                .ForceBackColor = currentMediaItem.BackColor
                .ForceTextColor = currentMediaItem.TextColor
                .ForceItemType = currentMediaItem.ItemType
                If currentMediaItem.ItemAttributes IsNot Nothing AndAlso currentMediaItem.ItemAttributes.Count > 0 Then
                    .ForceAttributes = currentMediaItem.ItemAttributes.ToList
                End If

                If currentMediaItem.FirstReleaseYear.HasValue Then .ForceFirstReleaseYear = currentMediaItem.FirstReleaseYear.Value
                If Not String.IsNullOrWhiteSpace(currentMediaItem.ExternalReference) Then .ForceExternalReference = currentMediaItem.ExternalReference
                If currentMediaItem.StartDateTime.HasValue Then .ForceStartDateUtc = currentMediaItem.StartDateTime.Value.ToUniversalTime
                If currentMediaItem.EndDateTime.HasValue Then .ForceEndDateUtc = currentMediaItem.EndDateTime.Value.ToUniversalTime
                If currentMediaItem.DeleteDateTime.HasValue Then .ForceDeleteDateUtc = currentMediaItem.DeleteDateTime.Value.ToUniversalTime
                .ForceAlbumTitle = currentMediaItem.AlbumTitle

            End With

            ___BRDebug.ExitMethod()
        End Sub

        ''' <summary>
        ''' Keeps only the item type, attributes and scheduling data. When both preserve options are
        ''' on, this runs after PreserveExistingDetails and writes the same type and attributes a
        ''' second time.
        ''' </summary>
        Private Sub PreserveExistingSchedulingDetails(fileSettings As ImportFileSettings, ByVal currentMediaItem As MediaItem)
            ___BRDebug.EnterMethod()

            With fileSettings
                .ForceItemType = currentMediaItem.ItemType
                If currentMediaItem.ItemAttributes IsNot Nothing AndAlso currentMediaItem.ItemAttributes.Count > 0 Then
                    .ForceAttributes = currentMediaItem.ItemAttributes.ToList
                End If

                If currentMediaItem.ItemScheduling IsNot Nothing Then .ForceItemScheduling = currentMediaItem.ItemScheduling
            End With
            ___BRDebug.ExitMethod()
        End Sub

        ''' <summary>
        ''' Applies group overrides onto the import settings; each one is gated by its Use flag.
        ''' Text overrides pass through ProcessOverridesString, so placeholders resolve against this
        ''' file and media ID. Called after any preserve step, so these values win.
        ''' </summary>
        Private Sub SetOverrides(ByVal fileSettings As ImportFileSettings, ByVal filename As String, ByVal mediaId As Integer)
            ___BRDebug.EnterMethod()
            With fileSettings

                If Settings.UseOverrideItemTitle Then .ForceItemTitle = ProcessOverridesString(Settings.OverrideItemTitle, filename, mediaId)
                If Settings.UseOverrideFirstArtistName Then .ForceFirstArtistName = ProcessOverridesString(Settings.OverrideFirstArtistName, filename, mediaId)
                If Settings.UseOverrideItemDescription Then .ForceItemDescription = ProcessOverridesString(Settings.OverrideItemDescription, filename, mediaId)
                If Settings.UseOverrideExternalReference Then .ForceExternalReference = ProcessOverridesString(Settings.OverrideExternalReference, filename, mediaId)
                If Settings.UseOverrideIsSweeper Then .ForceIsSweeper = Settings.OverrideIsSweeper
                If Settings.UseOverrideEnding Then .ForceEnding = Settings.OverrideEnding
                If Settings.UseOverrideCustomColors Then
                    .ForceBackColor = Settings.OverrideBackColor
                    .ForceTextColor = Settings.OverrideTextColor
                End If

                If Settings.UseOverrideIntroStart Then .ForceIntroStart = Settings.OverrideIntroStart
                If Settings.UseOverrideIntroEnd Then .ForceIntroEnd = Settings.OverrideIntroEnd
                ' Absolute sets a fixed extro point. Relative stores a negative offset from the
                ' media end, e.g. a relative setting of 5 seconds becomes -5 seconds. Any other
                ' extro type leaves the extro untouched.
                Select Case Settings.OverrideExtroType
                    Case GroupSettings.OverrideExtroTypeEnum.Absolute
                        .ForceExtro = Settings.OverrideExtroAbsolute
                    Case GroupSettings.OverrideExtroTypeEnum.Relative
                        .ForceExtroOffsetFromMediaEnd = TimeSpan.Zero - Settings.OverrideExtroRelative
                End Select
                ' Both dates are the current UTC time plus the configured days plus the configured
                ' time span, not a time on a calendar day. Example: 7 days and 02:00 gives seven
                ' days and two hours from now.
                If Settings.UseOverrideEndDate Then .ForceEndDateUtc = DateTime.UtcNow.AddDays(Settings.OverrideEndDateDays).Add(Settings.OverrideEndDateTime)
                If Settings.UseOverrideDeleteDate Then .ForceDeleteDateUtc = DateTime.UtcNow.AddDays(Settings.OverrideDeleteDateDays).Add(Settings.OverrideDeleteDateTime)

                'If not a .ZIP file, set the specific media type - otherwise it will be taken from the container file metadata
                If Path.GetExtension(filename).ToLower() <> ".zip" OrElse Settings.ResetTransportFileItemType Then
                    ' Forces the item type to the destination type. Attribute and scheduling
                    ' overrides apply only when that type is Song, Jingle, SFX or Audio.
                    .ForceItemType = CType(Settings.DestinationMediaItemType, MediaItemTypes)
                    Select Case .ForceItemType.Value
                        Case MediaItemTypes.Song, MediaItemTypes.Jingle, MediaItemTypes.SFX, MediaItemTypes.Audio
                            If Settings.UseOverrideItemAttributes Then
                                If Settings.IgnoreSourceItemAttributes Then .IgnoreSourceItemAttributes = True
                                ' Replacing ForceAttributes discards any attributes a preserve
                                ' step copied in, so override attributes replace the item's
                                ' existing attributes rather than merging with them.
                                .ForceAttributes = New List(Of ItemAttribute)
                                ' Attributes - these are a Collection (could be/probably are multiple) so we have to ADD them here. Going to assume that the Group settings are correct
                                If Settings.OverrideItemAttributes.Count = 0 Then
                                    .ForceAttributes.Clear()
                                Else
                                    For Each attrib In Settings.OverrideItemAttributes
                                        ' The new index is the index of the last matching
                                        ' station-and-type entry already in ForceAttributes, plus
                                        ' one. With no match LastOrDefault yields 0, so numbering
                                        ' starts at 1; two Category overrides for the same station
                                        ' get indices 1 and 2.
                                        Dim lastIndex = (From a In .ForceAttributes Where a.StationId = attrib.StationId AndAlso a.AttributeType = attrib.AttributeType Select a.AttributeIndex).LastOrDefault
                                        Dim newAttrib As New ItemAttribute(attrib.StationId, attrib.AttributeType, lastIndex + 1, attrib.AttributeNumber)
                                        .AddForceAttribute(newAttrib)
                                    Next
                                End If
                            End If
                            ' InhibitScheduling and AllowScheduling force the flag either way,
                            ' while UseExisting assigns Nothing instead of a Boolean.
                            Select Case Settings.AllowSchedule
                                Case GroupSettings.AllowScheduleOptionsEnum.InhibitScheduling
                                    .ForceSchedulingInhibited = True
                                Case GroupSettings.AllowScheduleOptionsEnum.AllowScheduling
                                    .ForceSchedulingInhibited = False
                                Case GroupSettings.AllowScheduleOptionsEnum.UseExisting
                                    .ForceSchedulingInhibited = Nothing
                            End Select
                    End Select
                End If
                If Settings.RemoveAdvertRequestedPlays Then .IgnoreSourceItemAdvertLines = True

                If Settings.PreventTimeStretching Then .ForceTimeStretchOption = -1
                If Settings.GenerateRemotePreviews Then .ForceGenerateRemotePreviews = True
            End With
            ___BRDebug.ExitMethod()
        End Sub

        ''' <summary>
        ''' Replaces placeholders case-insensitively, so "&lt;mediaid&gt;" works as well as
        ''' "&lt;MEDIAID&gt;". None of the tokens is a prefix of another because each includes its
        ''' closing "&gt;", so the order of replacements does not matter. Example:
        ''' "&lt;FILETITLE&gt; (&lt;MEDIAID&gt;)" with "C:\in\News.mp3" and 1234 gives "News
        ''' (1234)". A null template returns an empty string.
        ''' </summary>
        Private Function ProcessOverridesString(ByVal source As String, ByVal filename As String, ByVal mediaId As Integer) As String
            If source Is Nothing Then Return ""

            ' Date and time tokens use the current culture's short date, long time and "G"
            ' formats. The XML variants use XmlConvert so the text carries a local or UTC offset.
            Dim result = Replace(source, "<CURRENTDATE>", DateTime.Now.ToShortDateString, Compare:=CompareMethod.Text)
            result = Replace(result, "<CURRENTTIME>", DateTime.Now.ToLongTimeString, Compare:=CompareMethod.Text)
            result = Replace(result, "<CURRENTDATETIME>", DateTime.Now.ToString("G"), Compare:=CompareMethod.Text)
            result = Replace(result, "<CURRENTDATETIMEXML>", XmlConvert.ToString(DateTime.Now, XmlDateTimeSerializationMode.Local), Compare:=CompareMethod.Text)
            result = Replace(result, "<CURRENTUTCDATETIME>", DateTime.UtcNow.ToString("G"), Compare:=CompareMethod.Text)
            result = Replace(result, "<CURRENTUTCDATETIMEXML>", XmlConvert.ToString(DateTime.UtcNow, XmlDateTimeSerializationMode.Utc), Compare:=CompareMethod.Text)
            result = Replace(result, "<COMPUTERNAME>", Environment.MachineName, Compare:=CompareMethod.Text)

            If String.IsNullOrWhiteSpace(filename) Then
                filename = ""
            End If

            ' File tokens derive from the same path: the full name, the name with extension, the
            ' name without extension, the extension with its dot, and the absolute path.
            result = Replace(result, "<FILEFULLNAME>", filename, Compare:=CompareMethod.Text)
            result = Replace(result, "<FILENAME>", Path.GetFileName(filename), Compare:=CompareMethod.Text)
            result = Replace(result, "<FILETITLE>", Path.GetFileNameWithoutExtension(filename), Compare:=CompareMethod.Text)
            result = Replace(result, "<FILEEXTENSION>", Path.GetExtension(filename), Compare:=CompareMethod.Text)
            result = Replace(result, "<FILEPATH>", Path.GetFullPath(filename), Compare:=CompareMethod.Text)

            ' The Integer is converted to text implicitly. When called with 0 during the external
            ' reference lookup, <MEDIAID> becomes "0" because the ID is not known yet.
            result = Replace(result, "<MEDIAID>", mediaId, Compare:=CompareMethod.Text)

            Return result
        End Function

        ''' <summary>
        ''' Collects eight settings as strings so every telemetry event can be grouped by source,
        ''' selection, destination and overwrite configuration.
        ''' </summary>
        Private Function GetMetricsProperties() As Dictionary(Of String, String)
            With Settings
                Dim properties As New Dictionary(Of String, String) From {
                    {"SourceType", .SourceType.ToString},
                    {"SourceFileSelectionType", .SourceFileSelectionType.ToString},
                    {"SourceFilenameExtensions", .SourceFilenameExtensions.ToString},
                    {"PostImportAction", .PostImportAction.ToString},
                    {"MoveFileOnFailure", .MoveFileOnFailure.ToString},
                    {"DestinationMediaItemType", .DestinationMediaItemType.ToString},
                    {"DestinationMediaRangeType", .DestinationMediaRangeType.ToString},
                    {"OverwriteDestination", .OverwriteDestination.ToString}
                }
                Return properties
            End With
        End Function

        ''' <summary>
        ''' Describes one candidate file. AbsoluteOriginalPath holds the local full path for folder
        ''' sources, host plus remote path with no scheme for FTP, and the URL for HTTP. LocalPath
        ''' is set only after a download and is deleted at the end of the check. LastModified is
        ''' filled only in FTP new-or-changed mode.
        ''' </summary>
        Private Class FileInformation
            Public Property Name As String
            Public Property AbsoluteOriginalPath As String
            Public Property CueFileName As String

            Public ReadOnly Property RelativeOriginalPath As String
                Get
                    ' Rebuilds a URI from the host-prefixed path to recover the server path; e.g.
                    ' "host/in/a.mp3" gives "/in/a.mp3", the form FluentFTP expects for download
                    ' and delete.
                    Return New System.Uri("ftp://" & AbsoluteOriginalPath).LocalPath
                End Get
            End Property
            Public Property CueFileAbsoluteOriginalPath As String
            Public ReadOnly Property CueRelativeOriginalPath As String
                Get
                    Return New System.Uri("ftp://" & CueFileAbsoluteOriginalPath).LocalPath
                End Get
            End Property
            Public Property LocalPath As String
            Public Property LastModified As DateTime

            Public Overrides Function ToString() As String
                Return AbsoluteOriginalPath
            End Function
        End Class

        ''' <summary>
        ''' The public parameterless constructor and writable properties allow CsvHelper to build
        ''' instances from CSV rows. Headers are lower-cased for matching, so columns such as
        ''' Filename or MEDIAID map to these properties. OriginalLocation is empty for plain folder
        ''' imports; otherwise it names delivered copies and becomes the forced original media
        ''' location.
        ''' </summary>
        Private Class ImportItem
            Public Property Filename As String
            Public Property MediaId As Integer
            Public Property DisplayName As String
            Public Property OriginalLocation As String
            Public Sub New()
            End Sub
            Public Sub New(ByVal itemFilename As String, ByVal itemMediaId As Integer, ByVal itemDisplayName As String)
                Me.Filename = itemFilename
                Me.MediaId = itemMediaId
                Me.DisplayName = itemDisplayName
            End Sub
            Public Sub New(ByVal itemFilename As String, ByVal itemMediaId As Integer, ByVal itemDisplayName As String, ByVal itemOriginalLocation As String)
                Me.New(itemFilename, itemMediaId, itemDisplayName)
                Me.OriginalLocation = itemOriginalLocation
            End Sub

            Public Overrides Function ToString() As String
                Return $"'{Filename}' {MediaId}"
            End Function
        End Class

        Private Async Function GetFtpClientAsync() As Task(Of FtpClient)
            Dim ftpConnection As New FtpClient() With {
                .OnLogEvent = AddressOf OnFtpLogEvent
            }

            If Settings.FtpSourcePath.ToLower.StartsWith("ftps://") AndAlso Settings.FtpPort = 990 Then
                ftpConnection.EncryptionMode = FtpEncryptionMode.Implicit
            ElseIf Settings.FtpSourcePath.ToLower.StartsWith("ftpes://") Then
                ftpConnection.EncryptionMode = FtpEncryptionMode.Explicit
            ElseIf Settings.FtpSourcePath.ToLower.StartsWith("ftps://") Then
                ftpConnection.EncryptionMode = FtpEncryptionMode.Auto
            Else
                ftpConnection.EncryptionMode = FtpEncryptionMode.None
            End If

            ftpConnection.Host = New System.Uri(Settings.FtpSourcePath).Host
            ftpConnection.Port = Settings.FtpPort
            ' The data channel is encrypted whenever the control channel is.
            ftpConnection.DataConnectionEncryption = (ftpConnection.EncryptionMode <> FtpEncryptionMode.None)
            ftpConnection.ValidateAnyCertificate = False

            If Settings.RequiresCredentials Then
                ftpConnection.Credentials = New NetworkCredential(Settings.Username, Settings.Password)
            Else
                ftpConnection.Credentials = New NetworkCredential("Anonymous", "nouser@nouser.com")
            End If

            ' A failed connection disposes the client before rethrowing, so callers receive either
            ' a connected client or an exception.
            Try
                Await ftpConnection.ConnectAsync()
            Catch
                ftpConnection.Dispose()
                Throw
            End Try
            Return ftpConnection
        End Function

        ''' <summary>
        ''' Async Sub handler, so exceptions from the check are caught here. When the group is
        ''' disabled, it only recomputes the duration and returns. Otherwise it stops the counter,
        ''' runs the check, clears progress, decides between a short retry and the normal schedule,
        ''' records the check time and restarts the counter.
        ''' </summary>
        Private Async Sub OnCounterCompleted(sender As Object, e As EventArgs)
            ___BRDebug.EnterMethod(DebugMode.Maximum)

            If Not Me.IsEnabled Then
                SetCountdownDuration()
                ___BRDebug.ExitMethod(DebugMode.Maximum, "Not enabled")
                Exit Sub
            End If

            ___BRDebug.Append("Stopping counter", DebugMode.Maximum)
            _Counter.Stop()

            Dim filesCheckedOK As Boolean
            Dim doRetryCounter As Boolean
            Try
                filesCheckedOK = Await CheckForNewFilesToImportAsync()
            Catch ex As Exception
                AddToLog($"Error detected while checking files: {If(ex.InnerException?.Message, ex.Message)}")
            End Try

            Progress = Nothing
            CheckingInProgress = False

            ' Only daily and hourly groups retry; periodic groups simply wait their interval. The
            ' check also returns False when a folder has no matching files, so in scheduled modes
            ' an empty source triggers the same retry sequence. After 24 retries the 25th failure
            ' resets the count and falls back to the normal schedule.
            If filesCheckedOK Then
                _RetryAttempts = 0
            ElseIf Settings.CheckType = GroupSettings.CheckTypeEnum.SpecificTimeDaily Or Settings.CheckType = GroupSettings.CheckTypeEnum.SpecificTimeHourly Then
                _RetryAttempts += 1
                ___BRDebug.Append($"Incrememented retry to {_RetryAttempts}", DebugMode.Maximum)
                If _RetryAttempts <= RETRY_LIMIT Then
                    AddToLog($"Retry attempt {_RetryAttempts} of {RETRY_LIMIT} in {TimeSpan.FromSeconds(RETRY_WAIT).ToString("mm\:ss")}")
                    ' The duration is set directly, and doRetryCounter stops SetCountdownDuration
                    ' from replacing it with the normal schedule.
                    _Counter.CountdownDuration = TimeSpan.FromSeconds(RETRY_WAIT)
                    doRetryCounter = True
                Else
                    AddToLog($"Reached {_RetryAttempts} of {RETRY_LIMIT}, resetting to zero")
                    _RetryAttempts = 0
                End If
            End If

            If Not doRetryCounter Then
                ___BRDebug.Append("Resetting Countdown duration", DebugMode.Maximum)
                SetCountdownDuration()
            End If

            ' Recorded and persisted, without awaiting, whether the check succeeded or not.
            LastCheckedDateUtc = DateTime.UtcNow
            _MyriadDatabase.ImporterGroupStorage.WriteImporterLastCheckedAsync(Reference, LastCheckedDateUtc, True)

            ___BRDebug.Append("Restarting counter", DebugMode.Maximum)
            _Counter.Start()

            ___BRDebug.ExitMethod(DebugMode.Maximum)
        End Sub

        ''' <summary>
        ''' Returns False when the check cannot start: no settings, source folder invalid or
        ''' missing, listing failed, no files, no extensions configured, or an HTTP error. Returns
        ''' True once the file loop finishes, even if individual imports failed. Early returns clear
        ''' CheckingInProgress themselves, but exceptions such as FTP connection or HTTP request
        ''' failures propagate to the caller, which then resets the flag.
        ''' </summary>
        Private Async Function CheckForNewFilesToImportAsync() As Task(Of Boolean)
            ___BRDebug.EnterMethod()

            If Settings Is Nothing Then
                ___BRDebug.ExitMethod(DebugMode.Normal, "No Settings")
                Return False
            End If

            ' Set first so the Check Now command is disabled for the whole check.
            CheckingInProgress = True
            TimeToNextCheck = "Now"

            Dim databaseMedia = _MyriadDatabase.Media

            Dim fileList As New List(Of FileInformation)
            Dim isFileImport As Boolean = (Settings.SourceType = GroupSettings.SourceTypeEnum.Files)
            Dim isFTPImport As Boolean = (Settings.SourceType = GroupSettings.SourceTypeEnum.FTP)
            Dim isHTTPImport As Boolean = (Settings.SourceType = GroupSettings.SourceTypeEnum.HTTP)

            Progress = New ProgressClass() With {
                    .MultiLineCaption = "Working..."
                }

            With Settings
                Dim sourcePath As String = ""
                Dim sourceFilenamePattern As String = ""

                Select Case .SourceType
                    ' Validation runs before any listing. An unusable path sets SourceIsInvalid
                    ' without a log entry. A valid but absent folder sets SourceIsUnavailable and
                    ' logs it. Any other result carries on.
                    Case GroupSettings.SourceTypeEnum.Files

                        sourcePath = .FileSourcePath
                        ___BRDebug.Append($"Check Folder exists {sourcePath}")
                        Select Case CheckDirectoryIsValid(sourcePath, True)
                            Case CheckDirectoryResultsEnum.InvalidPath
                                Status = StatusEnum.SourceIsInvalid
                                CheckingInProgress = False
                                ___BRDebug.ExitMethod(DebugMode.Normal, "folder doesn't exist")
                                Return False
                            Case CheckDirectoryResultsEnum.ValidButMissing
                                Status = StatusEnum.SourceIsUnavailable
                                AddToLog($"Couldn't find path '{sourcePath}' to check for new files")
                                CheckingInProgress = False
                                ___BRDebug.ExitMethod(DebugMode.Normal, "folder is valid but missing")
                                Return False
                        End Select

                        ' A specific file is matched by its exact name. Otherwise the group
                        ' pattern gets ".*" added, e.g. "News*" becomes "News*.*", and extensions
                        ' are filtered later in the loop.
                        Select Case .SourceFileSelectionType
                            Case GroupSettings.SourceFileSelectionTypeEnum.SpecificFileOnly
                                sourceFilenamePattern = .SpecificSourceFilename
                            Case Else
                                sourceFilenamePattern = .GetSourceFilenamePattern & ".*"
                        End Select
                        Try
                            ' Listing errors such as access denied end the check. AddToLog returns
                            ' its message, so the same text also goes to the debug exit record.
                            Dim fileNames = Directory.GetFiles(sourcePath, sourceFilenamePattern, If(.IncludeSubDirectories, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly)).ToList
                            fileList.AddRange(fileNames.Select(Function(f) New FileInformation With {.AbsoluteOriginalPath = f}))
                        Catch ex As Exception
                            CheckingInProgress = False
                            ___BRDebug.ExitMethod(DebugMode.Normal, AddToLog($"Checking for files in '{sourcePath}' failed with the error '{ex.Message}'"))
                            Return False
                        End Try
                        ' An empty folder returns False, which in daily and hourly modes starts
                        ' the retry sequence in OnCounterCompleted.
                        If fileList Is Nothing OrElse fileList.Count <= 0 Then
                            CheckingInProgress = False
                            ___BRDebug.ExitMethod(DebugMode.Normal, "no files to check")
                            Return False
                        End If

                    Case GroupSettings.SourceTypeEnum.FTP
                        sourcePath = .FtpSourcePath.ToLower
                        ' The listing connection is closed at the end of the Using; downloads and
                        ' deletes later open their own connections.
                        Dim ftpConnection As FtpClient = Await GetFtpClientAsync()

                        Using ftpConnection
                            Dim sourceUri As New System.Uri(Settings.FtpSourcePath)
                            ftpConnection.ListingDataType = FtpDataType.ASCII

                            ' The listed path is the URI path, e.g. "/in"; recursion is requested
                            ' only when subdirectories are included.
                            Dim ftpFileList() As FtpListItem =
                                Await ftpConnection.GetListingAsync(sourceUri.LocalPath,
                                    If(Settings.IncludeSubDirectories, FtpListOption.Recursive, FtpListOption.Auto),
                                    Nothing)

                            ' Only plain files are considered; directories and links in the
                            ' listing are ignored.
                            For Each ftpFile In (From f In ftpFileList Where f.Type = FtpFileSystemObjectType.File)

                                ' The host-prefixed path becomes the key for the list file and the
                                ' source of RelativeOriginalPath.
                                Dim thisFileInfo As New FileInformation With {
                                    .AbsoluteOriginalPath = ftpConnection.Host & ftpFile.FullName,
                                    .Name = ftpFile.Name
                                }

                                ' Extensions are filtered here, before the per-file modified-time
                                ' query, to avoid server calls for files that would be skipped
                                ' anyway. With an empty extension list every FTP file is skipped
                                ' here, so FTP groups never reach the empty-extension error later
                                ' in the loop. Extensions are listed without dots, e.g. "mp3,wav"
                                ' matches ".MP3".
                                Select Case .SourceFileSelectionType
                                    Case GroupSettings.SourceFileSelectionTypeEnum.SpecificFileOnly
                                        If Not String.Equals(ftpFile.Name, .SpecificSourceFilename, StringComparison.InvariantCultureIgnoreCase) Then
                                            Continue For
                                        End If
                                    Case Else
                                        Dim certainExtension = Path.GetExtension(thisFileInfo.AbsoluteOriginalPath)
                                        If String.IsNullOrEmpty(.SourceFilenameExtensions.Trim()) OrElse Not .SourceFilenameExtensions.Split(",").Any(Function(f) ("." & f).Equals(certainExtension, StringComparison.CurrentCultureIgnoreCase)) Then
                                            Continue For
                                        End If
                                End Select
                                ' New-or-changed mode asks the server for each file's modified
                                ' time and skips files the list already holds at that time or
                                ' later. The time is kept so UpdateDALList can record it after a
                                ' successful import.
                                If Settings.DownloadConstraint = GroupSettings.DownloadConstraintEnum.NewOrChanged Then
                                    Dim lastModifedDate As DateTime = Nothing
                                    lastModifedDate = Await ftpConnection.GetModifiedTimeAsync(ftpFile.FullName)
                                    ' lastModifedDate is already UTC
                                    If FileIsInDALAndUpToDate(ftpConnection.Host & ftpFile.FullName, lastModifedDate) Then
                                        ___BRDebug.Append(5, $"File {ftpFile.FullName} already downloaded and not newer")
                                        Continue For
                                    End If
                                    thisFileInfo.LastModified = lastModifedDate
                                End If
                                ' A companion cue file is a file in the same listing with the same
                                ' path and a .cue extension, matched case-insensitively. It is
                                ' downloaded next to the media file and deleted with it on the
                                ' server.
                                Dim checkCueFilename As String = Path.ChangeExtension(ftpFile.FullName, "cue")
                                Dim cueFtpFile = (From f In ftpFileList Where f.FullName.Equals(checkCueFilename, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault
                                If cueFtpFile IsNot Nothing Then
                                    thisFileInfo.CueFileAbsoluteOriginalPath = ftpConnection.Host & cueFtpFile.FullName
                                    thisFileInfo.CueFileName = cueFtpFile.Name
                                End If
                                fileList.Add(thisFileInfo)
                            Next
                        End Using

                    ' HTTP sources always yield exactly one file and have no change tracking, so
                    ' the URL is downloaded and imported on every check. The local name is the
                    ' temp folder plus Reference plus the file name, e.g. Reference 3 and
                    ' ".../news.mp3" give "3news.mp3" in the temp folder.
                    Case GroupSettings.SourceTypeEnum.HTTP
                        sourcePath = .HttpSourcePath
                        Dim sourceUri As New System.Uri(sourcePath)
                        Progress.MultiLineCaption = "Downloading..."
                        AddToLog($"Downloading file {sourceUri.ToString()}...")
                        Dim destName As String = Path.Combine(Path.GetTempPath(), Reference.ToString() & Path.GetFileName(sourcePath))
                        Try
                            ' Any earlier copy is removed first because the FileStream below uses
                            ' CreateNew, which fails when the file already exists; a failed delete
                            ' therefore surfaces there.
                            GeneralEx.DFSDelete(destName)
                        Catch ex As Exception

                        End Try
                        Dim msg = WebRequest.CreateHttp(sourceUri.ToString())
                        If Settings.RequiresCredentials Then
                            msg.Credentials = New NetworkCredential(Settings.Username, Settings.Password)
                        End If
                        Using httpResponse As HttpWebResponse = CType(Await msg.GetResponseAsync(), HttpWebResponse)
                            ' GetResponseAsync throws a WebException for error statuses, and that
                            ' propagates to the caller. This test turns away any other status that
                            ' is not 200.
                            If httpResponse.StatusCode <> HttpStatusCode.OK Then
                                CheckingInProgress = False
                                AddToLog($"Could not download {sourcePath}: {CInt(httpResponse.StatusCode)} {httpResponse.StatusCode}")
                                ___BRDebug.ExitMethod()
                                Return False
                            End If
                            If httpResponse.ContentLength > MAX_FILE_SIZE Then
                                CheckingInProgress = False
                                AddToLog($"File {sourcePath} exceeds maximum length of {MAX_FILE_SIZE}")
                                ___BRDebug.ExitMethod()
                                Return False
                            End If

                            Dim fileLength As Long
                            Using responseStream = httpResponse.GetResponseStream()
                                ' Copies in 4 KB blocks until Read returns 0, reporting the
                                ' percentage after each block; e.g. 1,048,576 of 4,194,304 bytes
                                ' reports 25.
                                Dim buff = New Byte(4095) {}
                                Dim readLength As Long
                                Using fs = New FileStream(destName, FileMode.CreateNew, FileAccess.ReadWrite)
                                    Do
                                        readLength = responseStream.Read(buff, 0, buff.Length)
                                        If readLength = 0 Then Exit Do
                                        fs.Write(buff, 0, CInt(readLength))
                                        fileLength += readLength
                                        Report(CType(CDbl(fileLength) / CType(httpResponse.ContentLength, Double) * 100.0, Single))
                                    Loop
                                End Using
                            End Using
                        End Using
                        ' The URL stays as the original path for notifications and the original
                        ' media location, while the import reads LocalPath.
                        fileList.Add(New FileInformation With {
                            .AbsoluteOriginalPath = sourcePath,
                            .LocalPath = destName,
                            .Name = sourceUri.LocalPath
                        })

                End Select

                ' Per-file pipeline: skip special folders and names, apply the extension and
                ' post-import gates, choose a media ID, gather one or more import items (CSV rows,
                ' a downloaded copy or the file itself), import or copy them, then run the
                ' post-import action and update the list file.
                For Each sourceFile In fileList
                    ___BRDebug.Append($"Found File {sourceFile.AbsoluteOriginalPath}")
                    Try
                        Dim dirName = ""
                        ' Files inside a Failed! folder are skipped, because MoveFileToFailed puts
                        ' rejected files there and they must not be picked up again. Snapshots!
                        ' and the cache folder tested below are skipped as well. A path that
                        ' GetDirectoryName rejects is logged and skipped rather than ending the
                        ' check.
                        dirName = Path.GetDirectoryName(sourceFile.AbsoluteOriginalPath)
                        If dirName.IndexOf("\Failed!", StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                            Continue For
                        End If
                        If dirName.IndexOf("\Snapshots!", StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                            Continue For
                        End If
                        If dirName.IndexOf("\.dropbox.cache", StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                            Continue For
                        End If
                    Catch ex As Exception
                        Dim errMsg = ___BRDebug.ReportError($"reading the Directory name for '{sourceFile}'", ex, True)
                        AddToLog(errMsg)
                        Continue For
                    End Try

                    ' A file with exactly this marker name is never imported.
                    If Path.GetFileName(sourceFile.AbsoluteOriginalPath).Equals(".dropbox", StringComparison.CurrentCultureIgnoreCase) Then
                        Continue For
                    End If

                    ' Folder sources with no extensions configured end the whole check as invalid.
                    ' Files already handled earlier in this loop keep their results.
                    If .SourceType <> GroupSettings.SourceTypeEnum.HTTP AndAlso .SourceFileSelectionType <> GroupSettings.SourceFileSelectionTypeEnum.SpecificFileOnly Then
                        Dim certainExtension = IO.Path.GetExtension(sourceFile.AbsoluteOriginalPath)
                        If String.IsNullOrEmpty(.SourceFilenameExtensions.Trim()) Then
                            Status = StatusEnum.SourceIsInvalid
                            CheckingInProgress = False
                            ___BRDebug.ExitMethod(DebugMode.Normal, "needs source filename extensions")
                            Return False
                        End If
                        If Not .SourceFilenameExtensions.Split(",").Any(Function(f) ("." & f).Equals(certainExtension, StringComparison.CurrentCultureIgnoreCase)) Then
                            Continue For
                        End If
                    End If

                    ' With DeleteFile, a file still present has not been imported yet, so it
                    ' always proceeds. With ClearArchiveFlag on a folder source, only files whose
                    ' Archive attribute is set proceed; the flag is cleared after success, and
                    ' Windows sets it again when a file is modified. An error reading attributes
                    ' lets the file proceed. For any other post-import action no check is made
                    ' here.
                    If .PostImportAction = GroupSettings.PostImportActionEnum.DeleteFile Then
                        ___BRDebug.Append("CheckForNewFilesToImportAsync:Ok to Import Transport File: File has not been deleted, so can't have been imported already")

                    ElseIf .PostImportAction = GroupSettings.PostImportActionEnum.ClearArchiveFlag AndAlso
                           isFileImport Then
                        Try
                            Dim sourceFileInfo = My.Computer.FileSystem.GetFileInfo(sourceFile.AbsoluteOriginalPath)
                            If (sourceFileInfo.Attributes And IO.FileAttributes.Archive) <> 0 Then
                                ___BRDebug.Append("CheckForNewFilesToImportAsync:Ok to Import Transport File: File Archive attribute Is Set")
                            Else
                                Continue For
                            End If
                        Catch ex As Exception
                        End Try
                    End If

                    ' 0 means no destination ID has been chosen yet; the range logic below fills
                    ' it in.
                    Dim mediaId As Integer = 0
                    Dim importItems As New List(Of ImportItem)
                    Dim destPath As String = .FileDestinationPath
                    If .DestinationIsMediaItemType Then
                        ' When names carry the ID, specific-ID mode requires an exact match. Every
                        ' other range type, UseDatabaseRanges included, checks the ID against
                        ' SpecificMediaRangeStartId..SpecificMediaRangeEndId. A -1 from
                        ' ResolveMediaIdFromFilename skips the file.
                        If .SourceFileSelectionType = GroupSettings.SourceFileSelectionTypeEnum.FilesStartingWithMediaId Then

                            mediaId = ResolveMediaIdFromFilename(sourceFile.AbsoluteOriginalPath)
                            If mediaId < 0 Then
                                Continue For
                            End If
                            If .DestinationMediaRangeType = GroupSettings.DestinationMediaRangeTypeEnum.SpecificMediaId Then
                                If mediaId.Equals(.SpecificMediaId) Then
                                    ' Matched
                                Else
                                    ___BRDebug.Append($"filename '{sourceFile}' does not start with specific Media Id:" & .SpecificMediaId)
                                    AddToLog($"Couldn't find the specific Media Id {.SpecificMediaId} at the start of the filename '{sourceFile}'")
                                    Continue For
                                End If
                            Else
                                If Not IsInRange(mediaId, .SpecificMediaRangeStartId, .SpecificMediaRangeEndId) Then
                                    ___BRDebug.Append($"Couldn't find a valid media Id at the start of the filename '{sourceFile}'")
                                    Continue For
                                End If
                            End If
                        End If
                        ' Reached when the name gave no ID, or the name was not used. For a CSV
                        ' source this runs on the CSV file itself, so a CSV can be skipped here
                        ' before its rows are read.
                        If mediaId = 0 Then
                            Select Case .DestinationMediaRangeType
                                Case GroupSettings.DestinationMediaRangeTypeEnum.SpecificMediaId
                                    ___BRDebug.Append("ImporterGroup is set to specific ID:" & .SpecificMediaId)
                                    mediaId = .SpecificMediaId
                                Case GroupSettings.DestinationMediaRangeTypeEnum.SpecificMediaRange, GroupSettings.DestinationMediaRangeTypeEnum.UseDatabaseRanges
                                    ' Looks for an existing item with the same external reference,
                                    ' built from the override template or from the file title.
                                    ' Example: "News.mp3" with file-title references finds item
                                    ' 5012, and the file replaces 5012 even when
                                    ' OverwriteDestination is off, because a non-zero ID bypasses
                                    ' the block below. In specific-range mode a match outside the
                                    ' range skips the file.
                                    If .OverwriteCheckByExtRef AndAlso (.UseOverrideExternalReference OrElse _MyriadDatabase.DatabaseSettings.Media.ImportSetExtRefToFileTitle) Then
                                        'Check the External reference
                                        Dim extRef As String = Nothing
                                        If .UseOverrideExternalReference Then
                                            extRef = ProcessOverridesString(.OverrideExternalReference, sourceFile.AbsoluteOriginalPath, 0)
                                        Else
                                            extRef = Path.GetFileNameWithoutExtension(sourceFile.AbsoluteOriginalPath)
                                        End If
                                        If extRef > "" Then
                                            Dim foundMediaIds = Await _MyriadDatabase.Media.ReadMediaIdsByExternalReferenceAsync(extRef, Nothing, True)
                                            mediaId = foundMediaIds.FirstOrDefault
                                            If mediaId > 0 AndAlso .DestinationMediaRangeType = GroupSettings.DestinationMediaRangeTypeEnum.SpecificMediaRange AndAlso Not IsInRange(
                                                mediaId,
                                                .SpecificMediaRangeStartId,
                                                .SpecificMediaRangeEndId) Then
                                                ___BRDebug.Append($"cannot  '{sourceFile}' not supported in Use Database Ranges mode")
                                                AddToLog($"Cannot overwrite existing media item {mediaId} (resolved by Ext. Ref lookup) with file '{sourceFile}' as that Media Id is not in the allowed range")
                                                Continue For
                                            End If
                                        End If
                                    End If

                                    If mediaId = 0 Then
                                        ' Without overwrite permission only a free ID is
                                        ' acceptable. In specific-range mode an ID past
                                        ' SpecificMediaRangeEndId counts as none found, and the
                                        ' file is skipped.
                                        If Not .OverwriteDestination Then
                                            If .DestinationMediaRangeType = GroupSettings.DestinationMediaRangeTypeEnum.UseDatabaseRanges Then
                                                mediaId = databaseMedia.FindFirstAvailableIdByItemType(CType(.DestinationMediaItemType, MyriadItemTypes), False, False, False)
                                            Else
                                                mediaId = databaseMedia.ReadFirstAvailableId(.SpecificMediaRangeStartId, True)
                                                If mediaId > .SpecificMediaRangeEndId Then mediaId = 0
                                            End If
                                            If mediaId = 0 Then
                                                ___BRDebug.Append("Failed to find available media Id, not allowed to overwrite/erase")
                                                Continue For
                                            End If
                                        Else
                                            ' Overwrite mode first looks for a free ID, but only
                                            ' when this group has no successful import yet;
                                            ' otherwise it continues from the last imported ID in
                                            ' the hunt below.
                                            Dim mediaRanges As List(Of MediaRange)
                                            If .DestinationMediaRangeType = GroupSettings.DestinationMediaRangeTypeEnum.UseDatabaseRanges Then
                                                mediaRanges = databaseMedia.ReadMediaRanges(CType(.DestinationMediaItemType, MyriadItemTypes))
                                                If mediaRanges Is Nothing OrElse mediaRanges.Count = 0 Then
                                                    AddToLog($"No ranges defined in the database for { .DestinationMediaItemType.ToString} items")
                                                    ___BRDebug.Append($"No ranges defined for { .DestinationMediaItemType.ToString} items")
                                                    Continue For
                                                End If
                                                ' With no previous import and no free ID, the first
                                                ' database range's start is overwritten.
                                                If LastSuccessfulImportMediaId = 0 Then
                                                    mediaId = databaseMedia.FindFirstAvailableIdByItemType(CType(.DestinationMediaItemType, MyriadItemTypes), False, False, False)
                                                    If mediaId = 0 Then
                                                        mediaId = mediaRanges.FirstOrDefault.StartId
                                                    End If
                                                End If
                                            Else
                                                mediaRanges = New List(Of MediaRange) From {
                                                    New MediaRange(.SpecificMediaRangeStartId, .SpecificMediaRangeEndId, CType(.DestinationMediaItemType, MediaItemTypes))
                                                }
                                                If LastSuccessfulImportMediaId = 0 Then
                                                    mediaId = databaseMedia.ReadFirstAvailableId(.SpecificMediaRangeStartId, True)
                                                    ' Example: range 2000-2099 with every ID taken gives
                                                    ' 2000, which is then overwritten.
                                                    If mediaId = 0 Or mediaId > .SpecificMediaRangeEndId Then
                                                        mediaId = .SpecificMediaRangeStartId
                                                    End If
                                                End If
                                            End If

                                            ' Range hunt, traced with ranges 2000-2099 and
                                            ' 3000-3049. A last ID of 2050 gives 2051. A last ID
                                            ' of 2099 has no next ID in its range, so the loop
                                            ' below takes the first range in list order that is
                                            ' not the last one, 3000. With a single range, 2099
                                            ' wraps to 2000. A last ID outside every range counts
                                            ' as no last ID, so the first range's start is used.
                                            If mediaId = 0 Then
                                                Dim lastRange As MediaRange = Nothing
                                                Dim lastId As Integer = LastSuccessfulImportMediaId
                                                If lastId > 0 Then
                                                    For Each thisRange In mediaRanges
                                                        If IsInRange(lastId, thisRange.StartId, thisRange.EndId) Then
                                                            lastRange = thisRange
                                                            Exit For
                                                        End If
                                                    Next
                                                    If lastRange Is Nothing Then lastId = 0
                                                End If
                                                If lastId > 0 And lastRange IsNot Nothing Then
                                                    ___BRDebug.Append($"'Hunting from {mediaId.ToString()} to {lastRange.EndId}", DebugMode.Maximum)
                                                    Dim nextId As Integer = lastId + 1
                                                    If nextId <= lastRange.EndId Then
                                                        mediaId = nextId
                                                        ___BRDebug.Append($"Found in same range as last reserved, result: {mediaId}", DebugMode.Maximum)
                                                    End If
                                                End If
                                                If mediaId <= 0 Then
                                                    For Each thisRange In mediaRanges
                                                        If thisRange IsNot lastRange Then
                                                            ___BRDebug.Append($"'Hunting in range {thisRange.StartId.ToString()} to {thisRange.EndId.ToString()}", DebugMode.Maximum)
                                                            Dim firstId As Integer = thisRange.StartId
                                                            ' Ranges whose start lies after their end are passed
                                                            ' over.
                                                            If firstId <= thisRange.EndId Then
                                                                mediaId = firstId
                                                                ___BRDebug.Append($"Found in range, result: {mediaId}", DebugMode.Maximum)
                                                                Exit For
                                                            End If
                                                        End If
                                                    Next
                                                End If
                                                If mediaId <= 0 Then
                                                    ' Final fallback when no range gave a usable start:
                                                    ' restart the last range, or the first range when no
                                                    ' last range was found.
                                                    If lastRange Is Nothing Then lastRange = mediaRanges.FirstOrDefault
                                                    mediaId = lastRange.StartId
                                                End If
                                            End If
                                        End If

                                        If mediaId = 0 Then
                                            ___BRDebug.Append("Failed to find available media Id, even after range hunt")
                                            Continue For
                                        End If
                                    End If
                            End Select
                        End If
                    ' Directory destinations never need a media ID. Environment variables such as
                    ' %TEMP% are expanded first, then the database's own path variables.
                    ElseIf .DestinationIsDirectory Then
                        mediaId = 0
                        destPath = Environment.ExpandEnvironmentVariables(.FileDestinationPath)
                        '	Don't support the ampersand (&) macro with file destinations
                        destPath = _MyriadDatabase.FileLocations.ExpandPathVariables(destPath)
                    End If

                    ' CSV mode applies only when the extension list is exactly "csv" (trimmed, any
                    ' case) and the destination is media. Each row names its own file and media ID
                    ' and becomes a separate import item.
                    If .DestinationIsMediaItemType AndAlso
                       .SourceFilenameExtensions.Trim().ToUpper = "CSV" Then
                        ' If a .csv file - read the contents - for each line, create a Media ImportItem.
                        ' This will contain Media Id/Filename,
                        ' Check the file exists - either as the original filename, or as something in the location of the source file
                        If .DestinationMediaRangeType = GroupSettings.DestinationMediaRangeTypeEnum.UseDatabaseRanges Then
                            ___BRDebug.Append($"csv filename '{sourceFile}' not supported in Use Database Ranges mode")
                            AddToLog($"Cannot import CSV files (e.g. '{sourceFile}') in Use Database Ranges mode.")
                            Continue For
                        End If

                        Try
                            Using strmReader As New StreamReader(sourceFile.AbsoluteOriginalPath, System.Text.Encoding.Default)
                                ' MissingFieldFound set to Nothing lets rows omit columns. Read
                                ' and ReadHeader consume the header row before GetRecords maps the
                                ' remaining rows. ToList reads everything while the reader is
                                ' still open.
                                Using reader As New CsvHelper.CsvReader(strmReader, New CsvHelper.Configuration.CsvConfiguration(CultureInfo.InvariantCulture) With {.Delimiter = ",", .MissingFieldFound = Nothing, .PrepareHeaderForMatch = Function(args) args.Header.ToLower()})
                                    reader.Read()
                                    reader.ReadHeader()
                                    Dim csvItems = reader.GetRecords(Of ImportItem)().ToList
                                    If csvItems IsNot Nothing AndAlso csvItems.Count > 0 Then
                                        For Each csvItem In csvItems
                                            ' Rows are checked against the group's specific ID or
                                            ' range. Any other range type skips the row. Rows with
                                            ' an empty filename are dropped without a log entry.
                                            Select Case .DestinationMediaRangeType
                                                Case GroupSettings.DestinationMediaRangeTypeEnum.SpecificMediaId
                                                    If Not .SpecificMediaId.Equals(csvItem.MediaId) Then
                                                        ___BRDebug.Append($"Media id  '{csvItem.MediaId} in csv file '{sourceFile}' does not match Media Id { .SpecificMediaId}")
                                                        AddToLog($"Media Id '{csvItem.MediaId} in csv file '{sourceFile}' does not match Media Id { .SpecificMediaId}.")
                                                        Continue For
                                                    End If
                                                Case GroupSettings.DestinationMediaRangeTypeEnum.SpecificMediaRange
                                                    If Not IsInRange(csvItem.MediaId, .SpecificMediaRangeStartId, .SpecificMediaRangeEndId) Then
                                                        ___BRDebug.Append($"Media id  '{csvItem.MediaId} in csv file '{sourceFile}' is not in media range { .SpecificMediaRangeStartId}-{ .SpecificMediaRangeEndId}")
                                                        AddToLog($"Media Id '{csvItem.MediaId} in csv file '{sourceFile}' is not in media range { .SpecificMediaRangeStartId}-{ .SpecificMediaRangeEndId}.")
                                                        Continue For
                                                    End If
                                                Case Else
                                                    Continue For
                                            End Select

                                            If Not String.IsNullOrWhiteSpace(csvItem.Filename) Then
                                                If Not CheckFileExists(csvItem.Filename) Then
                                                    ' A path that no longer exists falls back to the
                                                    ' same file name beside the CSV, e.g. a row naming
                                                    ' "D:\old\a.wav" resolves to "a.wav" in the CSV's
                                                    ' folder.
                                                    Dim useFilename = Path.Combine(Path.GetDirectoryName(sourceFile.AbsoluteOriginalPath), IO.Path.GetFileName(csvItem.Filename))
                                                    If CheckFileExists(useFilename) Then
                                                        csvItem.Filename = useFilename
                                                    Else
                                                        ___BRDebug.Append($"file '{csvItem.Filename} in csv file '{sourceFile}' not found")
                                                        AddToLog($"File '{csvItem.Filename} in csv file '{sourceFile}' not found.")
                                                        Continue For
                                                    End If

                                                End If
                                                importItems.Add(csvItem)
                                            End If
                                        Next
                                    End If
                                End Using
                            End Using
                        Catch ex As Exception
                            ___BRDebug.Append($"Exception {ex.Message} reading csv file '{sourceFile}'")
                            AddToLog($"Failed to read csv file '{sourceFile}' ({ex.Message})")
                            Continue For
                        End Try
                    ElseIf isFTPImport Then

                        ' Get the file via FTP
                        Dim ftpConnection As FtpClient = Await GetFtpClientAsync()

                        Using ftpConnection
                            Dim newFilename = GetTempFilename(Path.GetExtension(sourceFile.AbsoluteOriginalPath))

                            Progress = New ProgressClass() With {
                                .MultiLineCaption = "Downloading..."
                            }
                            AddToLog($"Downloading file {sourceFile.AbsoluteOriginalPath}...")
                            ' Passing Me routes FluentFTP progress into Report, which fills the
                            ' new Progress object. An existing local file is overwritten and the
                            ' download is not verified.
                            Dim ftpDlResult = Await ftpConnection.DownloadFileAsync(newFilename, sourceFile.RelativeOriginalPath,
                                                                           FtpLocalExists.Overwrite, FtpVerify.None, Me)

                            Select Case ftpDlResult
                                Case FtpStatus.Success
                                    Try

                                        ' Any file already holding the remote name in that folder
                                        ' is deleted first so the rename can succeed. If the
                                        ' delete or rename fails, the import goes ahead under the
                                        ' temporary name.
                                        Dim originalFilename = Path.Combine(Path.GetDirectoryName(newFilename), Path.GetFileName(sourceFile.AbsoluteOriginalPath))
                                        Try
                                            If File.Exists(originalFilename) Then
                                                GeneralEx.DFSDelete(originalFilename)
                                            End If
                                        Catch ex As Exception
                                            'We gave the best shot, but failed - we will just import with the temp name
                                        End Try

                                        My.Computer.FileSystem.RenameFile(newFilename, Path.GetFileName(sourceFile.AbsoluteOriginalPath))
                                        sourceFile.LocalPath = originalFilename
                                    Catch ex As Exception
                                        'We gave the best shot, but failed - we will just import with the temp name
                                        sourceFile.LocalPath = newFilename
                                    End Try

                                    ' The cue file is saved beside the local media under the same
                                    ' base name, where the import can find it; its download status
                                    ' is not inspected.
                                    If sourceFile.CueFileAbsoluteOriginalPath > "" Then
                                        Dim cueNewFilename = Path.ChangeExtension(sourceFile.LocalPath, "cue")
                                        ftpDlResult = Await ftpConnection.DownloadFileAsync(cueNewFilename, sourceFile.CueRelativeOriginalPath,
                                                                           FtpLocalExists.Overwrite, FtpVerify.None, Me)
                                    End If
                                    ' The import reads the local copy, while the host-prefixed
                                    ' remote path is kept as the display source and original
                                    ' location.
                                    importItems.Add(New ImportItem(sourceFile.LocalPath, mediaId,
                                                            Path.GetFileName(sourceFile.AbsoluteOriginalPath), sourceFile.AbsoluteOriginalPath))
                                ' A failed download skips the file and leaves the list file
                                ' untouched, so the next check tries again.
                                Case Else
                                    AddToLog($"Failed to download {sourceFile.AbsoluteOriginalPath}: {ftpDlResult}")
                                    Continue For
                            End Select
                        End Using
                    Else

                        ' HTTP imports read the temporary download and record the URL as the
                        ' original location. Folder imports read the file in place with no
                        ' original location.
                        If isHTTPImport Then
                            importItems.Add(New ImportItem(sourceFile.LocalPath, mediaId, Path.GetFileName(sourceFile.AbsoluteOriginalPath), sourceFile.AbsoluteOriginalPath))
                        Else
                            importItems.Add(New ImportItem(sourceFile.AbsoluteOriginalPath, mediaId, Path.GetFileName(sourceFile.AbsoluteOriginalPath)))
                        End If
                    End If
                    ' isOK becomes False when any item fails. The post-import action and list file
                    ' update are then skipped, so the source remains for the next check:
                    ' undeleted, still flagged for archive, or not recorded for FTP.
                    Dim isOK As Boolean = True

                    If .DestinationIsMediaItemType Then
                        ' Every item is attempted even after an earlier one fails, so one bad CSV
                        ' row does not block the others.
                        For Each importFile As ImportItem In importItems
                            If Not Await CheckFileAgainstMediaIdAsync(importFile.Filename, importFile.MediaId, importFile.DisplayName, importFile.OriginalLocation) Then
                                isOK = False
                            End If
                        Next
                    ' The destination folder is created if needed and each file is copied,
                    ' replacing any file of the same name. The copy's name comes from the original
                    ' location when one exists, so FTP and HTTP copies keep the remote name rather
                    ' than the temporary one.
                    ElseIf .DestinationIsDirectory Then
                        If SharedMethods.CreateDirectory(destPath, True) Then
                            For Each importFile In importItems
                                Dim copyName = Path.Combine(destPath, Path.GetFileName(If(importFile.OriginalLocation, importFile.Filename)))
                                Try
                                    IO.File.Copy(importFile.Filename, copyName, True)
                                    AddToLog($"Delivered file {importFile.Filename} to {copyName}")
                                Catch ex As Exception
                                    isOK = False
                                    Dim errMsg = ___BRDebug.ReportError($"delivering file {importFile.Filename} to {copyName}", ex, True)
                                    AddToLog(errMsg)
                                End Try
                            Next
                        Else
                            isOK = False
                            Dim errMsg = ___BRDebug.ReportError($"checking/creating the destination directory {destPath}", "", True)
                            AddToLog(errMsg)
                        End If
                    End If

                    If Not isOK Then
                        Continue For
                    End If

                    ' ClearArchiveFlag clears only the Archive bit and only for folder sources;
                    ' the other attributes are kept.
                    Select Case .PostImportAction
                        Case GroupSettings.PostImportActionEnum.ClearArchiveFlag
                            If isFileImport Then
                                Try
                                    Dim attrib = IO.File.GetAttributes(sourceFile.AbsoluteOriginalPath)
                                    attrib = attrib And (Not IO.FileAttributes.Archive)
                                    IO.File.SetAttributes(sourceFile.AbsoluteOriginalPath, attrib)
                                    AddToLog("Successfully cleared Archive flag '" & sourceFile.AbsoluteOriginalPath & "'")
                                Catch ex As Exception
                                    Dim errMsg = ___BRDebug.ReportError($"clearing the Archive flag from the source file '{sourceFile}'", ex, True)
                                    AddToLog(errMsg)
                                End Try
                            End If

                        ' For FTP the media file is deleted on the server first, then its cue
                        ' file. A failed reply is logged and Exit Select skips the success
                        ' message, but the list file update after this Select still runs. For HTTP
                        ' sources neither branch runs.
                        Case GroupSettings.PostImportActionEnum.DeleteFile
                            Try
                                If isFTPImport Then
                                    Dim ftpConnection As FtpClient = Await GetFtpClientAsync()

                                    Using ftpConnection
                                        Await ftpConnection.DeleteFileAsync(sourceFile.RelativeOriginalPath)
                                        Dim ftpReply = ftpConnection.LastReply

                                        If Not ftpReply.Success Then
                                            AddToLog($"Failed to delete file {sourceFile.AbsoluteOriginalPath}: {ftpConnection.LastReply.Message}")
                                            Exit Select
                                        End If
                                        If Not String.IsNullOrWhiteSpace(sourceFile.CueFileName) Then
                                            Await ftpConnection.DeleteFileAsync(sourceFile.CueRelativeOriginalPath)
                                            ftpReply = ftpConnection.LastReply
                                            If Not ftpReply.Success Then
                                                AddToLog($"Failed to delete file {sourceFile.CueRelativeOriginalPath}: {ftpConnection.LastReply.Message}")
                                                Exit Select
                                            End If
                                        End If
                                    End Using
                                ElseIf isFileImport Then
                                    ' After the source is deleted, every other file in its folder
                                    ' with the same base name is removed too, e.g. "News.mp3" also
                                    ' takes "News.cue" and "News.txt". The explicit cue deletion
                                    ' below is guarded by an existence check because of this.
                                    GeneralEx.DFSDelete(sourceFile.AbsoluteOriginalPath)
                                    ' Delete any accompaning files to the same base name
                                    For Each baseItem In Directory.GetFiles(Path.GetDirectoryName(sourceFile.AbsoluteOriginalPath), Path.GetFileNameWithoutExtension(sourceFile.AbsoluteOriginalPath) & ".*")
                                        Try
                                            GeneralEx.DFSDelete(baseItem)
                                        Catch ex As Exception
                                        End Try
                                    Next

                                    Dim cueFile = Path.ChangeExtension(sourceFile.AbsoluteOriginalPath, "cue")
                                    If CheckFileExists(cueFile) Then
                                        Try
                                            GeneralEx.DFSDelete(cueFile)
                                        Catch ex As Exception

                                        End Try
                                    End If
                                End If
                                AddToLog("Successfully deleted '" & sourceFile.AbsoluteOriginalPath & "'")
                            Catch ex As Exception
                                ' An exception from the main delete stops the related deletions
                                ' for this file; it is logged and the loop continues.
                                Dim errMsg = ___BRDebug.ReportError($"deleting the source file '{sourceFile}'", ex, True)
                                AddToLog(errMsg)
                            End Try
                    End Select

                    ' Recorded only after every item for the file succeeded, using the server time
                    ' captured during listing.
                    If isFTPImport AndAlso Settings.DownloadConstraint = GroupSettings.DownloadConstraintEnum.NewOrChanged Then
                        UpdateDALList(sourceFile.AbsoluteOriginalPath, sourceFile.LastModified)
                    End If
                Next

            End With

            ' Deletes downloaded copies and their cue companions once the loop ends; folder
            ' sources have no LocalPath. This runs only after the loop, so an early return or
            ' exception leaves downloads in place, and the HTTP path then clears its own file at
            ' the start of the next check.
            If isFTPImport OrElse isHTTPImport Then
                For Each sourceFile In fileList
                    If Not String.IsNullOrWhiteSpace(sourceFile.LocalPath) Then
                        Try
                            IO.File.Delete(sourceFile.LocalPath)
                        Catch ex As Exception

                        End Try
                        Try
                            IO.File.Delete(Path.ChangeExtension(sourceFile.LocalPath, "cue"))
                        Catch ex As Exception

                        End Try
                    End If
                Next
            End If
            ' True means the check ran to the end, not that any file was imported.
            CheckingInProgress = False
            ___BRDebug.ExitMethod()
            Return True
        End Function

        ''' <summary>
        ''' Returns True only when a replacement import succeeds. It first confirms the destination
        ''' item exists, that ApplicationUser may edit it, and that existing audio or video content
        ''' is not locked. Then it branches on extension: cue files are refused, ZIP files go
        ''' through the transport import, and anything else must pass the audio checks. Every import
        ''' path deletes the current item first and restores it if the import fails.
        ''' </summary>
        Private Async Function CheckFileAgainstMediaIdAsync(ByVal filename As String, ByVal mediaId As Integer, ByVal displayName As String, ByVal overrideOriginalMediaLocation As String) As Task(Of Boolean)
            ___BRDebug.EnterMethod(DebugMode.Normal, $"filename:{If(filename, "")}, mediaId:{mediaId}")

            ' Returns False at once when no item exists for the ID, without a notification or a
            ' move to Failed!.
            Dim currentMediaItem As MediaItem = _MyriadDatabase.Media.ReadEntireItem(mediaId, True)
            If currentMediaItem Is Nothing Then
                ___BRDebug.ExitMethod(DebugMode.Normal, "CheckFileAgainstMediaId:Exit - Invalid Media")
                Return False
            End If

            Dim justFilename As String = Path.GetFileName(filename)

            ' Missing edit permission counts as a failure: a failure notification is sent and the
            ' file may be moved to Failed!.
            If Not DbCoreShared.CanEditMediaItem(mediaId, ApplicationUser, True) Then
                AddToLog("Cannot import '" & filename & "' into Media Id " & mediaId & " - AutoImporter does not have Directory Permissions to edit that destination Media.")
                SendNotification(NotificationTypeEnum.AutoImporterImportFailed, filename, mediaId, "No 'write' permission to that Media, file moved to 'Failed!' subfolder")
                If Settings.MoveFileOnFailure Then MoveFileToFailed(filename)
                ___BRDebug.ExitMethod(DebugMode.Normal, "CheckFileAgainstMediaId:Exit - no 'Write' permission")
                Return False
            End If

            ' Only audio or video items that currently have content are tested for locking. A lock
            ' sends a retryable notification and leaves the file where it is, so a later check
            ' tries again.
            If (currentMediaItem.ContentType = MediaItem.ContentTypesEnum.AudioFile OrElse currentMediaItem.ContentType = MediaItem.ContentTypesEnum.Video) AndAlso
               currentMediaItem.ContentExists = MediaItem.ContentExistsEnum.Yes Then
                ___BRDebug.Append($"Checking if media item location is locked '{If(currentMediaItem.MediaLocation, "")}'", DebugMode.Maximum)
                If GeneralEx.IsFileLocked(currentMediaItem.MediaLocation) Then
                    AddToLog("Cannot import '" & filename & "' into Media " & mediaId & " - the current Media is in use/locked by an application.")
                    SendNotification(NotificationTypeEnum.AutoImporterImportRetryable, filename, mediaId, "the current Media is in use/locked by an application, import will be re-tried")
                    ___BRDebug.ExitMethod(DebugMode.Normal, "CheckFileAgainstMediaId:Exit - Media is in use/locked by another application")
                    Return False
                End If
            End If

            Dim canImport As Boolean = True
            Dim failReason As String = ""

            Select Case UCase(Path.GetExtension(filename))
                ' A cue file given as the import file returns False; the caller then treats its
                ' source as failed and skips the post-import action.
                Case ".CUE"
                    ___BRDebug.ExitMethod(DebugMode.Normal, "Skipping CUE file")
                    Return False

                ' ZIP sequence: save the current images if details are preserved, delete the
                ' current item, import the transport file with preserved details and overrides,
                ' then reattach the images. If the import fails, the old item record is written
                ' back.
                Case ".ZIP"
                    Dim savedImages As New List(Of String)
                    ___BRDebug.Append("CheckFileAgainstMediaId: - Importing '" & justFilename & "' into Media " & mediaId)
                    AddToLog("Importing '" & justFilename & "' into Media " & mediaId)

                    If currentMediaItem IsNot Nothing Then
                        ' Images are copied into the temp folder under their own file names,
                        ' keeping list order so they can be restored at the same indices.
                        If Settings.PreserveExistingDetails AndAlso currentMediaItem.ImageLocations.Count > 0 Then
                            For Each imageLocation In currentMediaItem.ImageLocations.Select(Function(i) i.Location).ToList
                                Try
                                    Dim tempImage = Path.Combine(Path.GetTempPath(), Path.GetFileName(imageLocation))
                                    File.Copy(imageLocation, tempImage, True)
                                    savedImages.Add(tempImage)
                                Catch ex As Exception
                                End Try
                            Next
                        End If

                        Progress = New ProgressClass($"Deleting existing Media ID {mediaId}")
                        ' Deletion must succeed before importing. Failure returns False without
                        ' moving the file, so the next check retries.
                        Dim deleted = Await _MyriadDatabase.Media.DeleteItemAsync(mediaId, Progress, True)
                        Progress = Nothing
                        If Not deleted Then
                            ___BRDebug.Append("CheckFileAgainstMediaId:- Failed to delete Media " & mediaId)
                            AddToLog("Couldn't delete existing Media " & mediaId & ", will retry")
                            ___BRDebug.ExitMethod(DebugMode.Normal, "Couldn't delete existing media item")
                            Return False
                        End If
                    End If

                    Progress = New ProgressClass() With {
                        .MultiLineCaption = $"'{displayName}' into {mediaId}"
                    }
                    Dim importParams As New MyriadMedia.ImportTransportFileParams()
                    With importParams
                        ' Details are preserved only when the existing item has a non-negative
                        ' length and PreserveAnyDetails is on. Preserving runs before SetOverrides
                        ' so group overrides take precedence.
                        If currentMediaItem IsNot Nothing AndAlso currentMediaItem.TotalLength >= TimeSpan.Zero AndAlso Settings.PreserveAnyDetails Then
                            If Settings.PreserveExistingDetails Then PreserveExistingDetails(.Settings, currentMediaItem)
                            If Settings.PreserveExistingSchedulingDetails Then PreserveExistingSchedulingDetails(.Settings, currentMediaItem)
                        End If
                        If overrideOriginalMediaLocation > "" Then
                            .Settings.ForceOriginalMediaLocation = overrideOriginalMediaLocation
                        End If
                        SetOverrides(.Settings, filename, mediaId)
                        ' The database's auto-top default is applied unless the group sets its own
                        ' auto-top override.
                        If Not Settings.UseOverrideAutoTop AndAlso _MyriadDatabase.DatabaseSettings.Media.ImportAudioAutoTop Then
                            importParams.Flags = importParams.Flags Or MyriadMedia.ImportTransportFileParams.ImportFlags.AutoTop
                        End If
                        .Progress = Progress
                    End With

                    Dim importResult = Await _MyriadDatabase.Media.ImportTransportFileAsync(mediaId, filename, importParams, True)
                    If importResult.Success Then
                        For imageIndex As Integer = 0 To savedImages.Count - 1
                            _MyriadDatabase.Media.ImportImageForMediaItem(mediaId, savedImages(imageIndex), imageIndex, True)
                            Try
                                GeneralEx.DFSDelete(savedImages(imageIndex))
                            Catch ex As Exception
                            End Try
                        Next
                        ' Success updates both tracking properties, which raise change events, and
                        ' persists them without awaiting. LastSuccessfulImportMediaId steers the
                        ' range hunt on later checks.
                        LastSuccessfulImportDateUtc = DateTime.UtcNow
                        LastSuccessfulImportMediaId = mediaId
                        _MyriadDatabase.ImporterGroupStorage.WriteImporterLastSuccessfulImportAsync(Reference, LastSuccessfulImportDateUtc, LastSuccessfulImportMediaId, True)
                        Dim notes As New Text.StringBuilder
                        If importResult.MediaItem IsNot Nothing Then
                            ' TimeSpan "g" is the short general format, e.g. 0:03:25.5.
                            notes.AppendLine($"New media duration: {importResult.MediaItem.TotalLength.ToString("g")}")
                        End If
                        SendNotification(NotificationTypeEnum.AutoImporterImportSuccess, filename, mediaId, notes.ToString)
                    Else
                        ' On failure the file may be moved to Failed!, a failure notification is
                        ' sent, and for an item that had a non-negative length the deleted record
                        ' is written back. Its length is zeroed when its content is gone, and the
                        ' write bypasses security checks in silent mode. The saved images are then
                        ' reattached.
                        AddToLog($"Failed importing '{justFilename}' into Media ID {mediaId} : '{importResult.FailureReason}'")
                        If Settings.MoveFileOnFailure Then MoveFileToFailed(filename)
                        SendNotification(NotificationTypeEnum.AutoImporterImportFailed, filename, mediaId, If(importResult.FailureReason, ""))
                        If currentMediaItem.TotalLength >= TimeSpan.Zero Then
                            currentMediaItem.CheckContentExists()
                            If currentMediaItem.ContentExists = MediaItem.ContentExistsEnum.No Then
                                currentMediaItem.MediaLength.SetStartAndEnd(TimeSpan.Zero, TimeSpan.Zero)
                                currentMediaItem.CheckTimings()
                            End If
                            _MyriadDatabase.Media.WriteItem(currentMediaItem, MediaItem.AdditionalInfoEnum.Full, MyriadMedia.WriteMediaItemFlags.BypassSecurity Or MyriadMedia.WriteMediaItemFlags.SilentMode)
                            For imageIndex As Integer = 0 To savedImages.Count - 1
                                _MyriadDatabase.Media.ImportImageForMediaItem(mediaId, savedImages(imageIndex), imageIndex, True)
                                Try
                                    GeneralEx.DFSDelete(savedImages(imageIndex))
                                Catch ex As Exception
                                End Try
                            Next
                        End If
                    End If

                    Progress = Nothing
                    Dim properties = GetMetricsProperties()
                    ' VB converts True to -1, so the result metric is -1 for success and 0 for
                    ' failure.
                    Dim metrics As New Dictionary(Of String, Double) From {{"result", CDbl(importResult.Success)}}
                    _ObjectWatcher.TrackEvent("ImportedTransportFile", properties, metrics)
                    _ObjectWatcher.AppCenterTrackEvent("ImportedTransportFile", properties)
                    ___BRDebug.ExitMethod(DebugMode.Normal, "Success: " & importResult.Success)
                    Return importResult.Success

                Case Else
                    ' Audio checks in order: the extension must map to a known format, the length
                    ' must not be negative, and non-MP3 files with a name convertible to ASCII and
                    ' more than 4096 bytes must be 16-bit. Example: a 24-bit WAV is refused with a
                    ' reason that names its bit depth. An unreadable format header leaves the file
                    ' accepted.
                    Dim formatType = AudioFormat.GetAudioFormatTypeFromFileExtension(filename)
                    If formatType = AudioFormat.FormatTypeEnum.None Then
                        canImport = False
                        failReason = "Media file extension is not recognised"
                    ElseIf Multimedia5Shared.ReadAudioFileLength(filename) < TimeSpan.Zero Then
                        canImport = False
                        failReason = "Media has no content"
                    ElseIf formatType <> AudioFormat.FormatTypeEnum.Mp3 AndAlso StringWillConvertToASCII(filename) AndAlso GetFileLength(filename) > 4096 Then
                        Dim thisFormat As AudioFormat = Nothing
                        Try
                            thisFormat = AudioFormat.ReadFromAudioFile(filename)
                        Catch ex As Exception
                        End Try
                        If thisFormat IsNot Nothing AndAlso thisFormat.BitsPerSample <> 16 Then
                            canImport = False
                            failReason = "Media is " & thisFormat.BitsPerSample & " bit, must be 16 bit)"
                        End If
                    End If

                    If canImport Then
                        ___BRDebug.Append($"Checking AudioFileLength '{filename}'", DebugMode.Maximum)
                        Multimedia5Shared.ReadAudioFileLength(filename)
                        ___BRDebug.Append("CheckFileAgainstMediaId:- Importing '" & justFilename & "' into Media " & mediaId)
                        AddToLog("Importing '" & justFilename & "' into Media " & mediaId)

                        ' Same sequence as the ZIP branch: save images, delete the current item,
                        ' import, then restore images, or write the old record back on failure.
                        Dim savedImages As New List(Of String)
                        If currentMediaItem IsNot Nothing Then
                            If Settings.PreserveExistingDetails AndAlso currentMediaItem.ImageLocations.Count > 0 Then
                                For Each imageLocation In currentMediaItem.ImageLocations.Select(Function(i) i.Location).ToList
                                    Try
                                        Dim tempImage = Path.Combine(Path.GetTempPath(), Path.GetFileName(imageLocation))
                                        File.Copy(imageLocation, tempImage, True)
                                        savedImages.Add(tempImage)
                                    Catch ex As Exception
                                    End Try
                                Next
                            End If

                            Progress = New ProgressClass($"Deleting existing Media ID {mediaId}")
                            Dim deleted = Await _MyriadDatabase.Media.DeleteItemAsync(mediaId, Progress, True)
                            Progress = Nothing
                            If Not deleted Then
                                ___BRDebug.Append("CheckFileAgainstMediaId:- Failed to delete Media " & mediaId)
                                AddToLog("Couldn't delete existing Media " & mediaId & ", will retry")
                                ___BRDebug.ExitMethod(DebugMode.Normal, "Couldn't delete existing item")
                                Return False
                            End If
                        End If

                        Progress = New ProgressClass() With {
                            .MultiLineCaption = $"'{justFilename}' into {mediaId}"
                        }
                        Dim importParams As New MyriadMedia.ImportMediaFileParams()
                        With importParams
                            If currentMediaItem IsNot Nothing AndAlso currentMediaItem.TotalLength >= TimeSpan.Zero AndAlso Settings.PreserveAnyDetails Then
                                If Settings.PreserveExistingDetails Then PreserveExistingDetails(.Settings, currentMediaItem)
                                If Settings.PreserveExistingSchedulingDetails Then PreserveExistingSchedulingDetails(.Settings, currentMediaItem)
                            End If
                            .Progress = Progress
                            If Not Settings.UseOverrideAutoTop AndAlso _MyriadDatabase.DatabaseSettings.Media.ImportAudioAutoTop Then
                                importParams.Flags = importParams.Flags Or MyriadMedia.ImportMediaFileParams.ImportFlags.AutoTop
                            End If
                            ' With the normalisation override on, Peak and RMS pass their
                            ' percentage levels as Single, Disabled turns normalisation off, and
                            ' any other mode leaves the database default.
                            If Settings.UseOverrideNormalisation Then
                                Select Case Settings.NormaliseMode
                                    Case MyriadMedia.NormaliseModeEnum.Disabled
                                        importParams.NormaliseModeOverride = MyriadMedia.ImportMediaFileParams.NormaliseModeOverrideEnum.Disabled
                                    Case MyriadMedia.NormaliseModeEnum.Peak
                                        importParams.NormaliseModeOverride = MyriadMedia.ImportMediaFileParams.NormaliseModeOverrideEnum.Peak
                                        importParams.NormaliseOverridePercent = CSng(Settings.NormaliseLevelPeak)
                                    Case MyriadMedia.NormaliseModeEnum.RMS
                                        importParams.NormaliseModeOverride = MyriadMedia.ImportMediaFileParams.NormaliseModeOverrideEnum.Rms
                                        importParams.NormaliseOverridePercent = CSng(Settings.NormaliseLevelRMS)
                                End Select
                            End If
                            ' The original location and SetOverrides are applied last, after
                            ' preservation and normalisation, so they take priority.
                            If overrideOriginalMediaLocation > "" Then
                                .Settings.ForceOriginalMediaLocation = overrideOriginalMediaLocation
                            End If
                            SetOverrides(.Settings, filename, mediaId)
                        End With

                        Dim importResult = Await _MyriadDatabase.Media.ImportMediaFileAsync(mediaId, filename, importParams, True)
                        If importResult.Success Then
                            For imageIndex As Integer = 0 To savedImages.Count - 1
                                _MyriadDatabase.Media.ImportImageForMediaItem(mediaId, savedImages(imageIndex), imageIndex, True)
                                Try
                                    GeneralEx.DFSDelete(savedImages(imageIndex))
                                Catch ex As Exception
                                End Try
                            Next
                            LastSuccessfulImportDateUtc = DateTime.UtcNow
                            LastSuccessfulImportMediaId = mediaId
                            _MyriadDatabase.ImporterGroupStorage.WriteImporterLastSuccessfulImportAsync(Reference, LastSuccessfulImportDateUtc, LastSuccessfulImportMediaId, True)
                            Dim notes As New Text.StringBuilder
                            If importResult.MediaItem IsNot Nothing Then
                                notes.AppendLine($"New media duration: {importResult.MediaItem.TotalLength.ToString("g")}")
                            End If
                            SendNotification(NotificationTypeEnum.AutoImporterImportSuccess, filename, mediaId, notes.ToString)
                        Else
                            AddToLog($"Failed importing '{justFilename}' into Media ID {mediaId} : '{importResult.FailureReason}'")
                            If Settings.MoveFileOnFailure Then MoveFileToFailed(filename)
                            SendNotification(NotificationTypeEnum.AutoImporterImportFailed, filename, mediaId, If(importResult.FailureReason, ""))
                            If currentMediaItem.TotalLength >= TimeSpan.Zero Then
                                currentMediaItem.CheckContentExists()
                                If currentMediaItem.ContentExists = MediaItem.ContentExistsEnum.No Then
                                    currentMediaItem.MediaLength.SetStartAndEnd(TimeSpan.Zero, TimeSpan.Zero)
                                    currentMediaItem.CheckTimings()
                                End If
                                _MyriadDatabase.Media.WriteItem(currentMediaItem, MediaItem.AdditionalInfoEnum.Full, MyriadMedia.WriteMediaItemFlags.BypassSecurity Or MyriadMedia.WriteMediaItemFlags.SilentMode)
                                For imageIndex As Integer = 0 To savedImages.Count - 1
                                    _MyriadDatabase.Media.ImportImageForMediaItem(mediaId, savedImages(imageIndex), imageIndex, True)
                                    Try
                                        GeneralEx.DFSDelete(savedImages(imageIndex))
                                    Catch ex As Exception
                                    End Try
                                Next
                            End If
                        End If

                        Dim properties = GetMetricsProperties()
                        Dim metrics As New Dictionary(Of String, Double) From {{"result", CDbl(importResult.Success)}}
                        _ObjectWatcher.TrackEvent("ImportedMediaFile", properties, metrics)
                        _ObjectWatcher.AppCenterTrackEvent("ImportedMediaFile", properties)
                        Progress = Nothing
                        ___BRDebug.ExitMethod(DebugMode.Normal, "Success: " & importResult.Success)
                        Return importResult.Success
                    End If
            End Select

            ' Only the audio-check failures reach this point with a reason: they are logged,
            ' notified and optionally moved to Failed!.
            If failReason > "" Then
                AddToLog("Could not import '" & justFilename & "' into Media " & mediaId & " because " & failReason)
                SendNotification(NotificationTypeEnum.AutoImporterImportFailed, filename, mediaId, "Could not import new audio file because " & failReason & ", file moved to 'Failed!' subfolder")
                If Settings.MoveFileOnFailure Then MoveFileToFailed(filename)
                ___BRDebug.Append("CheckFileAgainstMediaId:Exit - Couldn't import new audio file " & failReason)
            End If
            ___BRDebug.ExitMethod(DebugMode.Normal, "Not doing an import")
            Return False
        End Function

        ''' <summary>
        ''' Moves a rejected file into a Failed! subfolder beside it, e.g. "C:\in\News.mp3" goes to
        ''' "C:\in\Failed!\News.mp3", after removing any older copy there. FTP and HTTP imports pass
        ''' the downloaded copy, so their Failed! folder is created in the download folder and the
        ''' remote source is left alone. The check loop skips Failed! folders so these files are not
        ''' imported again.
        ''' </summary>
        Private Function MoveFileToFailed(ByVal filename As String) As Boolean
            Dim failedDir As String = Path.Combine(Path.GetDirectoryName(filename), "Failed!")
            Dim destFilename As String = Path.Combine(failedDir, Path.GetFileName(filename))
            Try
                If CheckFileExists(destFilename) Then GeneralEx.DFSDelete(destFilename)
            Catch ex As Exception
                Dim errMsg As String = ___BRDebug.ReportError($"Couldn't remove existing file in Failed! folder '{destFilename}'", ex, True)
                AddToLog(errMsg)
            End Try
            SharedMethods.CreateDirectory(failedDir, True)
            Try
                My.Computer.FileSystem.MoveFile(filename, destFilename, True)
                AddToLog($"Moved '{filename}' to '" & destFilename & "' OK")
                Return True
            Catch ex As Exception
                AddToLog($"Moved '{filename}' to '" & destFilename & "' Failed -" & ex.Message)
                Return False
            End Try
        End Function

#Region "Logging"

        Private _Logging As New AppLog()

        Public Property Logging As AppLog
            Get
                Return _Logging
            End Get
            Set(value As AppLog)
                If _Logging Is Nothing OrElse Not _Logging.Equals(value) Then
                    _Logging = value
                    NotifyPropertyChanged(NameOf(Logging))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Writes the message to debug output and the group log, then raises LogItemAdded. It can
        ''' be called from the notification background task, so subscribers may receive the event
        ''' off the UI thread. Returning the message lets callers reuse the same text.
        ''' </summary>
        Private Function AddToLog(ByVal message As String) As String
            ___BRDebug.Append($"ImporterGroup({GroupName}).AddToLog: '{message}'")
            Dim logItem As New AppLogItemStruct(AppLogItemStruct.SourceTypeEnum.General, GroupName, message)
            Logging.Add(logItem)
            RaiseEvent LogItemAdded(Me, logItem)
            Return message
        End Function

        Public Event LogItemAdded As Action(Of ImporterGroup, AppLogItemStruct)

        ''' <summary>
        ''' Example: base "C:\Logs" with Reference 3 gives "C:\Logs\Group3". Unlike the list-file
        ''' name, the reference is not padded.
        ''' </summary>
        Public Function GetLogPath(ByVal loggingBasePath As String) As String
            Return GetLogPath(loggingBasePath, Reference)
        End Function

        Public Shared Function GetLogPath(loggingBasePath As String, groupReference As Integer) As String
            Return IO.Path.Combine(loggingBasePath, "Group" & groupReference)
        End Function

#End Region

        ''' <summary>
        ''' Does nothing when notifications are off or no template parameters exist. Otherwise it
        ''' fills placeholders in the title, long text and fallback text, then sends on a background
        ''' task without waiting. The media ID is taken as Long, while callers pass Integer.
        ''' </summary>
        Friend Sub SendNotification(ByVal notificationType As NotificationTypeEnum,
                            ByVal filename As String,
                            ByVal mediaId As Long,
                            ByVal notes As String)
            ___BRDebug.EnterMethod(DebugMode.Normal, $"notificationType {notificationType}, mediaId:{mediaId}, filename '{If(filename, "")}', notes: '{If(notes, "")}'")

            If Settings.NotificationsEnabled = False Then
                ___BRDebug.ExitMethod(DebugMode.Normal, "Notifications disabled (Settings)")
                Exit Sub
            End If

            Dim notifyParams As NotificationParams = Notifications.Manager.GetNotificationParams(notificationType,
                                                                                  GroupName,
                                                                                  Nothing,
                                                                                  filename,
                                                                                  mediaId,
                                                                                  notes,
                                                                                  Format(Now, "General Date"),
                                                                                  My.Computer.Name,
                                                                                  ___BRGeneral.GetApplicationProductName()
                                                                                  )
            If notifyParams Is Nothing Then
                ___BRDebug.ExitMethod(DebugMode.Normal, "No Notifications parameters found")
                Exit Sub
            End If

            ' Choose maps 1, 2 and 3 to the title, long text and fallback information, so each
            ' field gets the same substitutions and is written back to its own property.
            For lineNo As Integer = 1 To 3
                Dim thisLine As String = CStr(Choose(lineNo, notifyParams.Title, notifyParams.LongText, notifyParams.FallbackInformation))
                ' Entities are decoded first so a placeholder stored as &lt;...&gt; still matches.
                thisLine = Replace(thisLine, "&lt;", "<")
                thisLine = Replace(thisLine, "&gt;", ">")
                ' Matching ignores case. HDREF and MEDIAID receive the same value, and the date
                ' uses the General Date format, as in the template parameters above.
                thisLine = Replace(thisLine, "<AUTOIMPORT_GROUPNAME>", GroupName, Compare:=CompareMethod.Text)
                thisLine = Replace(thisLine, "<AUTOIMPORT_APPNAME>", ___BRGeneral.GetApplicationProductName(), Compare:=CompareMethod.Text)
                thisLine = Replace(thisLine, "<AUTOIMPORT_FILETITLE>", Path.GetFileNameWithoutExtension(filename), Compare:=CompareMethod.Text)
                thisLine = Replace(thisLine, "<AUTOIMPORT_FULLFILENAME>", filename, Compare:=CompareMethod.Text)
                thisLine = Replace(thisLine, "<AUTOIMPORT_FILENAME>", Path.GetFileName(filename), Compare:=CompareMethod.Text)
                thisLine = Replace(thisLine, "<AUTOIMPORT_HDREF>", mediaId, Compare:=CompareMethod.Text)
                thisLine = Replace(thisLine, "<AUTOIMPORT_MEDIAID>", mediaId, Compare:=CompareMethod.Text)
                thisLine = Replace(thisLine, "<AUTOIMPORT_DATETIME>", Format(Now, "General Date"), Compare:=CompareMethod.Text)
                thisLine = Replace(thisLine, "<AUTOIMPORT_NOTES>", notes, Compare:=CompareMethod.Text)
                thisLine = Replace(thisLine, "<AUTOIMPORT_COMPUTERNAME>", My.Computer.Name, Compare:=CompareMethod.Text)

                Select Case lineNo
                    Case 1
                        notifyParams.Title = thisLine
                    Case 2
                        notifyParams.LongText = thisLine
                    Case Else
                        notifyParams.FallbackInformation = thisLine
                End Select
            Next

            ' The task is started and not awaited, so the group carries on at once and send
            ' failures appear only as log entries. The group reference, converted with
            ' ToInvariantString, identifies the sender.
            Task.Run(Async Function()

                         Dim resultData As MyriadCore5.Connections.Responses.ObjectResult(Of List(Of Notifications.ChannelBase.SendSimpleNotificationResult)) = Await _MyriadDatabase.NotificationManager.SendNotificationAsync(notificationType, ToInvariantString(Me.Reference), notifyParams)
                         If resultData IsNot Nothing Then
                             If resultData.FailOrExceptionMessage > "" Then
                                 AddToLog($"Problem while sending notifications: {resultData.FailOrExceptionMessage}")
                             ElseIf resultData.Result IsNot Nothing Then
                                 For Each sendResult In resultData.Result
                                     ' Addresses that failed for one channel result are joined
                                     ' with line breaks into a single log entry.
                                     If sendResult?.FailedToSend IsNot Nothing AndAlso Not sendResult.FailedToSend.IsEmpty Then
                                         AddToLog($"Some notifications failed to send: {String.Join(vbCrLf, sendResult?.FailedToSend)}")
                                     End If
                                 Next
                             End If
                         End If
                     End Function)

            ___BRDebug.ExitMethod()
        End Sub
    End Class

End Namespace
