' Shows a clock tile that displays the local time or a countdown to the next hour, with an
' optional date and a ring of second-tick LEDs, and can auto-play a dropped media item at the top
' of the hour. StartTile creates a 50 ms timer. On each tick the timer calls UpdateValuesAsync,
' which writes the CurrentTime and CurrentDate strings, and then queues a Dispatcher update of the
' tick ellipses built by RedrawClockTicks. Setting AutoPlayMediaItem, by drag and drop or by
' command, computes a UTC start time so the item's Extro.Start lands on the next hour.
' UpdateValuesAsync then counts down to that time, cues the item ten seconds before it, and at the
' start time fades out the other playing players and plays it. SetXml and GetXml carry the
' colours, flags, formats and the optional forced mode to and from layout XML, and StopTile clears
' the autoplay state and tears down the timer.
Imports System.ComponentModel
Imports System.Xml.Linq
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Markup
Imports System.Threading
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports System.Timers
Imports Prism.Commands
Imports Prism.Mvvm
Imports GaldeLio.Common5 '16 Sep 2017
Imports System.Text.RegularExpressions
Imports System.Windows.Media.Animation
Imports GongSolutions.Wpf
Imports GaldeLio.Common5.Metrics
Imports GongSolutions.Wpf.DragDrop

''' <summary>
''' The tile is its own binding source: every display value is a plain property that raises
''' PropertyChanged, and the tile acts as a drop target for media items.
''' </summary>
Public Class ClockView
    Implements INotifyPropertyChanged

    Implements IViewTile
    Implements IViewTileEngine
    Implements IViewTileDatabaseBasic
    Implements IDropTarget

#Region "INotifyPropertyChanged implementation"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    'for just 'local' property changes
    Private Sub NotifyPropertyChanged(ByVal propName As String)
        ' Bindings match by name, so each string passed here must equal the property name exactly,
        ' or the view will not refresh.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
#End Region

#Region "View Parent properties"
    Private _CurrentUser As MyriadUser
    Public Property CurrentUser As MyriadUser Implements IViewTile.CurrentUser
        Get
            Return _CurrentUser
        End Get
        Set(ByVal Value As MyriadUser)
            ' The Nothing check lets the first assignment through without calling Equals on a null
            ' reference, and the equality test suppresses notifications when the same user is
            ' assigned again.
            If _CurrentUser Is Nothing OrElse Not _CurrentUser.Equals(Value) Then
                _CurrentUser = Value
                NotifyPropertyChanged("CurrentUser") 'let everyone from the ViewModel down to the Views know
            End If
        End Set
    End Property

    Private _HasRibbon As Boolean = False
    Public ReadOnly Property HasRibbon As Boolean Implements IViewTile.HasRibbon
        Get
            Return _HasRibbon
        End Get
    End Property

    Public Property IsRibbonMinimised As Boolean Implements IViewTile.IsRibbonMinimised

    '23 Oct 2018
    Private _LayoutEditingActive As Boolean
    Public Property LayoutEditingActive As Boolean Implements IViewTile.LayoutEditingActive
        Get
            Return _LayoutEditingActive
        End Get
        Set(value As Boolean)
            If Not _LayoutEditingActive.Equals(value) Then
                _LayoutEditingActive = value
                NotifyPropertyChanged("LayoutEditingActive")
            End If
        End Set
    End Property


    Private _TileTitle As String = "Clock"
    Public ReadOnly Property TileTitle As String Implements IViewTile.TileTitle
        Get
            Return _TileTitle
        End Get
    End Property

    Public Property SharedSettings As SharedSettings Implements IViewTile.SharedSettings

    Public Property MyriadDatabaseBasic As MyriadDatabaseBase Implements IViewTileDatabaseBasic.MyriadDatabaseBasic

    Public Property AppCallback As IAppCallback Implements IViewTileDatabaseBasic.AppCallback

    Public ReadOnly Property MetricsWatcher As ViewWatcher Implements IViewTile.MetricsWatcher
        Get
            Return _MetricsWatcher
        End Get
    End Property

    Public Sub ProcessUserLoggingOut() Implements IViewTile.ProcessUserLoggingOut
        ' nothing to do here
    End Sub

#End Region

    ''' <summary>
    ''' The watcher is handed this tile when the field is initialised and is exposed read-only
    ''' through MetricsWatcher.
    ''' </summary>
    Private _MetricsWatcher As New ViewWatcher(Me)

#Region "Mediaengine properties"
    Private _MediaEngine As MediaEngine
    Public Property MediaEngine As MediaEngine Implements IViewTileEngine.MediaEngine
        Get
            Return _MediaEngine
        End Get
        Set(ByVal Value As MediaEngine)
            If _MediaEngine Is Nothing OrElse Not _MediaEngine.Equals(Value) Then
                _MediaEngine = Value
                NotifyPropertyChanged("MediaEngine")
            End If
        End Set
    End Property

    Public Property PadMediaList As MediaList Implements IViewTileEngine.PadMediaList

