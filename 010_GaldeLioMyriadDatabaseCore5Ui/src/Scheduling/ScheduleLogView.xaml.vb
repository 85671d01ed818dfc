' A WPF tile that lets the user schedule, unschedule, schedule adverts into, or remove adverts
' from a station's playout log over a chosen date range. The host assigns the database, station
' view model, user and callback, then calls StartTile, whose StartupAsync loads the shared log,
' enabler code, default preset and default dates, and finally sets a reset event that
' SetInitialDates waits on. ScheduleMode drives the task captions and default dates, and the Start
' command runs StartProcessAsync, which picks one of four branches by mode. Each branch sets its
' own in-progress flag, read by CanStart and IsBusy, and most completed branches raise
' ProcessFinished. Presets are written to and read from schedule storage and applied to the task
' flags and category order held in Params.
Imports System.Threading
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports Prism.Commands
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore5.Adverts
Imports GaldeLio.MyriadDatabaseCore5.Geo
Imports GaldeLio.MyriadDatabaseCore5.Scheduling
Imports GaldeLio.MyriadDatabaseCore5.Schedule.Storage
Imports GaldeLio.MyriadDatabaseCore5.Stations
Imports GaldeLio.MyriadDatabaseCore5.Users
Imports GaldeLio.MyriadMediaEngineCore5
Imports Newtonsoft.Json

Namespace Scheduling

''' <summary>
''' Implements the tile interfaces so a host can start it, give it a database and station, and
''' receive DisplayLogView requests. All state lives in instance fields, and every handler below
''' runs on the UI thread, including the code after each Await in the Async Sub methods.
''' </summary>
Public Class ScheduleLogView
        Inherits UserControl
        Implements INotifyPropertyChanged
        Implements IViewTileLogEditable
        Implements IViewTileStation
        Implements IViewTileDatabase

#Region "INotifyPropertyChanged"

        Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Helper method which makes OnPropertyChanged easier to use
        ''' </summary>
        ''' <param name="propName"></param>
        Protected Friend Sub NotifyPropertyChanged(propName As String)
            ' The name passed in must match the bound property name exactly, because WPF bindings
            ' only refresh the property whose name arrives in the event args; a typo fails
            ' silently.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

#End Region

#Region "IViewTile"

        ''' <summary>
        ''' Built in a field initialiser with Me, so the watcher exists before any tile method runs;
        ''' StartProcessAsync records each run through its TrackEvent.
        ''' </summary>
        Private _MetricsWatcher As New ViewWatcher(Me)
        ReadOnly Property MetricsWatcher As ViewWatcher Implements IViewTile.MetricsWatcher
            Get
                Return _MetricsWatcher
            End Get
        End Property

        ''' <summary>
        ''' Fixed values exposed through the tile interface: the title shown by the host and a False
        ''' ribbon flag, so this tile never asks for a ribbon.
        ''' </summary>
        Private _TileTitle As String = "Schedule Log"
        ReadOnly Property TileTitle As String Implements IViewTile.TileTitle
            Get
                Return _TileTitle
            End Get
        End Property

        Private _HasRibbon As Boolean = False
        ReadOnly Property HasRibbon As Boolean Implements IViewTile.HasRibbon
            Get
                Return _HasRibbon
            End Get
        End Property

        Public Property IsRibbonMinimised As Boolean Implements IViewTile.IsRibbonMinimised

        Public Property SharedSettings As SharedSettings Implements IViewTile.SharedSettings

        Public Property LayoutEditingActive As Boolean Implements IViewTile.LayoutEditingActive

        ''' <summary>
        ''' Returns True without reading the element, so restoring a saved layout always succeeds;
        ''' GetXml below returns Nothing because this tile keeps no layout state of its own.
        ''' </summary>
        Public Function SetXml(x As XElement, layoutBasePath As String) As Boolean Implements IViewTile.SetXml
            'No xml to set
            Return True
        End Function

        Public Function GetXml() As XElement Implements IViewTile.GetXml
            'No xml in this tile
            Return Nothing
        End Function

        ''' <summary>
        ''' StartTile and RestartTile both fire StartupAsync without waiting for it, since it is an
        ''' Async Sub; it needs the database and station view model to be assigned first, otherwise
        ''' it returns at once and the startup event is never set.
        ''' </summary>
        Public Sub StartTile() Implements IViewTile.StartTile
            'Read the initial Log data
            StartupAsync()
        End Sub

        Public Sub RestartTile() Implements IViewTile.RestartTile
            'Read the initial Log data
            StartupAsync()
        End Sub

        ''' <summary>
        ''' Stop and logout do nothing here; references are only dropped by the Unloaded handler
        ''' near the end of the class.
        ''' </summary>
        Public Sub StopTile(unloading As Boolean) Implements IViewTile.StopTile
        End Sub

        Public Sub ProcessUserLoggingOut() Implements IViewTile.ProcessUserLoggingOut
        End Sub

#End Region

#Region "IViewTileStation"

        ''' <summary>
        ''' StationId is the id used for presets and DisplayLogView requests, and
        ''' AttributesStationId is the id used to read and count song and link categories;
        ''' LockToStationId is only stored here.
        ''' </summary>
        Public Property LockToStationId As Integer Implements IViewTileStation.LockToStationId

        Public Property StationId As Integer Implements IViewTileStation.StationId

        Public Property AttributesStationId As Integer Implements IViewTileStation.AttributesStationId

#End Region

#Region "IViewTileLog"

        ''' <summary>
        ''' Raised after a successful Schedule or ScheduleAdverts run when the Show Scheduled Log
        ''' task is both visible and ticked, asking the host to open a log view at the first
        ''' processed hour.
        ''' </summary>
        Public Event DisplayLogView As IViewTileLogEditable.DisplayLogViewEventHandler Implements IViewTileLogEditable.DisplayLogView

#End Region

#Region "IViewTileDatabase"

        ''' <summary>
        ''' Equality short-circuits only when a database is already held, so assigning Nothing twice
        ''' still raises the notification. Clearing the database writes the _Log field directly
        ''' rather than the Log property, so no Log, IsBusy or Presets notifications are raised for
        ''' that clear, but the WithEvents field still detaches the log's handlers.
        ''' </summary>
        <NotifyParentProperty(True)> Public Property MyriadDatabase As MyriadDatabase Implements IViewTileDatabase.MyriadDatabase
            Get
                Return _MyriadDatabase
            End Get
            Set(value As MyriadDatabase)
                If Not _MyriadDatabase Is Nothing Then
                    If _MyriadDatabase.Equals(value) = True Then Exit Property
                End If
                _MyriadDatabase = value
                If _MyriadDatabase Is Nothing Then _Log = Nothing
                NotifyPropertyChanged("MyriadDatabase")
            End Set
        End Property
        Private _MyriadDatabase As MyriadDatabase

#End Region

#Region "Log"

        ''' <summary>
        ''' WithEvents lets the Handles clauses below follow whichever log is assigned; each new
        ''' assignment detaches the old log's PropertyChanged and HoursChangedEvent handlers and
        ''' attaches the new one's.
        ''' </summary>
        Private WithEvents _Log As MyriadLog

        ''' <summary>
        ''' Only StartupAsync sets this. The setter also notifies IsBusy and Presets because both
        ''' getters read _Log. The cached _Presets list is not reset here, so the Presets getter
        ''' only rereads storage while that cache is Nothing.
        ''' </summary>
        Public Property Log As MyriadLog
            Get
                Return _Log
            End Get
            Private Set(value As MyriadLog)
                If Not _Log Is Nothing Then
                    If _Log.Equals(value) Then Exit Property
                End If
                _Log = value
                NotifyPropertyChanged("Log")
                NotifyPropertyChanged("IsBusy")
                NotifyPropertyChanged("Presets")
            End Set
        End Property

        ''' <summary>
        ''' Returns False whenever there is no log, even if a process flag is still set; otherwise
        ''' it is True while any of the four per-branch flags is set, which lets bindings disable
        ''' inputs during a run.
        ''' </summary>
        ReadOnly Property IsBusy As Boolean
            Get
                If _Log Is Nothing Then Return False
                If _SchedulingInProgress Then Return True
                If _RemovingInProgress Then Return True
                If _ScheduleAdvertsInProgress Then Return True
                If _RemoveAdvertsInProgress Then Return True
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Only AutoScheduleActive matters here, because CanStart refuses to start while the log
        ''' runs its own automatic scheduling, so the command must be re-queried whenever that flag
        ''' changes.
        ''' </summary>
        Private Sub _Log_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _Log.PropertyChanged
            Select Case e.PropertyName
                Case "AutoScheduleActive"
                    StartProcessCommand.RaiseCanExecuteChanged()
                    NotifyPropertyChanged("IsBusy")
            End Select
        End Sub

        ''' <summary>
        ''' Added, deleted or newly scheduled hours refresh the caption with setDates False, so the
        ''' user's chosen range survives changes made elsewhere; other change types are ignored.
        ''' </summary>
        Private Sub _Log_HoursChangedEvent(sender As ILog, startHourUtc As Date, endHourUtc As Date, changeType As ILog.HoursChangeTypeEnum) Handles _Log.HoursChangedEvent
            Select Case changeType
                Case _
                    ILog.HoursChangeTypeEnum.HourAdded,
                    ILog.HoursChangeTypeEnum.HourDeleted,
                    ILog.HoursChangeTypeEnum.HoursScheduled
                    UpdateDateDisplay(False)
            End Select
        End Sub

#End Region

