' A WPF tile that shows one audio level monitor and stores its layout as XML. SetXml or the
' settings dialog reads the display options and an audio monitor settings block, then builds a
' line-in, remote TCP or external mixer monitor from the source type. StartTile wraps that monitor
' in a view model and calls its Startup after a short delay on a background task, and StopTile
' shuts it down and clears the view model, so a monitor must be assigned before starting does
' anything. Mixer meter events are passed to an external mixer monitor, and silence changes run
' the configured applications and URL requests.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports GaldeLio.AudioMonitorCore5
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.Multimedia5
Imports Prism.Commands

Partial Public Class AudioMonitorView
    Inherits UserControl
    Implements INotifyPropertyChanged
    Implements IViewTile
    Implements IViewTileMixer

#Region "INotifyPropertyChanged implementation"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Callers pass the property name as a literal string, so renaming a property means updating
    ''' its string too.
    ''' </summary>
    Private Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#End Region

    ''' <summary>
    ''' The view model is a dependency property, so XAML bindings follow each assignment, including
    ''' the Nothing that StopTile sets.
    ''' </summary>
    Public Shared ReadOnly ViewModelProperty As DependencyProperty = DependencyProperty.Register("ViewModel", GetType(AudioMonitorViewModel), GetType(AudioMonitorView), New PropertyMetadata(Nothing))