#End Region

#Region "ClockView dependency properties"
    Private _ShowTime As Boolean = True
    Public Property ShowTime As Boolean
        Get
            Return _ShowTime
        End Get
        Set(value As Boolean)
            If Not _ShowTime.Equals(value) Then
                _ShowTime = value
                NotifyPropertyChanged("ShowTime")
            End If
        End Set
    End Property

    Private _ShowDate As Boolean = True
    Public Property ShowDate As Boolean
        Get
            Return _ShowDate
        End Get
        Set(value As Boolean)
            If Not _ShowDate.Equals(value) Then
                _ShowDate = value
                NotifyPropertyChanged("ShowDate")
            End If
        End Set
    End Property

    Private _ShowPreferences As Boolean = True
    Public Property ShowPreferences As Boolean
        Get
            Return _ShowPreferences
        End Get
        Set(value As Boolean)
            If Not _ShowPreferences.Equals(value) Then
                _ShowPreferences = value
                NotifyPropertyChanged("ShowPreferences")
            End If
        End Set
    End Property

    Public Enum ClockModeEnum
        Clock
        HourCountdown
    End Enum

    ''' <summary>
    ''' Nothing means no override, and the user-set _ClockMode applies. A value locks the displayed
    ''' mode whatever ClockMode is set to.
    ''' </summary>
    Private _ForceClockMode As ClockModeEnum?

    Public Property ForceClockMode As ClockModeEnum?
        Get
            Return _ForceClockMode
        End Get

        Set(value As ClockModeEnum?)
            ' ClockMode is also raised because its getter returns the forced value whenever one
            ' exists. The display is refreshed at once rather than waiting for the next timer
            ' tick.
            If Not _ForceClockMode.HasValue OrElse Not _ForceClockMode.Equals(value) Then
                _ForceClockMode = value

                NotifyPropertyChanged("ForceClockMode")
                NotifyPropertyChanged("ClockMode")
                UpdateValuesAsync()
            End If
        End Set
    End Property

    Private _ClockMode As ClockModeEnum = ClockModeEnum.Clock

    Public Property ClockMode As ClockModeEnum
        Get
            ' The effective mode is the forced value when present, otherwise the stored one.
            ' UpdateValuesAsync resolves it the same way from the fields.
            If _ForceClockMode.HasValue Then
                Return _ForceClockMode.Value
            Else
                Return _ClockMode
            End If
        End Get
        Set(value As ClockModeEnum)
            ' The comparison is against the stored value, not the effective one. While a mode is
            ' forced, assigning here changes _ClockMode but the getter keeps returning the forced
            ' mode.
            If Not _ClockMode.Equals(value) Then
                _ClockMode = value

                '18 Jan 2022
                Call UpdateValuesAsync()

                NotifyPropertyChanged("ClockMode")
                NotifyPropertyChanged("IsSecondTicksVisible")
            End If
        End Set
    End Property

    ''' <summary>
    ''' TimeFormat and DateFormat are standard .NET format strings: "T" is the culture's long time
    ''' pattern and "D" its long date pattern, applied through Date.ToString in UpdateValuesAsync.
    ''' </summary>
    Private _TimeFormat As String = "T"
    Public Property TimeFormat As String
        Get
            Return _TimeFormat
        End Get
        Set(value As String)
            If _TimeFormat Is Nothing OrElse Not _TimeFormat.Equals(value) Then
                _TimeFormat = value
                NotifyPropertyChanged("TimeFormat")
            End If
        End Set
    End Property

    Private _DateFormat As String = "D"
    Public Property DateFormat As String
        Get
            Return _DateFormat
        End Get
        Set(value As String)
            If _DateFormat Is Nothing OrElse Not _DateFormat.Equals(value) Then
                _DateFormat = value
                NotifyPropertyChanged("DateFormat")
            End If
        End Set
    End Property

    ''' <summary>
    ''' _CurrentDateValue is the date that UpdateValuesAsync compares against today before rewriting
    ''' CurrentDate.
    ''' </summary>
    Private _CurrentDateValue As Date
    Private _CurrentDate As String
    Public Property CurrentDate As String
        Get
            Return _CurrentDate
        End Get
        Set(value As String)
            If _CurrentDate Is Nothing OrElse Not _CurrentDate.Equals(value) Then
                _CurrentDate = value
                NotifyPropertyChanged("CurrentDate")
            End If
        End Set
    End Property

    Private _CurrentTime As String
    Public Property CurrentTime As String
        Get
            Return _CurrentTime
        End Get
        Set(value As String)
            If _CurrentTime Is Nothing OrElse Not _CurrentTime.Equals(value) Then
                _CurrentTime = value
                NotifyPropertyChanged("CurrentTime")
            End If
        End Set
    End Property

    Private _ShowSecondTicks As Boolean = False
    Public Property ShowSecondTicks As Boolean
        Get
            Return _ShowSecondTicks
        End Get
        Set(value As Boolean)
            If Not _ShowSecondTicks.Equals(value) Then
                _ShowSecondTicks = value
                NotifyPropertyChanged("ShowSecondTicks")
                NotifyPropertyChanged("IsSecondTicksVisible")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The ticks only make sense for a wall clock, so they are hidden in HourCountdown mode even
    ''' when ShowSecondTicks is on. This is why both the ClockMode and ShowSecondTicks setters raise
    ''' this name.
    ''' </summary>
    Public ReadOnly Property IsSecondTicksVisible As Boolean
        Get
            Return ClockMode = ClockModeEnum.Clock AndAlso ShowSecondTicks
        End Get
    End Property

    ''' <summary>
    ''' The default background comes from an application resource looked up when the object is
    ''' constructed. SetXml uses the same resource as its fallback.
    ''' </summary>
    Private _BackgroundColor As Color = CType(FindResource("MainWindowTabBackgroundColor"), Color)
    Public Property BackgroundColor As Color
        Get
            Return _BackgroundColor
        End Get
        Set(value As Color)
            If Not _BackgroundColor.Equals(value) Then
                _BackgroundColor = value
                NotifyPropertyChanged("BackgroundColor")
            End If
        End Set
    End Property

    Private _TextColor As Color = SystemColors.ControlTextColor
    Public Property TextColor As Color
        Get
            Return _TextColor
        End Get
        Set(value As Color)
            If Not _TextColor.Equals(value) Then
                _TextColor = value
                NotifyPropertyChanged("TextColor")
            End If
        End Set
    End Property

    Private _SecondTickOffColor As Color = Colors.DarkRed
    Public Property SecondTickOffColor As Color
        Get
            Return _SecondTickOffColor
        End Get
        Set(value As Color)
            If Not _SecondTickOffColor.Equals(value) Then
                _SecondTickOffColor = value
                ' A new brush is built instead of changing the old one. Ellipses already filled
                ' keep the old brush until their on/off state flips or RedrawClockTicks rebuilds
                ' them.
                _SecondTickOffBrush = New SolidColorBrush(_SecondTickOffColor)
                NotifyPropertyChanged("SecondTickOffColor")
                NotifyPropertyChanged("SecondTickOffBrush")
            End If
        End Set
    End Property

    Private _SecondTickOffBrush As SolidColorBrush = Nothing
    Public ReadOnly Property SecondTickOffBrush As SolidColorBrush
        Get
            ' The brush is created lazily on first use, so the tick-building code can read it
            ' before either colour has been set.
            If _SecondTickOffBrush Is Nothing Then
                _SecondTickOffBrush = New SolidColorBrush(_SecondTickOffColor)
            End If
            Return _SecondTickOffBrush
        End Get
    End Property

    Private _SecondTickOnColor As Color = Colors.Red
    Public Property SecondTickOnColor As Color
        Get
            Return _SecondTickOnColor
        End Get
        Set(value As Color)
            If Not _SecondTickOnColor.Equals(value) Then
                _SecondTickOnColor = value
                _SecondTickOnBrush = New SolidColorBrush(_SecondTickOnColor)
                NotifyPropertyChanged("SecondTickOnColor")
                NotifyPropertyChanged("SecondTickOnBrush")
            End If
        End Set
    End Property

    Dim _SecondTickOnBrush As SolidColorBrush = Nothing
    Public ReadOnly Property SecondTickOnBrush As SolidColorBrush
        Get
            If _SecondTickOnBrush Is Nothing Then
                _SecondTickOnBrush = New SolidColorBrush(_SecondTickOnColor)
            End If
            Return _SecondTickOnBrush
        End Get
    End Property

#End Region

#Region "Update async"
    Private _UpdateTimer As System.Timers.Timer

    ''' <summary>
    ''' This runs on a thread-pool thread every 50 ms. It refreshes the text values first, then
    ''' marshals the LED update to the UI thread, because the ellipses can only be touched there.
    ''' </summary>
    Private Sub HandleUpdateTimerElapsed(sender As Object, e As ElapsedEventArgs)
        UpdateValuesAsync()

        '29 Oct 2021
        'Update seconds tick LEDs - these must be updated on the Dispatcher
        Static secsInv As Integer = -1
        If IsSecondTicksVisible Then
            Try
                DispatchService.InvokeAsync(
                    Sub()
                        ' The second has not changed since the last drawing, so the LEDs are
                        ' already correct.
                        If Date.Now.Second = secsInv Then Exit Sub
                        For Each kvp As KeyValuePair(Of Integer, Ellipse) In _SecondTicks
                            ' A tick is lit when its index is at or below the current second. At
                            ' second 17, ticks 0 to 17 are on and 18 to 59 are off. At second 0
                            ' only tick 0 stays lit, so the ring empties at each new minute.
                            Dim fOn As Boolean = kvp.Key <= Date.Now.Second
                            ' Tag holds the tick's last drawn state as a Boolean, so Fill is only
                            ' reassigned on a change. Every tick starts with Tag False, which
                            ' makes the first lit second register as a change.
                            If kvp.Value.Tag <> fOn Then
                                kvp.Value.Tag = fOn
                                Dim sgb As SolidColorBrush = If(fOn, SecondTickOnBrush, SecondTickOffBrush)
                                kvp.Value.Fill = sgb
                            End If
                        Next

                        ' The five-second markers use the same rule. At second 17, the markers for
                        ' 0, 5, 10 and 15 are lit.
                        For Each kvp As KeyValuePair(Of Integer, Ellipse) In _5SecondTicks
                            Dim fOn As Boolean = kvp.Key <= Date.Now.Second
                            If kvp.Value.Tag <> fOn Then
                                kvp.Value.Tag = fOn
                                Dim sgb As SolidColorBrush = If(fOn, SecondTickOnBrush, SecondTickOffBrush)
                                kvp.Value.Fill = sgb
                            End If
                        Next
                        secsInv = Date.Now.Second
                    End Sub)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' This is Async Sub so it can await the cue callback without blocking the timer thread. It is
    ''' called from the timer, from several setters and from the clear command, so more than one run
    ''' can overlap.
    ''' </summary>
    Private Async Sub UpdateValuesAsync()
        Dim mode As ClockModeEnum = _ClockMode
        If _ForceClockMode.HasValue Then
            mode = _ForceClockMode.Value
        End If

        Dim item As MediaItem = AutoPlayMediaItem
        Dim startTimeUtc As Date = _AutoPlayItemStartTimeUtc

        ' A pending autoplay item takes over the time display, whatever the clock mode.
        If item IsNot Nothing AndAlso startTimeUtc > Date.MinValue Then
            'count down to the autoplay start time
            Dim remaining As TimeSpan = RoundUpToSecond(startTimeUtc - Date.UtcNow)
            ' The remaining time is shown in the "g" TimeSpan format. For example, 4 min 59 s left
            ' is rounded by RoundUpToSecond and displayed as "0:04:59".
            CurrentTime = remaining.ToString("g")

            'cue the item ten seconds before it is due to start
            If _AutoPlayItemStatus = AutoPlayItemStatusEnum.None AndAlso Date.UtcNow > startTimeUtc.AddSeconds(-10) AndAlso _MediaEngine IsNot Nothing AndAlso _MediaEngine.MediaPlayers.GetPlayerIndexByMediaId(item.MediaId, 0, MediaPlayerState.StatusEnum.Any) = 0 Then
                ' The status is set before the await. Timer ticks that arrive while the cue is
                ' still in progress then fail the None test and do not cue the item again.
                _AutoPlayItemStatus = AutoPlayItemStatusEnum.Cueing
                Dim cueResult As Integer = Await AppCallback.QuickCueMediaItemAsync(Me, New QuickPlayParams(item, QuickPlayMediaModeEnum.Normal, MediaEngCoreShared.PlayMediaSourceEnum.ClockAutoPlay, PlayerOrderSettings.ItemTypesEnum.Empty), False)
                ' A zero cue result returns the status to None, so a later tick within the
                ' ten-second window tries to cue again.
                _AutoPlayItemStatus = If(cueResult <> 0, AutoPlayItemStatusEnum.Cued, AutoPlayItemStatusEnum.None)
            End If

            'start time reached - fade out anything playing and play the item
            If Date.UtcNow > startTimeUtc Then
                ' The item is held in the local variable. Clearing the property resets the status
                ' and the start time to Date.MinValue, so later ticks go back to the normal clock
                ' display.
                AutoPlayMediaItem = Nothing
                If _MediaEngine IsNot Nothing Then
                    ' The list of playing players is taken as a snapshot before any fades are
                    ' started.
                    Dim playingPlayers As List(Of MediaPlayerBase) = _MediaEngine.MediaPlayers.Players.Values.Where(Function(p) p.State.IsPlaying).ToList()
                    If playingPlayers?.Count > 0 Then
                        ' One second is the fallback fade duration when no database or station
                        ' settings are available.
                        Dim fadeDuration As TimeSpan = TimeSpan.FromSeconds(1)
                        Dim dbSettings As DatabaseSettings = MyriadDatabaseBasic?.DatabaseSettings
                        If dbSettings IsNot Nothing Then
                            Dim stationSettings As StationSettings = MyriadDatabaseBasic.GetStationSettings(0, True)
                            If stationSettings IsNot Nothing Then
                                fadeDuration = stationSettings.Qae.GoFadeDuration
                            End If
                        End If

                        For Each player As MediaPlayerBase In playingPlayers
                            ' The autoplay item itself is left alone when it is already playing,
                            ' for example after a successful cue.
                            If player.MediaId <> item.MediaId Then
                                Dim defaultVolume As Single = player.DefaultVolume
                                ' The default volume cancels out, leaving 1 minus
                                ' FadeFirePercent/100. With 20 % the fraction is 0.8, and with a 2
                                ' s GoFadeDuration fadeStart is placed 1.6 s before the player's
                                ' current played time. Without database settings the fraction is
                                ' 0, and the fade starts at the current played time.
                                Dim fadeFraction As Single = If(dbSettings Is Nothing, 0.0F, (defaultVolume - defaultVolume * (dbSettings.PlayerVolumes.FadeFirePercent / 100.0F)) / defaultVolume)
                                Dim fadeStart As TimeSpan = player.State.PlayedTimeActual - TimeSpan.FromSeconds(fadeDuration.TotalSeconds * fadeFraction)
                                player.Fade(fadeStart, fadeDuration, -1, MediaPlayerState.VolumeChangeReasonEnum.ClockAutoPlay)
                            End If
                        Next
                    End If

                    ' The play request is not awaited, so this method finishes without waiting for
                    ' playback to begin.
                    AppCallback.QuickPlayMediaItemAsync(Me, New QuickPlayParams(item, QuickPlayMediaModeEnum.Normal, MediaEngCoreShared.PlayMediaSourceEnum.ClockAutoPlay, PlayerOrderSettings.ItemTypesEnum.Empty), False)
                End If
            End If
        Else
            Select Case mode
                Case ClockModeEnum.Clock
                    CurrentTime = Date.Now.ToString(TimeFormat)
                Case ClockModeEnum.HourCountdown
                    ' The next hour is built from today's midnight plus Hour+1, which also works
                    ' at 23:xx by rolling into the next midnight. At 14:55:00.3 the gap is 4:59.7,
                    ' shown as "0:05:00" once rounded up.
                    Dim toNextHour As TimeSpan = RoundUpToSecond(Date.Now.Date.AddHours(Now.Hour + 1) - Date.Now)
                    CurrentTime = toNextHour.ToString("g")
            End Select
        End If

        ' CurrentDate is reassigned while the stored date differs from today. Its setter's
        ' equality check stops repeated identical strings from raising notifications.
        If _CurrentDateValue <> Date.Now.Date Then
            CurrentDate = Date.Now.Date.ToString(DateFormat)
        End If
    End Sub