#Region "Station Info View Model"

        ''' <summary>
        ''' ShowEditPassOrderButtons is notified as well because it reads EnablerCodeInfo from this
        ''' view model; the move commands are not re-queried here, only when the selection or list
        ''' order changes.
        ''' </summary>
        Public Property StationInfoViewModel As StationInfoViewModel
            Get
                Return _StationInfoViewModel
            End Get
            Set(value As StationInfoViewModel)
                If Not _StationInfoViewModel Is Nothing Then
                    If _StationInfoViewModel.Equals(value) = True Then Exit Property
                End If
                _StationInfoViewModel = value
                NotifyPropertyChanged("StationInfoViewModel")
                NotifyPropertyChanged("ShowEditPassOrderButtons")
            End Set
        End Property
        Private _StationInfoViewModel As StationInfoViewModel

#End Region

#Region "Current User"

        ''' <summary>
        ''' The user given here is copied into the AutoSchedule, UnScheduler, advert merge and
        ''' remove-advert parameters when a run starts.
        ''' </summary>
        <NotifyParentProperty(True)> Public Property CurrentUser As MyriadUser Implements IViewTile.CurrentUser
            Get
                Return _CurrentUser
            End Get
            Set(value As MyriadUser)
                If Not _CurrentUser Is Nothing Then
                    If _CurrentUser.Equals(value) Then Exit Property
                End If
                _CurrentUser = value
                NotifyPropertyChanged("CurrentUser")
            End Set
        End Property
        Private _CurrentUser As MyriadUser

#End Region

#Region "App Callback"

        ''' <summary>
        ''' Used for the docked progress bar and to forward report item clicks; most call sites use
        ''' ?. so a missing callback only loses those features.
        ''' </summary>
        Public Property AppCallback As IAppCallback Implements IViewTileDatabase.AppCallback
            Get
                Return _AppCallback
            End Get
            Set(value As IAppCallback)
                If Not _AppCallback Is Nothing Then
                    If _AppCallback.Equals(value) Then Exit Property
                End If
                _AppCallback = value
                NotifyPropertyChanged("AppCallback")
            End Set
        End Property
        Private _AppCallback As IAppCallback

#End Region

#Region "Initial Dates"

        ''' <summary>
        ''' Called just after we are created by the startup process
        ''' </summary>
        ''' <param name="startDateUtc"></param>
        ''' <param name="endDateUtc"></param>
        Public Async Sub SetInitialDates(startDateUtc As Date, endDateUtc As Date)

            'Wait for the start process to complete off the UI thread, which its awaited steps need
            Await Task.Run(Sub() StartedResetEvent.Wait())

            ' Dates are applied only after startup has finished. StartupAsync calls
            ' UpdateDateDisplay(True), which would otherwise overwrite them. The wait is released
            ' only once StartupAsync reaches its Try. Its early exits on a missing database or
            ' station model never set the event, so the dates then wait for a later start.
            With Params
                ' StartedResetEvent is never reset in this class, so once any startup has
                ' finished, later calls skip the wait and apply their dates straight away.
                .StartDateTimeUtc = startDateUtc
                .EndDateTimeUtc = endDateUtc
            End With
        End Sub

        ''' <summary>
        ''' Reads the latest date from the Log to set up defaults and refresh the caption
        ''' </summary>
        ''' <param name="setDates"></param>
        Private Sub UpdateDateDisplay(setDates As Boolean)
            ' With no log there is no last sequence to read, so only the caption changes and
            ' Params keeps whatever dates it held.
            If _Log Is Nothing Then
                ScheduledUntilCaption = "n/a"
                Exit Sub
            End If

            ' ReadLastSequence runs synchronously on the UI thread, so the wait cursor covers it
            ' and is removed when the Using block disposes it.
            Using New WaitCursor
                Dim latestScheduledItem As LogItemSequence = _Log.ReadLastSequence
                ' A SequenceBase above zero means at least one hour is scheduled; otherwise the
                ' caption says so and the dates in Params are left as they were, whatever setDates
                ' is.
                If latestScheduledItem.SequenceBase > 0 Then
                    ' The sequence base gives the start of the last scheduled hour in UTC; in
                    ' local time plus one hour minus one second it is that hour's last second. For
                    ' a last hour starting at 14:00 local the caption shows 14:59:59 on that day
                    ' in the culture's full "F" format.
                    Dim rDate As Date = LogItemSequence.GetUtcDateTimeFromSequenceBase(latestScheduledItem.SequenceBase)
                    rDate = rDate.ToLocalTime
                    rDate = rDate.AddHours(1)
                    rDate = rDate.AddSeconds(-1)
                    ScheduledUntilCaption = rDate.ToString("F")
                    If setDates = True Then
                        Select Case ScheduleMode
                            Case ScheduleLogViewModeEnum.Schedule
                                'Default to start from after the latest hour available to today at 23:59 or after the last hour available
                                'Also deal with conversion between local & UTC which uses a different week start instead of trying to start monday
                                With Params
                                    ' Schedule mode starts at the hour after the last scheduled
                                    ' one and ends at the last second of that local day. For a
                                    ' last hour at 14:00 UTC in a UTC+1 zone, the start is 15:00
                                    ' UTC (16:00 local) and the end is 23:59:59 local, stored as
                                    ' 22:59:59 UTC.
                                    rDate = LogItemSequence.GetUtcDateTimeFromSequenceBase(latestScheduledItem.SequenceBase)
                                    rDate = rDate.AddHours(1)
                                    .StartDateTimeUtc = rDate.ToUniversalTime
                                    rDate = .StartDateTimeUtc 'Get this value back in the Local Timezone to calc the end date
                                    rDate = rDate.ToLocalTime
                                    rDate = rDate.Date
                                    rDate = rDate.AddDays(1)
                                    rDate = rDate.AddSeconds(-1)
                                    .EndDateTimeUtc = rDate.ToUniversalTime
                                End With
                            Case ScheduleLogViewModeEnum.UnSchedule
                                'Default to start from latest midnight 
                                'Also deal with conversion between local & UTC which uses a different week start instead of trying to start monday
                                With Params
                                    ' Unschedule mode runs from local midnight of the day holding
                                    ' the last scheduled hour up to that hour's own UTC start
                                    ' time. With a last hour at 14:00 local, the range is 00:00 to
                                    ' 14:00 local on that day.
                                    rDate = LogItemSequence.GetUtcDateTimeFromSequenceBase(latestScheduledItem.SequenceBase)
                                    rDate = rDate.ToLocalTime
                                    rDate = rDate.Date
                                    .StartDateTimeUtc = rDate.ToUniversalTime
                                    .EndDateTimeUtc = latestScheduledItem.SequenceBaseDateTimeUtc
                                End With
                            Case ScheduleLogViewModeEnum.ScheduleAdverts
                                'Default to start from latest midnight
                                'Also deal with conversion between local & UTC which uses a different week start instead of trying to start monday
                                With Params
                                    ' Schedule-adverts mode covers the whole local day holding the
                                    ' last scheduled hour. The end is worked out on the UTC start
                                    ' itself: in UTC+1, local midnight is 23:00 UTC the day
                                    ' before, and adding one day less one second gives 22:59:59
                                    ' UTC, which is 23:59:59 local.
                                    rDate = LogItemSequence.GetUtcDateTimeFromSequenceBase(latestScheduledItem.SequenceBase)
                                    rDate = rDate.ToLocalTime
                                    rDate = rDate.Date
                                    .StartDateTimeUtc = rDate.ToUniversalTime
                                    rDate = .StartDateTimeUtc 'Get this value back in the Local Timezone to calc the end date
                                    rDate = rDate.AddDays(1)
                                    .EndDateTimeUtc = rDate.AddSeconds(-1)
                                End With
                            Case ScheduleLogViewModeEnum.RemoveAdverts
                                'Default to start from latest midnight
                                'Also deal with conversion between local & UTC which uses a different week start instead of trying to start monday
                                With Params
                                    ' Remove-adverts mode uses the same range as unschedule mode:
                                    ' local midnight of the last scheduled day up to the start of
                                    ' the last scheduled hour.
                                    rDate = LogItemSequence.GetUtcDateTimeFromSequenceBase(latestScheduledItem.SequenceBase)
                                    rDate = rDate.ToLocalTime
                                    rDate = rDate.Date
                                    .StartDateTimeUtc = rDate.ToUniversalTime
                                    .EndDateTimeUtc = latestScheduledItem.SequenceBaseDateTimeUtc
                                End With
                        End Select
                    End If
                Else
                    ScheduledUntilCaption = "(No scheduled logs available)"
                End If
            End Using
        End Sub

        ''' <summary>
        ''' The equality short-circuit only applies once a caption is held; the field starts as
        ''' "n/a" so the first real caption always notifies.
        ''' </summary>
        Public Property ScheduledUntilCaption As String
            Get
                Return _ScheduledUntilCaption
            End Get
            Set(value As String)
                If Not _ScheduledUntilCaption Is Nothing Then
                    If _ScheduledUntilCaption.Equals(value) Then Exit Property
                End If
                _ScheduledUntilCaption = value
                NotifyPropertyChanged("ScheduledUntilCaption")
            End Set
        End Property
        Private _ScheduledUntilCaption As String = "n/a"

        ''' <summary>
        ''' Only StartupAsync sets this: it is False when enhanced scheduling is off or log import
        ''' is set to import only, and True otherwise.
        ''' </summary>
        Public Property ShowAdvancedScheduleModeOptions As Boolean
            Get
                Return _ShowAdvancedScheduleModeOptions
            End Get
            Private Set(value As Boolean)
                If _ShowAdvancedScheduleModeOptions.Equals(value) Then Exit Property
                _ShowAdvancedScheduleModeOptions = value
                NotifyPropertyChanged("ShowAdvancedScheduleModeOptions")
            End Set
        End Property
        Private _ShowAdvancedScheduleModeOptions As Boolean

        ''' <summary>
        ''' Holds every user choice: the date range, task flags and category lists. Some methods
        ''' write through the _Params field rather than this property; they change the same instance
        ''' that bindings watch. StartProcessAsync reads it once through a With block, so a Params
        ''' replaced during a run does not affect the branch already running.
        ''' </summary>
        Public Property Params As ScheduleLogParams
            Get
                Return _Params
            End Get
            Set(value As ScheduleLogParams)
                If Not _Params Is Nothing Then
                    If _Params.Equals(value) Then Exit Property
                End If
                _Params = value
                NotifyPropertyChanged("Params")
            End Set
        End Property
        Private _Params As New ScheduleLogParams

        ''' <summary>
        ''' A WPF element's Language defaults to en-US, so setting it from the thread's current
        ''' culture makes bound dates and numbers use the user's regional format.
        ''' </summary>
        Private Sub ScheduleLogView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
            'Calculate the correct culture usage for displaying dates on our generic views
            Language = XmlLanguage.GetLanguage(Thread.CurrentThread.CurrentCulture.Name)
        End Sub

        ''' <summary>
        ''' Rewrites the step captions and prefixes for the current mode. In Schedule mode it reads
        ''' the database settings and the log's station settings without null checks, so it must
        ''' only run after both are set, as StartupAsync does before calling it.
        ''' </summary>
        Private Sub UpdateTaskCaptions()
            With Params
                Select Case ScheduleMode
                    Case ScheduleLogViewModeEnum.Schedule
                        ' And binds tighter than OrElse, so this reads as "enhanced mode off
                        ' OrElse (import enabled And import-only priority)". Either case gives the
                        ' short layout, where one step creates the whole log and adverts become
                        ' step 2; otherwise the template, songs and links are separate steps and
                        ' adverts become step 4.
                        If MyriadDatabase.DatabaseSettings.Scheduling.EnhancedMode = False _
                           OrElse Log.StationSettings.MainLogs.IsImportEnabled And Log.StationSettings.LogImport.Priority = StationSettings.LogImportPriorityEnum.LogImportOnly _
                           Then
                            ' When both conditions hold, the import caption wins. If enhanced mode
                            ' is off and import-only is set, the log comes from files and the
                            ' caption says so.
                            If Log.StationSettings.MainLogs.IsImportEnabled And Log.StationSettings.LogImport.Priority = StationSettings.LogImportPriorityEnum.LogImportOnly _
                                Then
                                .CreateScheduleTask.Caption = "Import the Log from the log files"
                            ElseIf MyriadDatabase.DatabaseSettings.Scheduling.EnhancedMode = False Then
                                .CreateScheduleTask.Caption = "Schedule Songs and Links"
                            End If
                            .ScheduleAdvertsTask.CaptionPrefix = "Step 2:"
                            .ShowWarningsTask.CaptionPrefix = "Step 3:"
                            .ShowScheduledLogTask.CaptionPrefix = "Step 4:"
                        Else
                            .CreateScheduleTask.Caption = "Create/Import the Schedule Template"
                            .ScheduleAdvertsTask.CaptionPrefix = "Step 4:"
                            .ShowWarningsTask.CaptionPrefix = "Step 5:"
                            .ShowScheduledLogTask.CaptionPrefix = "Step 6:"
                        End If
                        .ScheduleSongsTask.Caption = "Schedule Songs from these categories in this order:"
                        .ScheduleLinksTask.Caption = "Schedule Links from these categories in this order:"
                        ' The station's ScheduleAdverts setting decides whether this step builds
                        ' breaks from scheduled adverts or merges breaks from advert log files,
                        ' and the caption follows it.
                        If Log.StationSettings.Scheduling.ScheduleAdverts Then
                            .ScheduleAdvertsTask.Caption = "Schedule Adverts into Advert Breaks"
                        Else
                            .ScheduleAdvertsTask.Caption = "Merge the Advert Breaks from advert log files"
                        End If
                        .ScheduleAdvertsTask.ShowCheckBox = True

                    ' Only the song, link and advert captions change for unscheduling; the other
                    ' captions and prefixes keep whatever the previous mode last set.
                    Case ScheduleLogViewModeEnum.UnSchedule
                        .ScheduleSongsTask.Caption = "Unschedule Songs from these categories:"
                        .ScheduleLinksTask.Caption = "Unschedule Links from these categories:"
                        .ScheduleAdvertsTask.CaptionPrefix = "Step 4"
                        .ScheduleAdvertsTask.Caption = "Remove all adverts from the Advert Breaks"
                        .ScheduleAdvertsTask.ShowCheckBox = True

                    Case ScheduleLogViewModeEnum.ScheduleAdverts
                        .ScheduleAdvertsTask.CaptionPrefix = "Step 1:"
                        .ScheduleAdvertsTask.ShowCheckBox = False
                        ' Unlike the Schedule branch this one checks each level with ?., so it
                        ' still picks the merge caption when no log or settings are loaded.
                        If Log?.StationSettings?.Scheduling IsNot Nothing AndAlso Log.StationSettings.Scheduling.ScheduleAdverts Then
                            .ScheduleAdvertsTask.Caption = "Schedule all advert breaks and re-merge for any existing scheduled hours"
                        Else
                            .ScheduleAdvertsTask.Caption = "Merge the Advert Breaks"
                        End If
                        .ShowWarningsTask.CaptionPrefix = "Step 2:"
                        .ShowScheduledLogTask.CaptionPrefix = "Step 3:"

                    Case ScheduleLogViewModeEnum.RemoveAdverts
                        ' Remove-adverts only changes the advert step's prefix and caption; its
                        ' check box and the other captions keep their last values.
                        .ScheduleAdvertsTask.CaptionPrefix = "Step 1:"
                        .ScheduleAdvertsTask.Caption = "Remove all adverts from the Advert Breaks"

                End Select
            End With
        End Sub

        Private Sub FromDateTimeButton_Click(sender As Object, e As RoutedEventArgs) Handles FromDateTimeButton.Click
            Dim schDate As Date = Params.StartDateTimeUtc
            ' The picker is opened on the current UTC start and asked to allow only hour
            ' selection; the value it leaves in schDate is converted to UTC only when it returns
            ' True, so a cancelled dialog leaves Params untouched.
            If SelectDateTimeWindow.Show(Me, schDate, "Schedule from", "Select date/time", New SelectDateTimeWindow.SelectDateTimeWindowParams With {.TimeCanOnlySelectHours = True}) Then
                Params.StartDateTimeUtc = schDate.ToUniversalTime
            End If
        End Sub

        Private Sub ToDateTimeButton_Click(sender As Object, e As RoutedEventArgs) Handles ToDateTimeButton.Click
            Dim schDate As Date = Params.EndDateTimeUtc
            ' The same flow for the end of the range; a cancelled dialog keeps the existing end
            ' date.
            If SelectDateTimeWindow.Show(Me, schDate, "Schedule to", "Select date/time", New SelectDateTimeWindow.SelectDateTimeWindowParams With {.TimeCanOnlySelectHours = True}) Then
                Params.EndDateTimeUtc = schDate.ToUniversalTime
            End If
        End Sub

        ''' <summary>
        ''' Quick range choices bound as the command parameter of SelectDateRangeCommand.
        ''' </summary>
        Public Enum DateTimeSelectionEnum
            Today
            Tomorrow
            ThisWeek
            NextWeek
            Next2Weeks
        End Enum

        ''' <summary>
        ''' The parameter is nullable so a missing or empty CommandParameter can reach
        ''' SelectDateRange, which then does nothing.
        ''' </summary>
        Public ReadOnly Property SelectDateRangeCommand As New DelegateCommand(Of DateTimeSelectionEnum?)(AddressOf SelectDateRange)

        Public Sub SelectDateRange(range As DateTimeSelectionEnum?)
            If range Is Nothing Then Exit Sub

            'Adjust for the current or next week
            Dim firstDayOfTheWeek As DayOfWeek = Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
            ' The week start is local midnight of the culture's first day of the week. Sunday has
            ' DayOfWeek value 0, so it is handled on its own to avoid a negative difference with a
            ' Monday-first culture.
            Dim thisWeeksStartUtc As Date
            Dim currentDate As Date = Date.Today
            If currentDate.DayOfWeek = DayOfWeek.Sunday Then
                If firstDayOfTheWeek = DayOfWeek.Monday Then
                    'Old code to start the week with monday
                    thisWeeksStartUtc = currentDate.Date.AddDays(-6)
                Else
                    'We dont need to subtract to find the start of this week
                    thisWeeksStartUtc = currentDate.Date
                End If
            Else
                ' Otherwise the offset is today's DayOfWeek minus the first day. On a Wednesday
                ' (3) with a Monday-first culture (1) it goes back 2 days to Monday; with a
                ' Sunday-first culture (0) it goes back 3 days.
                thisWeeksStartUtc = currentDate.Date.AddDays(-(currentDate.DayOfWeek - firstDayOfTheWeek))
            End If

            Select Case range.Value
                Case DateTimeSelectionEnum.Today
                    With _Params
                        ' Today runs from local midnight to 23:59:59 local and Tomorrow covers the
                        ' next local day the same way; each bound is converted to UTC only after
                        ' the local arithmetic.
                        .StartDateTimeUtc = Date.Now.Date.ToUniversalTime
                        .EndDateTimeUtc = Date.Now.Date.AddDays(1).AddSeconds(-1).ToUniversalTime
                    End With
                Case DateTimeSelectionEnum.Tomorrow
                    With _Params
                        .StartDateTimeUtc = Date.Now.Date.AddDays(1).ToUniversalTime
                        .EndDateTimeUtc = Date.Now.Date.AddDays(2).AddSeconds(-1).ToUniversalTime
                    End With
                Case DateTimeSelectionEnum.ThisWeek
                    _Params.StartDateTimeUtc = thisWeeksStartUtc.ToUniversalTime
                    ' For week ranges the end is worked out from the UTC start: seven days less
                    ' one second, so a week starting Monday 00:00 local ends Sunday 23:59:59
                    ' local.
                    _Params.EndDateTimeUtc = _Params.StartDateTimeUtc.AddDays(7).AddSeconds(-1)
                Case DateTimeSelectionEnum.NextWeek
                    _Params.StartDateTimeUtc = thisWeeksStartUtc.AddDays(7).ToUniversalTime
                    _Params.EndDateTimeUtc = _Params.StartDateTimeUtc.AddDays(7).AddSeconds(-1)
                Case DateTimeSelectionEnum.Next2Weeks
                    ' Next 2 Weeks starts at next week's first day and spans fourteen days, so a
                    ' Monday 1st start ends on Sunday the 14th at 23:59:59.
                    _Params.StartDateTimeUtc = thisWeeksStartUtc.AddDays(7).ToUniversalTime
                    _Params.EndDateTimeUtc = _Params.StartDateTimeUtc.AddDays(14).AddSeconds(-1)
            End Select
            'Automatically updated whilst binding properties are bound to .Params
        End Sub