#Region "Implements IViewTile"
    Private _CurrentUser As MyriadUser
    Public Property CurrentUser As MyriadUser Implements IViewTile.CurrentUser
        Get
            Return _CurrentUser
        End Get
        Set(value As MyriadUser)
            ' While the field is Nothing, any assignment notifies, even when the new value is also
            ' Nothing.
            If _CurrentUser Is Nothing OrElse Not _CurrentUser.Equals(value) Then
                _CurrentUser = value
                NotifyPropertyChanged("CurrentUser")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nothing here assigns this field, so HasRibbon stays False.
    ''' </summary>
    Private _HasRibbon As Boolean = False
    Public ReadOnly Property HasRibbon As Boolean Implements IViewTile.HasRibbon
        Get
            Return _HasRibbon
        End Get
    End Property

    ''' <summary>
    ''' This is an auto-property, so changing it raises no PropertyChanged.
    ''' </summary>
    Public Property IsRibbonMinimised As Boolean Implements IViewTile.IsRibbonMinimised

    Private _LayoutEditingActive As Boolean
    Public Property LayoutEditingActive As Boolean Implements IViewTile.LayoutEditingActive
        Get
            Return _LayoutEditingActive
        End Get
        Set(Value As Boolean)
            If Not _LayoutEditingActive.Equals(Value) Then
                _LayoutEditingActive = Value
                NotifyPropertyChanged("LayoutEditingActive")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The title is fixed; neither SetXml nor GetXml reads or writes it.
    ''' </summary>
    Private _TileTitle As String = "Audio Input Monitor"
    Public ReadOnly Property TileTitle As String Implements IViewTile.TileTitle
        Get
            Return _TileTitle
        End Get
    End Property

    Public Property SharedSettings As SharedSettings Implements IViewTile.SharedSettings

    ''' <summary>
    ''' The watcher is created with this view when the view is constructed and is never replaced.
    ''' </summary>
    Private _MetricsWatcher As New ViewWatcher(Me)
    Public ReadOnly Property MetricsWatcher As ViewWatcher Implements IViewTile.MetricsWatcher
        Get
            Return _MetricsWatcher
        End Get
    End Property

    ''' <summary>
    ''' Logging out leaves the monitor running; only StopTile shuts it down.
    ''' </summary>
    Public Sub ProcessUserLoggingOut() Implements IViewTile.ProcessUserLoggingOut

    End Sub
#End Region

#Region "Implements IViewTileMixer"

    ''' <summary>
    ''' WithEvents makes the MeterLevelsChanged handler follow whichever mixer is assigned and stop
    ''' hearing the old one.
    ''' </summary>
    Private WithEvents _MixerInterface As MixerInterface
    Public Property MixerInterface As MixerInterface Implements IViewTileMixer.MixerInterface
        Get
            Return _MixerInterface
        End Get
        Set(value As MixerInterface)
            If _MixerInterface Is Nothing OrElse Not _MixerInterface.Equals(value) Then
                _MixerInterface = value
                NotifyPropertyChanged("MixerInterface")
            End If
        End Set
    End Property

    Private Enum MixerLevelSourceEnum
        Program
        ControlRoom
    End Enum

    ''' <summary>
    ''' This starts as Program and changes only when an external mixer source names a recognised
    ''' reference.
    ''' </summary>
    Private _MixerLevelSource As MixerLevelSourceEnum = MixerLevelSourceEnum.Program

    ''' <summary>
    ''' The handler runs on every meter event but drops the levels unless the current monitor is an
    ''' external mixer. For example, with a line-in monitor, mixer levels are ignored.
    ''' </summary>
    Private Sub _MixerInterface_MeterLevelsChanged(ByVal sender As MixerInterface, ByVal programLevel As LevelsStructure, ByVal controlRoomLevel As LevelsStructure) Handles _MixerInterface.MeterLevelsChanged
        If TypeOf _AudioMonitor Is AudioMonitorExternalMixer Then
            With DirectCast(_AudioMonitor, AudioMonitorExternalMixer)
                Select Case _MixerLevelSource
                    Case MixerLevelSourceEnum.Program : .SetLevels(programLevel)
                    Case MixerLevelSourceEnum.ControlRoom : .SetLevels(controlRoomLevel)
                End Select
            End With
        End If
    End Sub

#End Region

#Region "Xml Init"

    ''' <summary>
    ''' This acts only once per start. The monitor stays assigned after it is shut down, so a later
    ''' StartTile creates a fresh view model and calls Startup on the same monitor again.
    ''' </summary>
    Public Sub StopTile(unloading As Boolean) Implements IViewTile.StopTile
        If _IsStarted Then
            _IsStarted = False
            If _AudioMonitor IsNot Nothing Then _AudioMonitor.Shutdown()
            Me.ViewModel = Nothing
        End If
    End Sub

    Private _IsStarted As Boolean = False

    ''' <summary>
    ''' Display options are applied before the monitor settings are parsed. If that parse fails,
    ''' SetXml returns False with the new colours kept and the old monitor unchanged. This never
    ''' starts the tile.
    ''' </summary>
    Public Function SetXml(x As XElement, layoutBasePath As String) As Boolean Implements IViewTile.SetXml
        If x Is Nothing Then
            StopTile(False)
            Return False
        End If

        ' Each read passes a fallback equal to the field's initial value, so missing elements
        ' restore the defaults.
        Me.Orientation = x.ReadSettingFromXml("orientation", Orientation.Vertical)
        Me.BackgroundColor = x.ReadSettingFromXml("backgroundColor", CType(Application.Current.FindResource("TabStripHeaderSelectedColor"), Color))
        Me.TextColor = x.ReadSettingFromXml("textColor", CType(Application.Current.FindResource("TabStripTextColor"), Color))
        Me.ShowSilentAlert = x.ReadXmlValue("showSilentAlert", True)
        Me.ShowConnectionCaption = x.ReadXmlValue("showConnectionCaption", True)

        Dim audioMonitorSettings As New AudioMonitorSettings()
        ' Only the first child with this name and namespace is used; when none exists,
        ' FirstOrDefault passes Nothing to the settings parser.
        If Not audioMonitorSettings.SetXml(x.Elements(XName.Get("audioMonitorSettings", "http://schemas.galdelio.com/audioMonitor/2016/audioMonitorSettings")).FirstOrDefault) Then Return False
        SetAudioMonitorFromSettings(audioMonitorSettings)
        Return True
    End Function

    ''' <summary>
    ''' Makes the monitor the settings' source names, with the external mixer's level source.
    ''' </summary>
    Private Sub SetAudioMonitorFromSettings(audioMonitorSettings As AudioMonitorSettings)
        ' For a source type not listed here, AudioMonitor keeps its current value (and SetXml
        ' still returns True).
        Select Case audioMonitorSettings.Source.SourceType
            Case AudioMonitorSource.SourceTypeEnum.LineIn : AudioMonitor = New AudioMonitorLineIn(audioMonitorSettings)
            Case AudioMonitorSource.SourceTypeEnum.RemoteTCP : AudioMonitor = New AudioMonitorRemoteTCP(audioMonitorSettings)
            Case AudioMonitorSource.SourceTypeEnum.ExternalMixer
                AudioMonitor = New AudioMonitorExternalMixer(audioMonitorSettings)
                ' The comparison is case-insensitive under the current culture. A reference that
                ' matches neither word keeps the previous level source, so a tile once set to
                ' control room stays on control room.
                If audioMonitorSettings.Source.ExternalMixerSourceReference.Equals("program", StringComparison.CurrentCultureIgnoreCase) Then
                    _MixerLevelSource = MixerLevelSourceEnum.Program
                ElseIf audioMonitorSettings.Source.ExternalMixerSourceReference.Equals("controlroom", StringComparison.CurrentCultureIgnoreCase) Then
                    _MixerLevelSource = MixerLevelSourceEnum.ControlRoom
                End If
        End Select
    End Sub

    ''' <summary>
    ''' The element names match the ones SetXml reads. Without a monitor, the embedded Nothing adds
    ''' no child element.
    ''' </summary>
    Public Function GetXml() As XElement Implements IViewTile.GetXml
        Dim tileXml As XElement = <audioMonitorViewSettings>
                                      <%= XmlFn.ToXElement(Me.BackgroundColor, "backgroundColor") %>
                                      <%= XmlFn.ToXElement(Me.TextColor, "textColor") %>
                                      <%= XmlFn.ToXElement(Me.ShowConnectionCaption, "showConnectionCaption") %>
                                      <%= XmlFn.ToXElement(Me.ShowSilentAlert, "showSilentAlert") %>
                                      <%= XmlFn.ToXElement(Me.Orientation, "orientation") %>
                                      <%= If(_AudioMonitor Is Nothing, Nothing, _AudioMonitor.Settings.GetXml(False)) %>
                                  </audioMonitorViewSettings>

        Return tileXml
    End Function

#End Region

#Region "Base Functionality"

    ''' <summary>
    ''' WithEvents makes IsSilentChanged follow the current monitor, so replacing the monitor moves
    ''' the silence handling with it.
    ''' </summary>
    Private WithEvents _AudioMonitor As AudioMonitorBase

    Public Property AudioMonitor As AudioMonitorBase
        Get
            Return _AudioMonitor
        End Get
        Set(value As AudioMonitorBase)
            ' Replacing the monitor does not shut the old one down, which is why DisplaySettings
            ' calls StopTile before building a new one.
            If _AudioMonitor Is Nothing OrElse Not _AudioMonitor.Equals(value) Then
                _AudioMonitor = value
                NotifyPropertyChanged("AudioMonitor")
            End If
        End Set
    End Property

    Public Property ViewModel As AudioMonitorViewModel
        Get
            Return CType(GetValue(ViewModelProperty), AudioMonitorViewModel)
        End Get
        Set(value As AudioMonitorViewModel)
            SetValue(ViewModelProperty, value)
        End Set
    End Property

#End Region

#Region "Settings"

    ''' <summary>
    ''' A started tile, or one with no monitor, is left as it is.
    ''' </summary>
    Public Sub StartTile() Implements IViewTile.StartTile
        If _IsStarted Then Return
        If _AudioMonitor Is Nothing Then Return
        _IsStarted = True
        ' A view model that already wraps this monitor is reused; otherwise a new one is bound
        ' before Startup runs.
        If Me.ViewModel Is Nothing OrElse Me.ViewModel.AudioMonitor IsNot _AudioMonitor Then Me.ViewModel = New AudioMonitorViewModel(_AudioMonitor)
        ' The task is not awaited, so StartTile returns at once and the Boolean from Startup is
        ' not examined here; Startup begins about 500 ms later on a thread-pool thread.
        Task.Run(
          Async Function() As Task(Of Boolean)
              Await Task.Delay(500)
              Return _AudioMonitor.Startup()
          End Function)
    End Sub

    ''' <summary>
    ''' Startup runs only when the view model is missing or wraps a different monitor, and the tile
    ''' then counts as started, as after StartTile. Otherwise this does nothing.
    ''' </summary>
    Public Sub RestartTile() Implements IViewTile.RestartTile
        ' Unlike StartTile, this does not check _IsStarted or whether a monitor is assigned.
        If Me.ViewModel Is Nothing OrElse Me.ViewModel.AudioMonitor IsNot _AudioMonitor Then
            _IsStarted = True
            Me.ViewModel = New AudioMonitorViewModel(_AudioMonitor)
            Task.Run(
              Async Function() As Task(Of Boolean)
                  Await Task.Delay(500)
                  Return _AudioMonitor.Startup()
              End Function)
        End If
    End Sub

    Public ReadOnly Property DisplaySettingsCommand() As DelegateCommand
        Get
            Return _DisplaySettingsCommand
        End Get
    End Property
    ''' <summary>
    ''' The command is created when the view is constructed and always runs DisplaySettings.
    ''' </summary>
    Private _DisplaySettingsCommand As New DelegateCommand(AddressOf DisplaySettings)

    Private Sub DisplaySettings()
        ' The dialog is given the current monitor's settings, or Nothing when there is no monitor.
        ' A Nothing result leaves the tile as it is.
        Dim newXml As XElement = AudioMonitorSettings.ShowSettings(My.Application.MainWindow, _AudioMonitor?.Settings.GetXml(True), True)
        If newXml IsNot Nothing Then
            Dim newSettings As New AudioMonitorSettings()
            ' The Boolean returned by SetXml is not checked here.
            newSettings.SetXml(newXml)
            ' Stopping first shuts down the old monitor and clears the view model, so the
            ' following StartTile binds a new view model. For an unlisted source type the old
            ' monitor stays assigned and is simply restarted.
            StopTile(False)
            SetAudioMonitorFromSettings(newSettings)
            StartTile()
        End If

    End Sub

    Private _Orientation As Orientation = Orientation.Vertical

    Public Property Orientation As Orientation
        Get
            Return _Orientation
        End Get
        Set(value As Orientation)
            ' Each display setter notifies only on a real change, so bindings are not refreshed
            ' for equal values.
            If Not _Orientation.Equals(value) Then
                _Orientation = value
                NotifyPropertyChanged("Orientation")
            End If
        End Set
    End Property

    ''' <summary>
    ''' FindResource throws if the application has no resource with this key, so the view cannot be
    ''' constructed without it.
    ''' </summary>
    Private _BackgroundColor As Color = CType(Application.Current.FindResource("TabStripHeaderSelectedColor"), Color)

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

    ''' <summary>
    ''' The text colour default comes from the same resource lookup and has the same requirement.
    ''' </summary>
    Private _TextColor As Color = CType(Application.Current.FindResource("TabStripTextColor"), Color)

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

    Private _ShowConnectionCaption As Boolean = True

    Public Property ShowConnectionCaption As Boolean
        Get
            Return Me._ShowConnectionCaption
        End Get
        Set(value As Boolean)
            If Not _ShowConnectionCaption.Equals(value) Then
                _ShowConnectionCaption = value
                NotifyPropertyChanged("ShowConnectionCaption")
            End If
        End Set
    End Property

    Private _ShowSilentAlert As Boolean = True

    Public Property ShowSilentAlert As Boolean
        Get
            Return Me._ShowSilentAlert
        End Get
        Set(value As Boolean)
            If Not _ShowSilentAlert.Equals(value) Then
                _ShowSilentAlert = value
                NotifyPropertyChanged("ShowSilentAlert")
            End If
        End Set
    End Property