#End Region

#Region "Startup and shutdown"
    Public Sub StartTile() Implements IViewTile.StartTile
        ' The guard keeps a second timer from being created. A running tile is left untouched by
        ' StartTile and therefore by RestartTile.
        If _UpdateTimer Is Nothing Then
            ' A 50 ms interval keeps the displayed second and the LEDs within about a twentieth of
            ' a second of the real second boundary.
            _UpdateTimer = New System.Timers.Timer(50)
            AddHandler _UpdateTimer.Elapsed, AddressOf HandleUpdateTimerElapsed
            _UpdateTimer.Start()
        End If
    End Sub

    Public Sub RestartTile() Implements IViewTile.RestartTile
        ' Restarting is the same as starting, so a tile stopped with StopTile gets a fresh timer
        ' here.
        Call StartTile() '19 Oct 2017 replace with function rather than creating a separate piece of code
    End Sub

    Public Sub StopTile(unloading As Boolean) Implements IViewTile.StopTile
        AutoPlayMediaItem = Nothing 'Note - clears the start time
        ' The start time is reset directly as well, so it ends as Date.MinValue even when the
        ' property setter above does not run its body.
        _AutoPlayItemStartTimeUtc = Date.MinValue 'expicitly clear the start time
        If _UpdateTimer IsNot Nothing Then
            _UpdateTimer.Stop()
            RemoveHandler _UpdateTimer.Elapsed, AddressOf HandleUpdateTimerElapsed
            ' The timer is set to Nothing so that StartTile's null check will build a new one.
            _UpdateTimer = Nothing
        End If
    End Sub