#End Region

#Region "Song/Link Category Move functions"

        ''' <summary>
        ''' Typed as Object, unlike the down command, so the item is cast with CType in both
        ''' methods; a non-null item must be a CategoryDisplayTask or the cast throws.
        ''' </summary>
        Public ReadOnly Property MoveCategoryUpCommand As New DelegateCommand(Of Object)(AddressOf MoveCategoryUp, AddressOf CanMoveCategoryUp)

        ''' <summary>
        ''' The Schedule Plus enabler is required before any reordering is allowed. The song list is
        ''' checked first, then the link list; IndexOf above zero means the item exists and is not
        ''' already first.
        ''' </summary>
        Private Function CanMoveCategoryUp(item As Object) As Boolean
            If item Is Nothing Then Return False
            If Params Is Nothing Then Return False
            If StationInfoViewModel?.EnablerCodeInfo Is Nothing Then Return False
            If Not StationInfoViewModel.EnablerCodeInfo.SchedulePlus Then Return False
            With Params
                If .SongCategories.IndexOf(CType(item, ScheduleLogParams.CategoryDisplayTask)) > 0 Then Return True
                If .LinkCategories.IndexOf(CType(item, ScheduleLogParams.CategoryDisplayTask)) > 0 Then Return True
            End With
            Return False
        End Function

        ''' <summary>
        ''' Does not recheck the enabler and relies on CanMoveCategoryUp having gated the command.
        ''' Move on the ObservableCollection updates the bound list in place, for example from index
        ''' 2 to 1, and both commands are re-queried because the item's position at either end may
        ''' have changed.
        ''' </summary>
        Private Sub MoveCategoryUp(item As Object)
            If item Is Nothing Then Exit Sub
            If Params Is Nothing Then Exit Sub
            With Params
                Dim i As Integer
                i = .SongCategories.IndexOf(CType(item, ScheduleLogParams.CategoryDisplayTask))
                If i > 0 Then
                    .SongCategories.Move(i, i - 1)
                    MoveCategoryUpCommand.RaiseCanExecuteChanged()
                    MoveCategoryDownCommand.RaiseCanExecuteChanged()
                    Exit Sub
                End If
                i = .LinkCategories.IndexOf(CType(item, ScheduleLogParams.CategoryDisplayTask))
                If i > 0 Then
                    .LinkCategories.Move(i, i - 1)
                    MoveCategoryUpCommand.RaiseCanExecuteChanged()
                    MoveCategoryDownCommand.RaiseCanExecuteChanged()
                End If
            End With
        End Sub

        Public ReadOnly Property MoveCategoryDownCommand As New DelegateCommand(Of ScheduleLogParams.CategoryDisplayTask)(AddressOf MoveCategoryDown, AddressOf CanMoveCategoryDown)

        ''' <summary>
        ''' The bounds 0 and Count - 2 exclude both a not-found result of -1 and the last item at
        ''' index Count - 1, since neither can move down.
        ''' </summary>
        Private Function CanMoveCategoryDown(item As ScheduleLogParams.CategoryDisplayTask) As Boolean
            If item Is Nothing Then Return False
            If Params Is Nothing Then Return False
            If StationInfoViewModel?.EnablerCodeInfo Is Nothing Then Return False
            If Not StationInfoViewModel.EnablerCodeInfo.SchedulePlus Then Return False
            With Params
                If IsInRange(.SongCategories.IndexOf(item), 0, .SongCategories.Count - 2) Then Return True
                If IsInRange(.LinkCategories.IndexOf(item), 0, .LinkCategories.Count - 2) Then Return True
            End With
            Return False
        End Function

        ''' <summary>
        ''' Mirrors MoveCategoryUp: it tries the song list first and stops after the first move, so
        ''' an item appears to belong to one list at most.
        ''' </summary>
        Private Sub MoveCategoryDown(item As ScheduleLogParams.CategoryDisplayTask)
            If item Is Nothing Then Exit Sub
            If Params Is Nothing Then Exit Sub
            With Params
                Dim i As Integer
                i = .SongCategories.IndexOf(item)
                If IsInRange(i, 0, .SongCategories.Count - 2) Then
                    .SongCategories.Move(i, i + 1)
                    MoveCategoryUpCommand.RaiseCanExecuteChanged()
                    MoveCategoryDownCommand.RaiseCanExecuteChanged()
                    Exit Sub
                End If
                i = .LinkCategories.IndexOf(item)
                If IsInRange(i, 0, .LinkCategories.Count - 2) Then
                    .LinkCategories.Move(i, i + 1)
                    MoveCategoryUpCommand.RaiseCanExecuteChanged()
                    MoveCategoryDownCommand.RaiseCanExecuteChanged()
                End If
            End With
        End Sub

#End Region

#Region "Category Selections"

        ''' <summary>
        ''' Both list boxes feed the single SelectedCategory, so the move commands act on whichever
        ''' category was picked or focused most recently in either list.
        ''' </summary>
        Private Sub SongCategoriesListBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles SongCategoriesListBox.SelectionChanged
            If e.AddedItems.Count > 0 AndAlso TypeOf e.AddedItems(0) Is ScheduleLogParams.CategoryDisplayTask Then
                SelectedCategory = CType(e.AddedItems(0), ScheduleLogParams.CategoryDisplayTask)
            End If
        End Sub

        ''' <summary>
        ''' GotFocus re-applies the list's current selection, so switching back to a list without
        ''' changing its selection still retargets SelectedCategory.
        ''' </summary>
        Private Sub SongCategoriesListBox_GotFocus(sender As Object, e As RoutedEventArgs) Handles SongCategoriesListBox.GotFocus
            If TypeOf SongCategoriesListBox.SelectedItem Is ScheduleLogParams.CategoryDisplayTask Then
                SelectedCategory = CType(SongCategoriesListBox.SelectedItem, ScheduleLogParams.CategoryDisplayTask)
            End If
        End Sub

        Private Sub LinkCategoriesListBox_GotFocus(sender As Object, e As RoutedEventArgs) Handles LinkCategoriesListBox.GotFocus
            If TypeOf LinkCategoriesListBox.SelectedItem Is ScheduleLogParams.CategoryDisplayTask Then
                SelectedCategory = CType(LinkCategoriesListBox.SelectedItem, ScheduleLogParams.CategoryDisplayTask)
            End If

        End Sub

        ''' <summary>
        ''' Left empty, so SelectedCategory keeps its value when focus leaves either list.
        ''' </summary>
        Private Sub CategoriesListBox_LostFocus(sender As Object, e As RoutedEventArgs) Handles SongCategoriesListBox.LostFocus, LinkCategoriesListBox.LostFocus
        End Sub

        Private Sub LinkCategoriesListBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles LinkCategoriesListBox.SelectionChanged
            If e.AddedItems.Count > 0 AndAlso TypeOf e.AddedItems(0) Is ScheduleLogParams.CategoryDisplayTask Then
                SelectedCategory = CType(e.AddedItems(0), ScheduleLogParams.CategoryDisplayTask)
            End If
        End Sub