#End Region

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' A monitor with no settings is ignored. Otherwise silence starting and silence ending each
    ''' run their own application action and URL.
    ''' </summary>
    Private Sub _AudioMonitor_IsSilentChanged(sender As AudioMonitorBase, e As AudioMonitorBase.SilentChangedEventArgs) Handles _AudioMonitor.IsSilentChanged
        If sender Is Nothing OrElse sender.Settings Is Nothing Then Return
        With sender.Settings

            If e.IsSilent Then
                .ApplicationOnSilenceStart.ExecuteAsync(True)
                GetUrlAsync(.UrlOnSilenceStart, True)
            Else
                .ApplicationOnSilenceEnd.ExecuteAsync(True)
                GetUrlAsync(.UrlOnSilenceEnd, True)
            End If
        End With
    End Sub

    ''' <summary>
    ''' As an Async Sub, this lets the silence handler continue without waiting for the request, and
    ''' every exception is caught here and passed to ReportError.
    ''' </summary>
    Private Async Sub GetUrlAsync(url As String, silentMode As Boolean)
        Try
            ' An empty or missing URL sends no request.
            If String.IsNullOrEmpty(url) Then Return
            Dim req As Net.WebRequest = System.Net.WebRequest.Create(url)
            Using response = Await req.GetResponseAsync
                Using responseStream = response.GetResponseStream
                    ' The body is read to the end and then discarded; only whether the request
                    ' succeeds matters.
                    Dim status = New IO.StreamReader(responseStream).ReadToEnd
                End Using
            End Using
        Catch ex As Exception
            ' The message includes the URL, and silentMode is passed to ReportError unchanged.
            ReportError($"opening the silence notification url '{url}'", ex, silentMode)
        End Try
    End Sub

End Class