#End Region

#Region "Control load"
    Private Sub ClockView_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        EnterMethod()
        'ensure that dates display in a culture sensitive manner
        Dim xmlLang As XmlLanguage = XmlLanguage.GetLanguage(Thread.CurrentThread.CurrentCulture.Name)
        Language = xmlLang
        ExitMethod()
    End Sub
#End Region

#Region "Shared Read and write XML layout and settings functions"
#Region "Read and write layout XML"
    ''' <summary>Reads setting from given XML and updates the class variables accordingly</summary>
    Public Function SetXml(ByVal x As XElement, ByVal layoutBasePath As String) As Boolean Implements IViewTile.SetXml
        ' No settings element means nothing is applied, and the tile keeps its current values.
        If x Is Nothing Then Return False
        BackgroundColor = ReadSettingFromXml(Of Color)(x, "backgroundColor", CType(FindResource("MainWindowTabBackgroundColor"), Color))
        TextColor = ReadSettingFromXml(Of Color)(x, "textColor", SystemColors.ControlTextColor)
        SecondTickOffColor = ReadSettingFromXml(Of Color)(x, "secondTickOffColor", Colors.DarkRed)
        SecondTickOnColor = ReadSettingFromXml(Of Color)(x, "secondTickOnColor", Colors.Red)
        ShowTime = ReadSettingFromXml(Of Boolean)(x, "showTime", True)
        ShowDate = ReadSettingFromXml(Of Boolean)(x, "showDate", True)
        ShowSecondTicks = ReadSettingFromXml(Of Boolean)(x, "showSecondTicks", False)
        ShowPreferences = ReadSettingFromXml(Of Boolean)(x, "showPreferences", True)
        TimeFormat = ReadSettingFromXml(x, "timeFormat", "T")
        DateFormat = ReadSettingFromXml(x, "dateFormat", "D")
        ' The ticks are rebuilt after the colours are read, so every new ellipse picks up the new
        ' off brush.
        RedrawClockTicks()

        Dim mode As String = ReadSettingFromXml(x, "forceClockMode", Nothing)
        ' An absent setting comes back as Nothing, which VB compares as an empty string. Only a
        ' non-empty value is parsed, and anything else clears the forced mode.
        If mode > "" Then
            Dim parsedMode As ClockModeEnum
            ' The mode name is parsed without regard to case, so "hourcountdown" is accepted. A
            ' name that cannot be parsed leaves both the stored and the forced mode unchanged.
            If [Enum].TryParse(mode, True, parsedMode) Then
                ' Both values are set so that the stored mode already matches if the override is
                ' later removed.
                Me.ClockMode = parsedMode
                Me.ForceClockMode = parsedMode
            End If
        Else
            Me.ForceClockMode = Nothing
        End If

        Return True
    End Function

    Public Function GetXml() As XElement Implements IViewTile.GetXml

        Dim x As New XElement(XName.Get("clockViewSettings"))
        x.Add(ToXElement(Of Color)(BackgroundColor, "backgroundColor"))
        x.Add(ToXElement(Of Color)(TextColor, "textColor"))
        x.Add(ToXElement(Of Color)(SecondTickOnColor, "secondTickOnColor"))
        x.Add(ToXElement(Of Color)(SecondTickOffColor, "secondTickOffColor"))
        x.Add(ToXElement(Of Boolean)(ShowTime, "showTime"))
        x.Add(ToXElement(Of Boolean)(ShowDate, "showDate"))
        x.Add(ToXElement(Of Boolean)(ShowSecondTicks, "showSecondTicks"))
        x.Add(ToXElement(Of String)(TimeFormat, "timeFormat"))
        x.Add(ToXElement(Of String)(DateFormat, "dateFormat"))
        x.Add(ToXElement(Of Boolean)(ShowPreferences, "showPreferences"))
        ' XContainer.Add ignores Nothing, so no forceClockMode element is written when no mode is
        ' forced.
        x.Add(If(ForceClockMode.HasValue, ToXElement(Of [Enum])(ForceClockMode.Value, "forceClockMode"), Nothing))

        Return x
    End Function
#End Region
#End Region

#Region "Autoplay"
    '28 May 2020 
    'Currently not implemented in the Ribbon or layout - but implemented in the Media Player
    'Also not editable - to implement we need an MRU list, or direct property in the studio settings
    Private _AutoPlayMediaItem As MediaItem
    ''' <summary>Cue at start time, and play at the item's Coda Start time</summary>
    ''' <remarks>Use drag and drop to update this property</remarks>
    Public Property AutoPlayMediaItem As MediaItem
        Get
            Return _AutoPlayMediaItem
        End Get
        Set(value As MediaItem)
            ' A null current item always lets the assignment through, so setting Nothing again
            ' still resets the status and start time and refreshes the display.
            If _AutoPlayMediaItem Is Nothing OrElse Not _AutoPlayMediaItem.Equals(value) Then
                _AutoPlayMediaItem = value
                _AutoPlayItemStatus = AutoPlayItemStatusEnum.None
                If _AutoPlayMediaItem IsNot Nothing AndAlso _AutoPlayMediaItem.HasPlayableContent Then
                    ' The start time is the next UTC top of the hour minus the item's Extro.Start.
                    ' At 13:20 UTC with Extro.Start 3:30, the start time is 13:56:30. If that
                    ' moment has already passed, the refresh below plays the item straight away.
                    _AutoPlayItemStartTimeUtc = Date.UtcNow.Date.AddHours(Date.UtcNow.Hour + 1) - _AutoPlayMediaItem.Extro.Start
                Else
                    _AutoPlayItemStartTimeUtc = Date.MinValue
                End If
                ' The display is refreshed immediately, so the countdown or clock appears without
                ' waiting for the timer.
                UpdateValuesAsync()
                NotifyPropertyChanged("AutoPlayMediaItem")
                NotifyPropertyChanged("HasAutoPlayMediaItem")
                ' The clear command's CanExecute depends on HasAutoPlayMediaItem, so buttons bound
                ' to it re-query it here.
                _ClearAutoPlayItemCommand.RaiseCanExecuteChanged()
            End If
        End Set
    End Property

    Private _AutoPlayItemStartTimeUtc As Date = Date.MinValue
    Private _AutoPlayItemStatus As AutoPlayItemStatusEnum = AutoPlayItemStatusEnum.None
    Private Enum AutoPlayItemStatusEnum
        None
        Cueing
        Cued
    End Enum

    Public ReadOnly Property HasAutoPlayMediaItem As Boolean
        Get
            Return _AutoPlayMediaItem IsNot Nothing
        End Get
    End Property

    Private _ClearAutoPlayItemCommand As New DelegateCommand(AddressOf ExecuteClearAutoPlayItem, AddressOf CanExecuteClearAutoPlayItem)
    Public ReadOnly Property ClearAutoPlayItemCommand As DelegateCommand
        Get
            Return _ClearAutoPlayItemCommand
        End Get
    End Property

    Private Function CanExecuteClearAutoPlayItem() As Boolean
        Return HasAutoPlayMediaItem
    End Function

    Private Sub ExecuteClearAutoPlayItem()
        AutoPlayMediaItem = Nothing
        ' The property setter has already refreshed the display; this call refreshes it once more.
        UpdateValuesAsync()
    End Sub

    Private _SetAutoPlayItemCommand As New DelegateCommand(Of MediaItem)(AddressOf ExecuteSetAutoPlayItem, AddressOf CanExecuteSetAutoPlayItem)
    ''' <summary>Sets the autoplay media item</summary>
    ''' <remarks>Provided for consistency with the DRB control</remarks>
    Public ReadOnly Property SetAutoPlayItemCommand As DelegateCommand(Of MediaItem)
        Get
            Return _SetAutoPlayItemCommand
        End Get
    End Property

    Private Function CanExecuteSetAutoPlayItem(item As MediaItem) As Boolean
        ' A null parameter disables the command, so a binding with no selected item cannot clear
        ' the autoplay item through this path.
        Return item IsNot Nothing
    End Function

    Private Sub ExecuteSetAutoPlayItem(item As MediaItem)
        AutoPlayMediaItem = item
    End Sub
#End Region

#Region "Drag and drop"
    Public Sub DragOver(dropInfo As IDropInfo) Implements IDropTarget.DragOver
        ' The checks here match the ones in Drop, so the cursor only offers a copy when the drop
        ' would be accepted.
        If dropInfo Is Nothing OrElse dropInfo.Data Is Nothing Then
            dropInfo.Effects = DragDropEffects.None
            Exit Sub
        End If
        ' The dragged data is turned into a media item, and only items with playable content
        ' accept the drop.
        Dim item As MediaItem = DbCoreShared.GetMediaItemFromObject(dropInfo.Data)
        If item Is Nothing OrElse Not item.HasPlayableContent Then
            dropInfo.Effects = DragDropEffects.None
            Exit Sub
        End If
        dropInfo.Effects = DragDropEffects.Copy
    End Sub

    Public Sub Drop(dropInfo As IDropInfo) Implements IDropTarget.Drop
        If dropInfo Is Nothing OrElse dropInfo.Data Is Nothing Then
            dropInfo.Effects = DragDropEffects.None
            Exit Sub
        End If
        Dim item As MediaItem
        Dim itemParams As New MediaPlayerBase.ItemParams(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User, MediaEngCoreShared.PlayMediaSourceEnum.DragAndDrop)
        ' A dragged log entry supplies its own media item. Any other data is converted directly to
        ' a media item.
        Dim logItem As LogItem = DbCoreShared.GetLogItemFromObject(dropInfo.Data)
        If logItem IsNot Nothing Then
            itemParams.PlayMediaSource = MediaEngCoreShared.PlayMediaSourceEnum.DragAndDrop
            itemParams.LogReference = logItem.Reference
            itemParams.SchedulerReference = logItem.ExtSchedulerReference
            item = logItem.MediaItem
        Else
            item = DbCoreShared.GetMediaItemFromObject(dropInfo.Data)
        End If
        If item Is Nothing Then
            dropInfo.Effects = DragDropEffects.None
            Exit Sub
        End If
        If item Is Nothing OrElse Not item.HasPlayableContent Then
            dropInfo.Effects = DragDropEffects.None
            Exit Sub
        End If
        ' Assigning the item computes its start time and starts the countdown display.
        AutoPlayMediaItem = item
        dropInfo.Effects = DragDropEffects.Copy
    End Sub
#End Region

#Region "Clock faces"
    'from http://stackoverflow.com/questions/18839838/clock-face-design

    Private Sub InitialiseSecondTicks()
        'Second ticks
        _SecondTicks.Clear()
        ' One ellipse is built for each second. Each is pushed 49.5 units right, which is half the
        ' 96-unit container plus half a tick, then rotated about its own centre, so the 60 ticks
        ' lie on a circle.
        For i As Integer = 0 To 59
            Dim e As New Ellipse
            With e
                .Width = TICKSIZE
                .Height = TICKSIZE
                .Fill = Me.SecondTickOffBrush
                .Tag = False 'ensures that update works off to on
                .RenderTransformOrigin = New System.Windows.Point(0.5, 0.5)
                Dim translate As New TranslateTransform()
                Dim containerWidth As Double = 96
                translate.X = containerWidth / 2 + .Width / 2
                translate.Y = 0
                Dim rotate As New RotateTransform()
                ' Each second is 6 degrees, and the -90 offset moves second 0 from the 3 o'clock
                ' position to 12 o'clock. Second 15 gets 0 degrees and sits at 3 o'clock.
                rotate.Angle = 6 * i - 90
                Dim group As New TransformGroup()
                group.Children.Add(translate)
                group.Children.Add(rotate)
                .RenderTransform = group
            End With
            _SecondTicks.Add(i, e)
            Me.TicksContainerGrid.Children.Add(e)
        Next
    End Sub

    Private Sub Initialise5SecondTicks()
        'five second ticks
        If Not ShowSecondTicks OrElse ClockMode = ClockModeEnum.HourCountdown Then Exit Sub
        _5SecondTicks.Clear()
        For i As Integer = 0 To 59 Step 5
            Dim e As New Ellipse
            e.Tag = False 'ensures that update works off to on
            With e
                .Width = TICKSIZE
                .Height = TICKSIZE
                .Fill = Me.SecondTickOffBrush
                .RenderTransformOrigin = New System.Windows.Point(0.5, 0.5)
                Dim translate As New TranslateTransform()
                Dim containerWidth As Double = 96
                ' 48 minus the 3-unit tick size puts these markers on an inner ring at radius 45,
                ' just inside the per-second ticks.
                translate.X = containerWidth / 2 - e.Width
                translate.Y = 0
                Dim rotate As New RotateTransform()
                rotate.Angle = 6 * i - 90
                Dim group As New TransformGroup()
                group.Children.Add(translate)
                group.Children.Add(rotate)
                .RenderTransform = group
            End With
            _5SecondTicks.Add(i, e)
            Me.TicksContainerGrid.Children.Add(e)
        Next
    End Sub

    ''' <summary>Clears out then draws the clock tick LEDs</summary>
    Private Sub RedrawClockTicks()
        ' All existing ellipses are removed from the grid first, so repeated calls from SetXml do
        ' not stack duplicate rings.
        Me.TicksContainerGrid.Children.Clear()
        InitialiseSecondTicks()
        Initialise5SecondTicks()
    End Sub

    ''' <summary>
    ''' Both dictionaries are keyed by the second each ellipse marks, and that key is compared
    ''' directly with Date.Now.Second when the LEDs are lit.
    ''' </summary>
    Private ReadOnly _SecondTicks As New Dictionary(Of Integer, Ellipse)
    Private ReadOnly _5SecondTicks As New Dictionary(Of Integer, Ellipse)
    ''' <summary>
    ''' The tick diameter also sets the per-second ring radius through the half-width offset and the
    ''' inner ring radius through the full-width offset.
    ''' </summary>
    Private Const TICKSIZE As Integer = 3
#End Region

End Class