#End Region

#Region "Move categories by drag/drop/move"

        ''' <summary>
        ''' True only in Schedule mode with the Schedule Plus enabler. It is notified from the
        ''' ScheduleMode and StationInfoViewModel setters, the two places its inputs change in this
        ''' class.
        ''' </summary>
        Public ReadOnly Property ShowEditPassOrderButtons As Boolean
            Get
                If StationInfoViewModel?.EnablerCodeInfo Is Nothing Then Return False
                If Not StationInfoViewModel.EnablerCodeInfo.SchedulePlus Then Return False
                Return _ScheduleMode = ScheduleLogViewModeEnum.Schedule
            End Get
        End Property

        ''' <summary>
        ''' Each new selection re-queries both move commands, because their CanExecute depends on
        ''' the selected item's index in its list.
        ''' </summary>
        Public Property SelectedCategory As ScheduleLogParams.CategoryDisplayTask
            Get
                Return _SelectedCategory
            End Get
            Set
                If Not _SelectedCategory Is Nothing Then
                    If _SelectedCategory.Equals(Value) Then Exit Property
                End If
                _SelectedCategory = Value
                NotifyPropertyChanged("SelectedCategory")

                MoveCategoryUpCommand.RaiseCanExecuteChanged()
                MoveCategoryDownCommand.RaiseCanExecuteChanged()
            End Set
        End Property
        Private _SelectedCategory As ScheduleLogParams.CategoryDisplayTask

#End Region

#Region "Schedule Mode"

        ''' <summary>
        ''' The mode is stored before UpdateDateDisplay runs because that method reads ScheduleMode
        ''' to choose the default range. Every change of mode therefore replaces the dates in Params
        ''' with that mode's defaults, then refreshes the captions and the Start command.
        ''' </summary>
        Public Property ScheduleMode As ScheduleLogViewModeEnum
            Get
                Return _ScheduleMode
            End Get
            Set
                If _ScheduleMode.Equals(Value) = True Then Exit Property
                _ScheduleMode = Value
                UpdateDateDisplay(True)
                UpdateTaskCaptions()
                StartProcessCommand.RaiseCanExecuteChanged()
                NotifyPropertyChanged("ScheduleMode")
                NotifyPropertyChanged("ShowEditPassOrderButtons")
            End Set
        End Property
        Private _ScheduleMode As ScheduleLogViewModeEnum

        ''' <summary>
        ''' Each mode menu item sets the mode and then closes the split button's drop-down; the
        ''' close sits in an empty Try so a failure there cannot undo the mode change. The three
        ''' handlers below follow the same pattern.
        ''' </summary>
        Private Sub ScheduleModeMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles ScheduleModeMenuItem.Click
            ScheduleMode = ScheduleLogViewModeEnum.Schedule
            Try
                StartProcessButton.IsOpen = False
            Catch ex As Exception

            End Try
        End Sub

        Private Sub UnScheduleModeMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles UnScheduleModeMenuItem.Click
            ScheduleMode = ScheduleLogViewModeEnum.UnSchedule
            Try
                StartProcessButton.IsOpen = False
            Catch ex As Exception

            End Try
        End Sub

        Private Sub ScheduleAdvertsModeMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles ScheduleAdvertsModeMenuItem.Click
            ScheduleMode = ScheduleLogViewModeEnum.ScheduleAdverts
            Try
                StartProcessButton.IsOpen = False
            Catch ex As Exception

            End Try
        End Sub

        Private Sub RemoveAdvertsModeMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles RemoveAdvertsModeMenuItem.Click
            ScheduleMode = ScheduleLogViewModeEnum.RemoveAdverts
            Try
                StartProcessButton.IsOpen = False
            Catch ex As Exception

            End Try
        End Sub

#End Region

#Region "Start Process"

        ''' <summary>
        ''' Prism only re-queries CanStart when RaiseCanExecuteChanged is called: on mode change, on
        ''' the log's AutoScheduleActive change, at the start and end of each branch, and once at
        ''' the end of startup.
        ''' </summary>
        Public ReadOnly Property StartProcessCommand As New DelegateCommand(AddressOf StartProcessAsync, AddressOf CanStart)

        ''' <summary>
        ''' Refuses to start without a database, station model or log, while the log's own
        ''' auto-scheduling is active, or while any branch of StartProcessAsync is still running.
        ''' </summary>
        Private Function CanStart() As Boolean
            If MyriadDatabase Is Nothing Then Return False
            If StationInfoViewModel?.Model Is Nothing Then Return False
            If _Log Is Nothing Then Return False
            If _Log.AutoScheduleActive Then Return False
            If _SchedulingInProgress Then Return False
            If _RemovingInProgress Then Return False
            If _ScheduleAdvertsInProgress Then Return False
            If _RemoveAdvertsInProgress Then Return False
            Return True
        End Function

        ''' <summary>
        ''' One flag per branch; each is set only after that branch's confirmation prompts and
        ''' cleared in its Finally block, so IsBusy and CanStart cover the processing itself but not
        ''' the dialogs before it.
        ''' </summary>
        Private _RemovingInProgress As Boolean
        Private _SchedulingInProgress As Boolean
        Private _ScheduleAdvertsInProgress As Boolean
        Private _RemoveAdvertsInProgress As Boolean

        ''' <summary>
        ''' Async Sub started by the Start command. It checks the preconditions and clock
        ''' assignments, records a metric, runs the branch for the current mode inside one wait
        ''' cursor, then clears every task's progress item so the bound progress bars empty.
        ''' </summary>
        Private Async Sub StartProcessAsync()
            ___BRDebug.EnterMethod2(DebugMode.Normal, "")

            If MyriadDatabase Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.Normal, "Cannot Schedule/Import hours, no Database object")
                Exit Sub
            End If
            ' CanStart has already required a station model, so this is expected to be non-null
            ' when the command runs.
            Dim currentStation As StationInfo = StationInfoViewModel.Model
            If _Log Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.Normal, "Cannot Schedule/Import hours, no Log object")
                Exit Sub
            End If

            ' Clock assignments are only required for a station with no parent, and only when log
            ' import is not enabled with a priority other than ScheduleFirst. The check runs in
            ' every mode, including unschedule and remove-adverts.
            If currentStation?.ParentStationId Is Nothing _
                AndAlso Not (_Log.StationSettings.MainLogs.IsImportEnabled AndAlso _Log.StationSettings.LogImport.Priority <> StationSettings.LogImportPriorityEnum.ScheduleFirst) Then
                Dim clocks As ClockAssignmentSet = Await MyriadDatabase.ScheduleStorage.ReadClockAssignmentSetAsync(0, currentStation.FamilyStationId, False)
                ' A missing or empty assignment set stops the run before the wait cursor is
                ' created, so nothing needs to be undone.
                If clocks Is Nothing OrElse clocks.ClockAssignmentItems.Count = 0 Then
                    MessageBox.Show("You either need to assign some Clocks into the Clock Assignment window, or enable Log Import in Database settings before you can schedule or import log files semi-automatically" & vbNewLine & vbNewLine &
                                    "(You can still manually import a specified Log file using the drop down ribbon options)",
                                    ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                    ___BRDebug.ExitMethod2(DebugMode.Normal, "Log Import disabled, no Clock Assignments")
                    Exit Sub
                End If
            End If

            'Use a waitcursor that I can pass into other functions so we take the "locked" cursor off when we are waiting for user to respond to messageboxes
            Using busyCursor As New WaitCursor

                'Grab the params before we start processing to prevent any accidents!
                With Params
                    ' The metric records the mode name and the hour count rounded up. A range from
                    ' 00:00 to 23:59:59 is 23.9997 hours, which becomes 24.
                    Dim metricParameters As New Dictionary(Of String, String) From {
                        {NameOf(ScheduleMode), ScheduleMode.ToString}
                    }
                    Dim metricNumbers As New Dictionary(Of String, Double) From {
                        {"NumberHours", Math.Ceiling((.EndDateTimeUtc - .StartDateTimeUtc).TotalHours)}
                    }
                    MetricsWatcher.TrackEvent("StartProcess", metricParameters, metricNumbers)

                    Select Case ScheduleMode
                        Case ScheduleLogViewModeEnum.Schedule
                            Try
                                Try
                                    ' The flag and both notifications come before the first Await
                                    ' so the UI shows busy and the Start button disables for the
                                    ' whole run.
                                    _SchedulingInProgress = True
                                    StartProcessCommand.RaiseCanExecuteChanged()
                                    NotifyPropertyChanged("IsBusy")

                                    Dim sch As New AutoSchedule(MyriadDatabase, currentStation.StationId)

                                    ' The scheduler gets the range, the reason, the log's current
                                    ' QaeState and the wait cursor, so it can lift the cursor
                                    ' while it shows its own prompts. SilentMode False lets those
                                    ' prompts appear.
                                    Dim schParams As New AutoSchedule.AutoScheduleParams(Me, .StartDateTimeUtc, .EndDateTimeUtc, AutoSchedule.AutoScheduleParams.ReasonEnum.Schedule, _Log.QaeState, busyCursor) With {
                                        .CurrentUser = CurrentUser,
                                        .SilentMode = False,
                                        .AppCallback = _AppCallback
                                    }
                                    ' A fresh ProgressItem each run keeps the bound template
                                    ' progress from showing the last run's value; the same object
                                    ' is handed to the scheduler, which reports through it.
                                    .CreateScheduleTask.Progress = New ProgressItem
                                    schParams.CreateScheduleTemplateProgress = .CreateScheduleTask.Progress
                                    If .ScheduleSongsTask.IsActive Then
                                        ' ToList copies the current order, so reordering in the UI
                                        ' during the run does not change what the scheduler sees.
                                        ' Active categories get a ProgressItem if they lack one,
                                        ' and any category that has one is reset to 0; inactive
                                        ' categories without one stay Nothing.
                                        schParams.SongCategoryScheduleOrder = .SongCategories.ToList
                                        For Each sc As ScheduleLogParams.CategoryDisplayTask In schParams.SongCategoryScheduleOrder
                                            If sc.IsActive Then
                                                If sc.Progress Is Nothing Then sc.Progress = New ProgressItem
                                            End If
                                            If sc.Progress IsNot Nothing Then sc.Progress.Progress = 0
                                        Next
                                    Else
                                        ' When the songs step is unticked the scheduler is told to
                                        ' bypass songs instead of receiving an empty order list.
                                        schParams.BypassSongScheduling = True
                                    End If
                                    If .ScheduleLinksTask.IsActive Then
                                        schParams.LinkCategoryScheduleOrder = .LinkCategories.ToList
                                        For Each sc As ScheduleLogParams.CategoryDisplayTask In schParams.LinkCategoryScheduleOrder
                                            If sc.IsActive Then
                                                If sc.Progress Is Nothing Then sc.Progress = New ProgressItem
                                            End If
                                            If sc.Progress IsNot Nothing Then sc.Progress.Progress = 0
                                        Next
                                    Else
                                        schParams.BypassLinkScheduling = True
                                    End If
                                    ' A ticked advert step forces a merge with its own progress
                                    ' item. An unticked step turns off both the optional and the
                                    ' forced merge.
                                    If .ScheduleAdvertsTask.IsActive Then
                                        'We allow forced merges from existing logs otherwise they do not get scheduled
                                        .ScheduleAdvertsTask.Progress = New ProgressItem
                                        schParams.MergeAdvertsProgress = .ScheduleAdvertsTask.Progress
                                        schParams.ForceAdvertMerge = True
                                    Else
                                        'Force the BYPASS merging if the ADVERT SCHEDULING bypasses it, else people get confused!
                                        schParams.TryAdvertMerge = False
                                        schParams.ForceAdvertMerge = False
                                    End If

                                    ' Only a True SchedulingResult leads to reports, the log view,
                                    ' the caption refresh and ProcessFinished; a False result ends
                                    ' the branch quietly.
                                    Dim schResult As AutoSchedule.AutoScheduleResult = Await sch.AutoScheduleAsync(schParams)
                                    If schResult.SchedulingResult Then
                                        If .ShowWarningsTask.IsVisible AndAlso .ShowWarningsTask.IsActive Then
                                            ' The warnings report covers FirstHourUtc to
                                            ' LastHourUtc as read from schParams after the run,
                                            ' rather than the requested range in Params.
                                            Dim ssl As Reports.ReportWindow = Reports.ScheduledLog.RunScheduleWarningsReport(Application.Current.MainWindow, Log, schParams.FirstHourUtc, schParams.LastHourUtc, False)
                                            If ssl IsNot Nothing Then
                                                ' Report item clicks are forwarded to the host
                                                ' callback; the ?. on both the callback and its
                                                ' delegate means a missing host handler just drops
                                                ' the click.
                                                ssl.OpenReportItemDelegate = Sub(sender, e) AppCallback?.OpenReportItemDelegate?.Invoke(sender, New IAppCallback.OpenReportItemEventArgs With {.Item = e.Item})
                                            End If
                                        End If
                                        If .ShowScheduledLogTask.IsVisible AndAlso .ShowScheduledLogTask.IsActive Then
                                            ' The log view request carries the database, this
                                            ' tile's StationId and the first processed hour so the
                                            ' host can open the log at that point.
                                            RaiseEvent DisplayLogView(Application.Current.MainWindow, New IViewTileLogEditable.DisplayLogViewEventArgs(MyriadDatabase, StationId, schParams.FirstHourUtc))
                                        End If
                                        'Update the Scheduled until caption
                                        UpdateDateDisplay(True)

                                        'Add an event so the tile can query the selection, completion of process and show the log date
                                        RaiseEvent ProcessFinished(Me, EventArgs.Empty)
                                    End If

                                Catch ex As Exception
                                    ' Errors are reported and swallowed here so the outer Finally
                                    ' always clears the flag and re-enables the Start command.
                                    ___BRDebug.ReportError("scheduling the log", ex, False)
                                End Try

                            Finally
                                _SchedulingInProgress = False
                                StartProcessCommand.RaiseCanExecuteChanged()
                                NotifyPropertyChanged("IsBusy")
                            End Try

                        Case ScheduleLogViewModeEnum.UnSchedule
                            'Force a value to prevent locked mouse cursors for the whole app!
                            busyCursor.DisableCursorOverride = True
                            ' The cursor override is turned off so the prompt is not covered by
                            ' the wait cursor. Answering No leaves the Using block through Exit
                            ' Sub, which disposes the cursor but also skips the progress cleanup
                            ' and the exit log at the end of the method; no flag has been set yet,
                            ' so none needs clearing.
                            If MessageBox.Show("Are you sure you want to remove the schedule for this period?", ___BRGeneral.GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then Exit Sub
                            busyCursor.DisableCursorOverride = False

                            ' The whole range is removed when Remove All is ticked, or when both
                            ' the song and link steps are ticked with every category active. For
                            ' example, with Remove All off, songs and links on and one song
                            ' category unticked, removeAllOptions becomes False and only the
                            ' ticked categories are unscheduled.
                            Dim removeAllOptions As Boolean = True
                            If Not .RemoveAllItemsTask.IsActive Then
                                'If we dont schedule any song/link categories then we cant report on current data
                                If .ScheduleSongsTask.IsActive Then
                                    If .SongCategories.Any(Function(c) Not c.IsActive) Then removeAllOptions = False
                                End If
                                If .ScheduleLinksTask.IsActive Then
                                    If .LinkCategories.Any(Function(c) Not c.IsActive) Then removeAllOptions = False
                                End If
                                'We cant remove all items if we havent re-added all items!
                                If .ScheduleSongsTask.IsActive = False OrElse .ScheduleLinksTask.IsActive = False Then removeAllOptions = False
                            End If
                            If removeAllOptions = True Then
                                'Warn about whats happening if theres already stuff scheduled
                                Dim items As List(Of ILog.HourStartItem) = Await _Log.ReadHourStartItemsAsync(.StartDateTimeUtc, .EndDateTimeUtc, Nothing, False)
                                If items IsNot Nothing Then
                                    For Each item As ILog.HourStartItem In items
                                        If item.IsEdited = True Then
                                            If MessageBox.Show(String.Format("Warning: The hour {0} ('{1}') has been edited, are you sure you want to continue?", item.HourStartDateTimeUtc.ToLocalTime, item.ShowTitle), ___BRGeneral.GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then Exit Sub
                                        End If
                                    Next
                                End If
                            End If

                            Try
                                Try
                                    _RemovingInProgress = True
                                    StartProcessCommand.RaiseCanExecuteChanged()
                                    NotifyPropertyChanged("IsBusy")

                                    Dim schU As New UnScheduler(MyriadDatabase, currentStation.StationId, CurrentUser)

                                    Dim schUParams As New UnScheduleParams(Me, .StartDateTimeUtc, .EndDateTimeUtc, UnScheduleParams.ReasonEnum.UnSchedule, busyCursor) With {
                                        .SilentMode = False,
                                        .AppCallback = _AppCallback
                                    }
                                    ' The unscheduler's progress object is created here, and its
                                    ' first action is shared by every ticked category and the
                                    ' advert step, so they all show one bar; FirstOrDefault leaves
                                    ' them Nothing if the object has no actions.
                                    schUParams.Progress = New ProgressClass("Un-scheduling")
                                    Dim schAllProgress As ProgressItem = schUParams.Progress.Actions.FirstOrDefault
                                    ' RemoveAllItems starts from the Remove All check box and is
                                    ' forced off below whenever the per-category path is used.
                                    schUParams.RemoveAllItems = .RemoveAllItemsTask.IsActive
                                    If removeAllOptions = False Then
                                        If .ScheduleSongsTask.IsActive Then
                                            schUParams.SongCategoriesToUnSchedule = New List(Of Integer)
                                            ' Categories are passed by their attribute number.
                                            ' Only ticked categories are listed, each taking the
                                            ' shared progress item reset to 0.
                                            For Each sc As ScheduleLogParams.CategoryDisplayTask In .SongCategories.Where(Function(c) c.IsActive = True).ToList
                                                schUParams.SongCategoriesToUnSchedule.Add(sc.StationAttribute.AttributeNumber)
                                                sc.Progress = schAllProgress
                                                If sc.Progress IsNot Nothing Then sc.Progress.Progress = 0
                                            Next
                                        End If
                                        If .ScheduleLinksTask.IsActive Then
                                            schUParams.LinkCategoriesToUnSchedule = New List(Of Integer)
                                            For Each lc As ScheduleLogParams.CategoryDisplayTask In .LinkCategories.Where(Function(c) c.IsActive = True).ToList
                                                schUParams.LinkCategoriesToUnSchedule.Add(lc.StationAttribute.AttributeNumber)
                                                lc.Progress = schAllProgress
                                                If lc.Progress IsNot Nothing Then lc.Progress.Progress = 0
                                            Next
                                        End If
                                    End If

                                    If removeAllOptions = False Then
                                        'Turn OFF remove all option
                                        schUParams.RemoveAllItems = False

                                        'Adverts are controlled with the RemoveAdverts option
                                        If .ScheduleAdvertsTask.IsActive Then
                                            ' On the per-category path adverts are removed only
                                            ' when the advert step is ticked, through
                                            ' RemoveAdverts rather than RemoveAllItems.
                                            schUParams.RemoveAdverts = True
                                            .ScheduleAdvertsTask.Progress = schAllProgress
                                        End If
                                    End If
                                    Dim schResult As UnScheduleResult = Await schU.UnScheduleAsync(schUParams)
                                    ' Both outcomes refresh the caption and default dates and
                                    ' raise ProcessFinished; only success turns off the cursor
                                    ' override and shows the confirmation message.
                                    If schResult.UnSchedulingResult Then
                                        UpdateDateDisplay(True)

                                        'Add an event so the tile can query the selection, completion of process and show the log date
                                        RaiseEvent ProcessFinished(Me, EventArgs.Empty)

                                        busyCursor.DisableCursorOverride = True
                                        MessageBox.Show("Your hours have been unscheduled using the selected options.", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                                    Else
                                        'Add an event so the tile can query the selection, completion of process and show the log date
                                        UpdateDateDisplay(True)
                                        RaiseEvent ProcessFinished(Me, EventArgs.Empty)
                                    End If

                                Catch ex As Exception
                                    ' Swallowed after reporting so the Finally always clears the
                                    ' unschedule flag.
                                    ___BRDebug.ReportError("unscheduling items from the Scheduled Log", ex, False)
                                End Try
                            Finally
                                _RemovingInProgress = False
                                StartProcessCommand.RaiseCanExecuteChanged()
                                NotifyPropertyChanged("IsBusy")
                            End Try

                        Case ScheduleLogViewModeEnum.ScheduleAdverts
                            'Force a value to prevent locked mouse cursors for the whole app!
                            busyCursor.DisableCursorOverride = True

                            ' The range is widened to whole local days before the prompt, for
                            ' example 14:00 to 18:00 local becomes 00:00:00 to 23:59:59 local that
                            ' day. The widened dates are written back to Params, so they stay
                            ' visible even if the user cancels.
                            .StartDateTimeUtc = .StartDateTimeUtc.ToLocalTime.Date.ToUniversalTime
                            .EndDateTimeUtc = .EndDateTimeUtc.ToLocalTime.Date.AddDays(1).AddSeconds(-1).ToUniversalTime

                            ' The prompt wording follows the station's ScheduleAdverts setting:
                            ' regenerating advert logs or re-importing advert log files. A No
                            ' leaves through Exit Sub in the same way as the unschedule prompt.
                            If _Log.StationSettings.Scheduling.ScheduleAdverts Then
                                If MessageBox.Show($"Are you sure you want to generate the advert logs for:" & vbNewLine & vbNewLine &
                                                       $"    {ModGeneral.ToShortDateTimeString(.StartDateTimeUtc.ToLocalTime)} to {ModGeneral.ToShortDateTimeString(.EndDateTimeUtc.ToLocalTime)} " & vbNewLine & vbNewLine &
                                                       $"This will delete the existing advert logs and remove any un-played breaks from the Scheduled Log for the selected days, then regenerate new advert logs for the range above and re-merge.",
                                                   ___BRGeneral.GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No _
                                    Then Exit Sub
                            Else
                                If MessageBox.Show($"Are you sure you want to re-import the advert logs for the the hours/days specified?" & vbNewLine & vbNewLine &
                                                   $"This will remove any existing un-played breaks from the Scheduled Log for the selected days, then re-merge the advert log files for the range above.",
                                                   ___BRGeneral.GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No _
                                    Then Exit Sub
                            End If
                            busyCursor.DisableCursorOverride = False

                            Try
                                Try
                                    ' As in the other branches, the flag is set only after the
                                    ' user has confirmed.
                                    _ScheduleAdvertsInProgress = True
                                    StartProcessCommand.RaiseCanExecuteChanged()
                                    NotifyPropertyChanged("IsBusy")

                                    'Use timed steps with progress for this process
                                    Dim dockedProgress As ProgressClass = AppCallback?.RequestDockedProgressBar(Me, IAppCallback.RequestProgressBarStyleEnum.MultiLine)
                                    If dockedProgress IsNot Nothing Then
                                        dockedProgress.MultiLineCaption = If(_Log.StationSettings.Scheduling.ScheduleAdverts, "Scheduling Adverts", "Importing Advert logs")
                                        dockedProgress.ShowSuccess = True
                                        dockedProgress.AddAction("Initialising...")
                                        AppCallback.DisplayDockedProgressBar(Me, dockedProgress)
                                    End If
                                    'We dont need show warnings or scheduled log anymore as we have just generated adverts
                                    .ScheduleAdvertsTask.Progress = dockedProgress?.Actions.First
                                    Dim mergeCompleted As Boolean = False
                                    If _Log.StationSettings.Scheduling.ScheduleAdverts Then
                                        'Warn the user if we are about to try and reschedule locked adverts
                                        Dim advertParams As New AdvertScheduleParams(.StartDateTimeUtc, .EndDateTimeUtc, _Log.StationId)
                                        ' The lock adjustment only applies when the advert params
                                        ' carry a lock time (above Date.MinValue) and the range
                                        ' starts on today's local date.
                                        If advertParams.AdvertsLockedBeforeDateTimeUtc > Date.MinValue _
                                            AndAlso .StartDateTimeUtc.ToLocalTime.Date = Date.Now.Date Then 'Only relevant on todays date
                                            ' Reads today's hours from local midnight up to the
                                            ' start of the current local hour, then reverses them
                                            ' to walk back from the most recent one.
                                            Dim todaysEvents As List(Of ILog.HourStartItem) = Await _Log.ReadHourStartItemsAsync(Date.Now.Date.ToUniversalTime, Date.Now.Date.AddHours(Date.Now.Hour).ToUniversalTime, Nothing, False)
                                            If todaysEvents IsNot Nothing Then
                                                'We only want to set adverts locked before the current hour
                                                todaysEvents.Reverse()
                                                ' The walk stops at the first hour whose adverts are
                                                ' already merged. Each unmerged hour earlier than
                                                ' the current lock moves the lock to one second
                                                ' before it. With a lock at 12:00 and hours 11:00
                                                ' and 10:00 unmerged and 09:00 merged, the lock
                                                ' becomes 10:59:59, then 09:59:59, and the walk
                                                ' stops at 09:00.
                                                For Each evt As ILog.HourStartItem In todaysEvents
                                                    If evt.AdvertsMerged Then
                                                        'We only count an adverts scheduled state on todays date when they ARE merged
                                                        Exit For
                                                    Else
                                                        'We havent merged adverts for this event, so lock all the current items (+ past items on todays date)
                                                        If evt.HourStartDateTimeUtc < advertParams.AdvertsLockedBeforeDateTimeUtc Then
                                                            advertParams.AdvertsLockedBeforeDateTimeUtc = evt.HourStartDateTimeUtc.AddSeconds(-1)
                                                        End If
                                                    End If
                                                Next
                                            End If
                                        End If
                                        ' The log's database is cast to the concrete database type
                                        ' the scheduler needs. The same progress item serves as
                                        ' both its current and single progress, and only a True
                                        ' result from ScheduleAdvertsAsync marks the merge as
                                        ' completed.
                                        Dim adScheduler As IAdvertScheduler = New AdvertScheduler(CType(_Log.MyriadDatabase, MyriadDatabase), advertParams)
                                        adScheduler.CurrentProgress = .ScheduleAdvertsTask.Progress
                                        adScheduler.SingleProgress = .ScheduleAdvertsTask.Progress
                                        If Await adScheduler.ScheduleAdvertsAsync(False) Then
                                            'Let the code below know we succeeded
                                            mergeCompleted = True
                                        End If
                                    Else
                                        ' The merge reads advert log files over the widened range.
                                        ' SilentForSuccess reports only problems, and the docked
                                        ' progress is passed on even when it is Nothing.
                                        Dim result As MyriadLog.MergeAdvertLogResult = Await _Log.MergeAdvertLogAsync(New MyriadLog.MergeAdvertLogsParams(.StartDateTimeUtc, .EndDateTimeUtc, True, CurrentUser, AutoSchedule.AutoScheduleParams.ReasonEnum.Schedule), MyriadLog.ImportLogReportingEnum.SilentForSuccess, dockedProgress)
                                        If result.Success Then
                                            'Let the code below know we succeeded
                                            mergeCompleted = True
                                        End If
                                    End If

                                    ' Reports and the log view only follow a completed merge, and
                                    ' they use the widened range in Params, unlike the Schedule
                                    ' branch, which uses the hours the scheduler reports.
                                    If mergeCompleted Then
                                        If .ShowWarningsTask.IsVisible AndAlso .ShowWarningsTask.IsActive Then
                                            Dim ssl As Reports.ReportWindow = Reports.ScheduledLog.RunScheduleWarningsReport(Application.Current.MainWindow, Log, .StartDateTimeUtc, .EndDateTimeUtc, False)
                                            If ssl IsNot Nothing Then
                                                ssl.OpenReportItemDelegate = Sub(sender, e) AppCallback?.OpenReportItemDelegate?.Invoke(sender, New IAppCallback.OpenReportItemEventArgs With {.Item = e.Item})
                                            End If
                                        End If
                                        If .ShowScheduledLogTask.IsVisible AndAlso .ShowScheduledLogTask.IsActive Then
                                            RaiseEvent DisplayLogView(Application.Current.MainWindow, New IViewTileLogEditable.DisplayLogViewEventArgs(MyriadDatabase, StationId, .StartDateTimeUtc))
                                        End If
                                    End If
                                    'Hide the progress bar
                                    If dockedProgress IsNot Nothing Then
                                        ' The docked bar is released whether or not the merge
                                        ' succeeded, and then the caption refresh and
                                        ' ProcessFinished follow in either case.
                                        AppCallback.ReleaseDockedProgressBar(Me, dockedProgress)
                                    End If

                                    UpdateDateDisplay(True)
                                    'Add an event so the tile can query the selection, completion of process and show the log date
                                    RaiseEvent ProcessFinished(Me, EventArgs.Empty)

                                Catch ex As Exception
                                    ' Swallowed after reporting so the Finally clears the advert
                                    ' flag.
                                    ___BRDebug.ReportError("generating advert logs", ex, False)
                                End Try

                            Finally
                                _ScheduleAdvertsInProgress = False
                                StartProcessCommand.RaiseCanExecuteChanged()
                                NotifyPropertyChanged("IsBusy")
                            End Try

                        Case ScheduleLogViewModeEnum.RemoveAdverts
                            'Force a value to prevent locked mouse cursors for the whole app!
                            busyCursor.DisableCursorOverride = True
                            ' A No leaves through Exit Sub before the flag is set, like the other
                            ' confirmation prompts.
                            If MessageBox.Show("Are you sure you want to remove all adverts from unplayed breaks for the specified hours?", ___BRGeneral.GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then Exit Sub
                            busyCursor.DisableCursorOverride = False

                            Try
                                Try
                                    _RemoveAdvertsInProgress = True
                                    StartProcessCommand.RaiseCanExecuteChanged()
                                    NotifyPropertyChanged("IsBusy")

                                    ' A standalone progress object is created just to supply an
                                    ' action for the advert step's bar; the same item is then
                                    ' passed to RemoveAdvertsAsync to report into.
                                    Dim removeProgress As New ProgressClass("Removing Adverts")
                                    'Grab the adverts progress item for this process
                                    .ScheduleAdvertsTask.Progress = removeProgress.Actions.First
                                    Dim result As MyriadLog.RemoveAdvertsResult = Await _Log.RemoveAdvertsAsync(New MyriadLog.RemoveAdvertsParams(.StartDateTimeUtc, .EndDateTimeUtc, False, CurrentUser), .ScheduleAdvertsTask.Progress, False)
                                    ' Only success shows a message, but the caption refresh and
                                    ' ProcessFinished below run after every call that does not
                                    ' throw.
                                    If result.Success Then
                                        busyCursor.DisableCursorOverride = True
                                        MessageBox.Show("Your adverts have been removed using the selected options.", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                                    End If
                                    UpdateDateDisplay(True)

                                    'Add an event so the tile can query the selection, completion of process and show the log date
                                    RaiseEvent ProcessFinished(Me, EventArgs.Empty)

                                Catch ex As Exception
                                    ___BRDebug.ReportError("removing advert logs", ex, False)
                                End Try

                            Finally
                                _RemoveAdvertsInProgress = False
                                StartProcessCommand.RaiseCanExecuteChanged()
                                NotifyPropertyChanged("IsBusy")
                            End Try
                    End Select

                    'Free all the progress actions used by the tasks
                    .CreateScheduleTask.Progress = Nothing
                    ' Reached only by branches that did not leave through Exit Sub. Setting every
                    ' progress item to Nothing empties the bound bars, so the next run starts
                    ' without stale values.
                    .RemoveAllItemsTask.Progress = Nothing
                    .ScheduleSongsTask.Progress = Nothing
                    For Each sc As ScheduleLogParams.CategoryDisplayTask In .SongCategories
                        sc.Progress = Nothing
                    Next
                    .ScheduleLinksTask.Progress = Nothing
                    For Each lc As ScheduleLogParams.CategoryDisplayTask In .LinkCategories
                        lc.Progress = Nothing
                    Next
                    .ScheduleAdvertsTask.Progress = Nothing

                End With

            End Using

            ___BRDebug.ExitMethod2(DebugMode.Normal, "Success")
        End Sub

#End Region

#Region "Processes have Finished Event"

        ''' <summary>
        ''' Raised after a successful schedule, after every unschedule, advert-schedule or
        ''' advert-removal call that does not throw, so a host can re-read the dates and caption.
        ''' </summary>
        Public Event ProcessFinished(sender As Object, e As EventArgs)

#End Region

#Region "Unload"

        ''' <summary>
        ''' Clearing the database also clears _Log, which detaches the log's event handlers. A later
        ''' StartTile then finds no database and exits until the host assigns the references again.
        ''' </summary>
        Private Sub ScheduleLogView_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
            StationInfoViewModel = Nothing
            MyriadDatabase = Nothing
            CurrentUser = Nothing
            AppCallback = Nothing
        End Sub

#End Region

#Region "Load/Save Settings"

        ''' <summary>
        ''' Defaults are stored as a preset named "(Default)", the same suffix that StartupAsync
        ''' looks for in the "SchedulingPreset.(Default)" station setting.
        ''' </summary>
        Private Sub SetAsDefaultsButton_Click(sender As Object, e As RoutedEventArgs) Handles SetAsDefaultsButton.Click
            If MessageBox.Show("Are you sure you want to save these settings as the default?", ___BRGeneral.GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then Exit Sub
            If SaveSettingsAsPreset("(Default)") Then MessageBox.Show("These settings have been set as the defaults", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
        End Sub

        ''' <summary>
        ''' Copies the six task flags. Category order and activity are only saved in enhanced mode,
        ''' since the category lists are not rebuilt otherwise. On success the preset cache is
        ''' dropped and Presets is notified so the next read goes back to storage.
        ''' </summary>
        Private Function SaveSettingsAsPreset(presetName As String) As Boolean
            With Params
                Dim settings As New ScheduleLogSettings
                settings.CreateSchedule = .CreateScheduleTask.IsActive
                settings.ScheduleSongs = .ScheduleSongsTask.IsActive
                settings.ScheduleLinks = .ScheduleLinksTask.IsActive
                settings.ScheduleAdverts = .ScheduleAdvertsTask.IsActive
                settings.ShowScheduledLog = .ShowScheduledLogTask.IsActive
                settings.ShowWarnings = .ShowWarningsTask.IsActive
                If MyriadDatabase.DatabaseSettings.Scheduling.EnhancedMode Then
                    settings.SongCategoryOrder = .SongCategories.Select(Function(c) New ScheduleLogSettings.ScheduleCategorySettings With {.CategoryNumber = c.StationAttribute.AttributeNumber, .IsActive = c.IsActive}).ToList
                    settings.LinkCategoryOrder = .LinkCategories.Select(Function(c) New ScheduleLogSettings.ScheduleCategorySettings With {.CategoryNumber = c.StationAttribute.AttributeNumber, .IsActive = c.IsActive}).ToList
                End If

                Dim result As BooleanResult = _MyriadDatabase.ScheduleStorage.WriteSchedulingPreset(StationId, presetName, settings)
                If result?.Result = True Then
                    _Presets = Nothing
                    NotifyPropertyChanged("Presets")
                    Return True
                Else
                    ' A failed write is reported with its message; a Nothing result returns False
                    ' without any report, so callers show no success message either way.
                    If result IsNot Nothing Then ___BRDebug.ReportError("saving the preset to the database", result.FailOrExceptionMessage, False)
                    Return False
                End If
            End With
        End Function

        Private Sub SavePresetButton_Click(sender As Object, e As RoutedEventArgs) Handles SavePresetButton.Click
            Dim presetName As String = ""
            ' The name is only used when the box returns True and the name is not blank or
            ' whitespace; it is trimmed before it is saved and before it is shown in the
            ' confirmation.
            If GoodInputbox.Show(Me, "What do you want to call this preset?", presetName, "", "Save as new preset", New GoodInputBoxParams(GoodInputBoxParams.ValidCharsEnum.MixedCase, 30)) = True Then
                If Not String.IsNullOrWhiteSpace(presetName) Then
                    If SaveSettingsAsPreset(presetName.Trim) Then
                        MessageBox.Show($"Your Preset has been saved as '{presetName.Trim}'", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                    End If
                End If
            End If
        End Sub

#End Region

#Region "Presets"

        Private _Presets As List(Of SchedulingPreset)
        ''' <summary>
        ''' Lazily loaded: with no log or station settings it returns Nothing without caching, and a
        ''' storage read that yields no result also leaves the cache empty, so each later read tries
        ''' again.
        ''' </summary>
        Public Property Presets As List(Of SchedulingPreset)
            Get
                If _Presets Is Nothing Then
                    If _Log?.StationSettings Is Nothing Then Return Nothing
                    Dim p As ObjectResult(Of List(Of SchedulingPreset)) = _MyriadDatabase.ScheduleStorage.ReadSchedulingPresets(StationId)
                    _Presets = p?.Result
                End If
                Return _Presets
            End Get
            Set
                ' Notifies when the cache was empty or the new list differs by Equals; a value
                ' equal to the cached one is ignored.
                If _Presets Is Nothing OrElse _Presets.Equals(Value) = False Then
                    _Presets = Value
                    NotifyPropertyChanged("Presets")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Applies a chosen preset; a Nothing parameter becomes a fresh settings object with that
        ''' type's defaults.
        ''' </summary>
        Public ReadOnly Property SelectSettingsCommand As New DelegateCommand(Of ScheduleLogSettings)(AddressOf SelectSettingsAsync)

        ''' <summary>
        ''' The task flags are always applied. Category lists are rebuilt only in enhanced mode. The
        ''' method is an Async Sub, so StartupAsync cannot wait for it, and the category lists may
        ''' fill after startup has already set its event.
        ''' </summary>
        Private Async Sub SelectSettingsAsync(schSettings As ScheduleLogSettings)
            With Params
                If schSettings Is Nothing Then schSettings = New ScheduleLogSettings
                .CreateScheduleTask.IsActive = schSettings.CreateSchedule
                .ScheduleSongsTask.IsActive = schSettings.ScheduleSongs
                .ScheduleLinksTask.IsActive = schSettings.ScheduleLinks
                .ScheduleAdvertsTask.IsActive = schSettings.ScheduleAdverts
                .ShowScheduledLogTask.IsActive = schSettings.ShowScheduledLog
                .ShowWarningsTask.IsActive = schSettings.ShowWarnings

                ' Outside enhanced mode the category lists and their order are left as they are,
                ' matching SaveSettingsAsPreset, which stores no categories in that mode.
                If Not MyriadDatabase.DatabaseSettings.Scheduling.EnhancedMode Then
                    'If we are not using Enhanced scheduling, then dont change categories or ordering etc.
                    Exit Sub
                End If

                ' Both song and link categories come from this single read; a Nothing result
                ' leaves both lists unchanged while the task flags above have already been
                ' applied.
                Dim allCategories As List(Of StationAttribute) = Await _MyriadDatabase.ReadStationAttributesAsync(AttributesStationId, MediaItemTypes.Any, AttributeTypeInfo.AttributesTypeEnum.SongCategory, False)
                If allCategories Is Nothing Then Exit Sub

                ' Only categories with at least one schedulable item are shown, checked one by one
                ' through a synchronous storage call, and they are sorted by attribute number with
                ' every category active.
                Dim songCategories = allCategories.Where(Function(c) c.ItemType = MediaItemTypes.Songs AndAlso MyriadDatabase.ScheduleStorage.GetSchedulableItemCountInCategory(AttributesStationId, MediaItemTypes.Songs, c.AttributeNumber) > 0) _
                                                  .OrderBy(Function(c) c.AttributeNumber) _
                                                  .Select(Function(c) New ScheduleLogParams.CategoryDisplayTask(c, True)).ToList
                Dim orderedSongCategories As New List(Of ScheduleLogParams.CategoryDisplayTask)
                If schSettings.SongCategoryOrder IsNot Nothing Then
                    ' The saved order is replayed by category number: each match takes its saved
                    ' active state and moves to the ordered list. Numbers no longer available, and
                    ' repeated numbers after the first, find no match and are skipped.
                    For Each c As ScheduleLogSettings.ScheduleCategorySettings In schSettings.SongCategoryOrder
                        Dim newItem As ScheduleLogParams.CategoryDisplayTask = songCategories.FirstOrDefault(Function(x) x.StationAttribute.AttributeNumber = c.CategoryNumber)
                        If newItem IsNot Nothing Then
                            newItem.IsActive = c.IsActive
                            'Remove old item from the List
                            songCategories.Remove(newItem)
                            orderedSongCategories.Add(newItem)
                        End If
                    Next
                End If
                ' Categories the preset does not mention are appended in number order and stay
                ' active. With a saved order of 5 (inactive) then 2, and available categories 1,
                ' 2, 5 and 7, the result is 5 (off), 2, 1, 7.
                If songCategories.Count > 0 Then orderedSongCategories.AddRange(songCategories)
                ' A new collection replaces the old one, so a previously selected category is no
                ' longer in either list; its IndexOf is then -1 and both move commands stay
                ' disabled until a new selection is made.
                .SongCategories = New ObservableCollection(Of ScheduleLogParams.CategoryDisplayTask)(orderedSongCategories)

                ' The link list is rebuilt with the same filter, saved-order replay and append
                ' rules as the song list above.
                Dim linkCategories = allCategories.Where(Function(c) c.ItemType = MediaItemTypes.Links AndAlso MyriadDatabase.ScheduleStorage.GetSchedulableItemCountInCategory(AttributesStationId, MediaItemTypes.Links, c.AttributeNumber) > 0) _
                                                  .OrderBy(Function(c) c.AttributeNumber) _
                                                  .Select(Function(c) New ScheduleLogParams.CategoryDisplayTask(c, True)).ToList
                Dim orderedLinkCategories As New List(Of ScheduleLogParams.CategoryDisplayTask)
                If schSettings.LinkCategoryOrder IsNot Nothing Then
                    For Each c As ScheduleLogSettings.ScheduleCategorySettings In schSettings.LinkCategoryOrder
                        Dim newItem As ScheduleLogParams.CategoryDisplayTask = linkCategories.FirstOrDefault(Function(x) x.StationAttribute.AttributeNumber = c.CategoryNumber)
                        If newItem IsNot Nothing Then
                            newItem.IsActive = c.IsActive
                            'Remove old item from the List
                            linkCategories.Remove(newItem)
                            orderedLinkCategories.Add(newItem)
                        End If
                    Next
                End If
                If linkCategories.Count > 0 Then orderedLinkCategories.AddRange(linkCategories)
                .LinkCategories = New ObservableCollection(Of ScheduleLogParams.CategoryDisplayTask)(orderedLinkCategories)
            End With
        End Sub

        ''' <summary>
        ''' Ticking Remove All ticks every step and category so the screen matches a full removal;
        ''' there is no Unchecked handler, so unticking it leaves them all ticked.
        ''' </summary>
        Private Sub RemoveAllItemsCheckBox_Checked(sender As Object, e As RoutedEventArgs) Handles RemoveAllItemsCheckBox.Checked
            'Set all categories/tasks to be active just for aesthetics
            Params.ScheduleSongsTask.IsActive = True
            Params.ScheduleLinksTask.IsActive = True
            Params.ScheduleAdvertsTask.IsActive = True
            For Each sc As ScheduleLogParams.CategoryDisplayTask In Params.SongCategories
                sc.IsActive = True
            Next
            For Each lc As ScheduleLogParams.CategoryDisplayTask In Params.LinkCategories
                lc.IsActive = True
            Next
        End Sub

#End Region

#Region "Initialisation - StartupAsync"

        ''' <summary>
        ''' If waiting for the start process to finish, its a good idea to wait until this is set to be sure all resources are available!
        ''' </summary>
        Private ReadOnly StartedResetEvent As New ManualResetEventSlim(False)

        ''' <summary>
        ''' Async Sub started by StartTile and RestartTile. Missing references exit before the Try,
        ''' so the event is not set. Otherwise it loads the log, enabler code, captions, the default
        ''' preset and default dates, re-queries every delegate command, and sets StartedResetEvent
        ''' in Finally even if a step throws, since the catch is empty.
        ''' </summary>
        Private Async Sub StartupAsync()
            'Read the initial Log data
            If _MyriadDatabase Is Nothing Then Exit Sub
            If _StationInfoViewModel Is Nothing Then Exit Sub

            Try

                Using busyCursor As New WaitCursor

                    ' The shared playout log is cast to the concrete log type; assigning it
                    ' through the Log property raises the Log, IsBusy and Presets notifications
                    ' and hooks the handlers above.
                    Log = CType(_MyriadDatabase.GetSharedPlayoutLog(_StationInfoViewModel.Model.StationId, False), MyriadLog)

                    If StationInfoViewModel IsNot Nothing AndAlso StationInfoViewModel.EnablerCodeInfo Is Nothing Then
                        ' The enabler code is only read when the view model lacks one; it gates
                        ' reordering and the pass-order buttons.
                        StationInfoViewModel.EnablerCodeInfo = Await _MyriadDatabase.ReadStationEnablerCodeAsync(_StationInfoViewModel.Model.StationId, False, False, False)
                    End If
                    UpdateTaskCaptions()
                    ' Uses the same And/OrElse grouping as UpdateTaskCaptions: advanced mode
                    ' options are hidden when enhanced mode is off or log import is import-only.
                    If Not MyriadDatabase.DatabaseSettings.Scheduling.EnhancedMode OrElse Log.StationSettings.MainLogs.IsImportEnabled And Log.StationSettings.LogImport.Priority = StationSettings.LogImportPriorityEnum.LogImportOnly Then
                        ShowAdvancedScheduleModeOptions = False
                    Else
                        ShowAdvancedScheduleModeOptions = True
                        'This task could take a bit of time, fast resolve stations only, could read the AttributesStation or FamilyStation
                        _MyriadDatabase.ScheduleStorage.ReadStationsItemCounts(_StationInfoViewModel.Model.FamilyStationId, False)
                    End If
                    Dim schSettings As ScheduleLogSettings = Nothing
                    Try
                        ' The default preset is stored as JSON in a station string setting.
                        ' IgnoreAndPopulate fills missing members from their declared default
                        ' values, and any parse failure is swallowed, leaving schSettings Nothing
                        ' for SelectSettingsAsync to replace.
                        schSettings = JsonConvert.DeserializeObject(Of ScheduleLogSettings)(Log.StationSettings.StringSetting("SchedulingPreset.(Default)", ""), New JsonSerializerSettings With {.DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate})
                    Catch ex As Exception
                    End Try
                    SelectSettingsAsync(schSettings)
                    ' Default dates are set last, after the preset has been applied.
                    ' SetInitialDates waits for the reset event so that its dates are written
                    ' after this call rather than being overwritten by it.
                    UpdateDateDisplay(True)

                End Using

                'Enable/Disable the Start scheduling buttons
                HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)

            Catch ex As Exception
            Finally
                'Let anyone waiting on the start process to complete know we are complete
                StartedResetEvent.Set()
            End Try

        End Sub

#End Region

End Class
End Namespace
