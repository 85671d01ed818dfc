' Code-behind for a WPF dialog that edits media engine settings: the player count and player list,
' the audio devices used outside the players, the SmoothStream debug level and the SMX version.
' The constructor loads a profile into a MediaEngineSettings instance and reads the SMX version
' from the registry. Assigning the settings object rebuilds the other-device rows and the
' allowed-player list. OK copies the device rows back into the settings, saves the profile, writes
' the SMX version to the registry and closes with DialogResult True. Every property raises
' PropertyChanged for XAML bindings, mostly only when the value really changes.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.Multimedia5.Multimedia5Shared
Imports GaldeLio.SmoothStream5
Imports Xceed.Wpf.Toolkit
Imports Prism.Commands
Imports GaldeLio.SmoothStream5.SmoothStreamSettings

Public Class MediaEngineSettingsWindow
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Callers pass the property name as a literal string, so renaming a property means updating
    ''' its string too, or bindings will stop refreshing.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private _MediaEngineSettings As MediaEngineSettings
    ''' <summary>
    ''' Setting this does more than store a value: it rebuilds OtherMediaDevices from the new
    ''' settings' device IDs and resizes AllowedPlayers to its NumberPlayers, so both need
    ''' AllowedAudioDevices to be set already. The work is skipped when the new value Equals the
    ''' current one.
    ''' </summary>
    Public Property MediaEngineSettings() As MediaEngineSettings
        Get
            Return _MediaEngineSettings
        End Get
        Set(ByVal value As MediaEngineSettings)
            If _MediaEngineSettings Is Nothing OrElse Not _MediaEngineSettings.Equals(value) Then
                _MediaEngineSettings = value
                SetupOtherMediaDevices()
                UpdateAllowedPlayers()
                NotifyPropertyChanged("MediaEngineSettings")
            End If
        End Set
    End Property

    Private _Players As ObservableDictionary(Of Integer, PlayerSettings)
    Public Property Players() As ObservableDictionary(Of Integer, PlayerSettings)
        Get
            Return _Players
        End Get
        Set(ByVal value As ObservableDictionary(Of Integer, PlayerSettings))
            If _Players Is Nothing OrElse Not _Players.Equals(value) Then
                _Players = value
                NotifyPropertyChanged("Players")
            End If
        End Set
    End Property

    Private _PlayerOrders As PlayerOrdersSettings
    Public Property PlayerOrders() As PlayerOrdersSettings
        Get
            Return _PlayerOrders
        End Get
        Set(ByVal value As PlayerOrdersSettings)
            If _PlayerOrders Is Nothing OrElse Not _PlayerOrders.Equals(value) Then
                _PlayerOrders = value
                NotifyPropertyChanged("PlayerOrders")
            End If
        End Set
    End Property

    ''' <summary>
    ''' True when the caller passed no remote player dictionary; it decides whether Players and
    ''' PlayerOrders come from the loaded profile or from the params.
    ''' </summary>
    Private _IsLocalEngine As Boolean
    Public Property IsLocalEngine() As Boolean
        Get
            Return _IsLocalEngine
        End Get
        Set(ByVal value As Boolean)
            If Not _IsLocalEngine.Equals(value) Then
                _IsLocalEngine = value
                NotifyPropertyChanged("IsLocalEngine")
            End If
        End Set
    End Property

    Private _ShowSSDebugSettings As Boolean = True
    Public Property ShowSSDebugSettings() As Boolean
        Get
            Return _ShowSSDebugSettings
        End Get
        Set(ByVal value As Boolean)
            If Not _ShowSSDebugSettings.Equals(value) Then
                _ShowSSDebugSettings = value
                NotifyPropertyChanged("ShowSSDebugSettings")
            End If
        End Set
    End Property

    Private _ApplicationType As MediaEngineSettings.LoadProfileAppTypeEnum
    Public Property ApplicationType() As MediaEngineSettings.LoadProfileAppTypeEnum
        Get
            Return _ApplicationType
        End Get
        Set(ByVal value As MediaEngineSettings.LoadProfileAppTypeEnum)
            If Not _ApplicationType.Equals(value) Then
                _ApplicationType = value
                NotifyPropertyChanged("ApplicationType")
            End If
        End Set
    End Property

    ''' <summary>
    ''' True only when the load application type is RemoteEngineHost.
    ''' </summary>
    Private _EngineHostMode As Boolean
    Public Property EngineHostMode() As Boolean
        Get
            Return _EngineHostMode
        End Get
        Set(ByVal value As Boolean)
            If Not _EngineHostMode.Equals(value) Then
                _EngineHostMode = value
                NotifyPropertyChanged("EngineHostMode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The order of steps matters. AllowedAudioDevices must be filled before MediaEngineSettings is
    ''' assigned, because that setter copies the list into the output-device rows. Players and
    ''' PlayerOrders are also assigned before it.
    ''' </summary>
    Public Sub New(ByVal loadAppType As MediaEngineSettings.LoadProfileAppTypeEnum,
                   ByVal params As SettingsWindowParams, ByVal profileName As String,
                   ByVal settingsFilenameSuffix As String)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        If params Is Nothing Then params = New SettingsWindowParams()

        Me.ApplicationType = loadAppType
        Me.EngineHostMode = (loadAppType = MediaEngineSettings.LoadProfileAppTypeEnum.RemoteEngineHost)

        Me.IsLocalEngine = (params.RemotePlayers Is Nothing)
        Me.ShowSSDebugSettings = params.ShowSSDebugSettings

        ' WaveOut devices are sorted by caption for display; if the lookup returns Nothing,
        ' AllowedAudioDevices stays Nothing.
        Dim allDevices = GetAllMediaDevices(MediaDeviceTypeEnum.WaveOut)
        If allDevices IsNot Nothing Then Me.AllowedAudioDevices = allDevices.OrderBy(Function(a) a.Caption).ToList()

        Dim mes As MediaEngineSettings = Nothing
        ' A maximum of zero or less, including the default -1, selects the parameterless
        ' constructor, and MinimumNumberPlayers is then ignored. For example, Max 8 and Min 2 pass
        ' both limits, while Max -1 passes neither.
        If params.MaximumNumberPlayers > 0 Then
            mes = New MediaEngineSettings(params.MinimumNumberPlayers, params.MaximumNumberPlayers)
        Else
            mes = New MediaEngineSettings()
        End If
        mes.LoadProfile(loadAppType, profileName, settingsFilenameSuffix, False)


        ' For a remote engine the profile is still loaded, and its device settings are still
        ' edited and saved, but the player data shown comes from the params instead.
        If Me.IsLocalEngine Then
            Me.Players = mes.Players
            Me.PlayerOrders = mes.PlayerOrders
        Else
            Me.Players = params.RemotePlayers
            Me.PlayerOrders = params.RemotePlayerOrders
        End If
        Me.MediaEngineSettings = mes

        ' Reads the SmxVersion DWORD from HKLM, passing 5 as the last argument, and runs it
        ' through ToRange with bounds 4 and 5 before storing it as the enum value.
        SMXVersion = ToRange(BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, "SOFTWARE\GaldeLio\Smx5", "SmxVersion", 5), 4, 5)
    End Sub

    Private Sub OkButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles OkButton.Click
        ' The warning appears only when SMX 5 is selected and the OS major version is below 10.
        ' The box defaults to No, and only an explicit No stops the save; any other result goes
        ' ahead. Choosing No leaves the dialog open with nothing written.
        If SMXVersion <> AudioPlayer.SmxVersionEnum.Smx5 OrElse Environment.OSVersion.Version.Major >= 10 OrElse System.Windows.MessageBox.Show("'Modern' SmoothStream (SMX v5) mode is only designed to work on Windows 10 and Windows Server 2016 or newer. " & vbCrLf & vbCrLf &
                           "It is NOT supported on any older operating systems and you may well experience reliability issues" & vbCrLf & vbCrLf &
                           "Are you sure you want to continue?", ___BRGeneral.GetApplicationTitle(), System.Windows.MessageBoxButton.YesNo,
                           System.Windows.MessageBoxImage.Question, System.Windows.MessageBoxResult.No) <> System.Windows.MessageBoxResult.No Then

            ' Each row's DeviceType picks which MediaDevices field receives its DeviceId, so
            ' device picks made in the rows reach the settings only here.
            With _MediaEngineSettings.MediaDevices
                For Each other As OtherMediaDevice In _OtherMediaDevices
                    Select Case other.DeviceType
                        Case OtherMediaDevice.OtherDeviceTypeEnum.Edit
                            .EditAudio = other.DeviceId
                        Case OtherMediaDevice.OtherDeviceTypeEnum.Record
                            .RecordAudio = other.DeviceId
                        Case OtherMediaDevice.OtherDeviceTypeEnum.SegEditPlayback
                            .SegEditPlaybackAudio = other.DeviceId
                        Case OtherMediaDevice.OtherDeviceTypeEnum.SegEditRecord
                            .SegEditRecordAudio = other.DeviceId
                    End Select
                Next
            End With
            Me._MediaEngineSettings.SaveProfile()
            ' Writes the chosen SMX version back to the same registry value the constructor reads.
            BRRegistry.WriteDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, "SOFTWARE\GaldeLio\Smx5", "SmxVersion", Val(Me.SMXVersion), -1)
            Me._WindowWatcher.UserClickedOk()
            ' Setting DialogResult on a window shown with ShowDialog closes it and returns True to
            ' the caller.
            Me.DialogResult = True
        End If

    End Sub

    ''' <summary>
    ''' Only notifies the watcher; no settings or registry values are written on this path.
    ''' </summary>
    Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles CancelButton.Click
        Me._WindowWatcher.UserClickedCancel()
    End Sub

    ''' <summary>
    ''' Starts True. Each change, in either direction, re-runs UpdateAllowedPlayers against the
    ''' current NumberPlayers.
    ''' </summary>
    Private _NumberPlayersLocked As Boolean = True
    Public Property NumberPlayersLocked() As Boolean
        Get
            Return _NumberPlayersLocked
        End Get
        Set(ByVal value As Boolean)
            If Not _NumberPlayersLocked.Equals(value) Then
                _NumberPlayersLocked = value
                UpdateAllowedPlayers()
                NotifyPropertyChanged("NumberPlayersLocked")
            End If
        End Set
    End Property

    Private _AllowedAudioDevices As List(Of MediaDevice)
    Public Property AllowedAudioDevices() As List(Of MediaDevice)
        Get
            Return _AllowedAudioDevices
        End Get
        Set(ByVal value As List(Of MediaDevice))
            If _AllowedAudioDevices Is Nothing OrElse Not _AllowedAudioDevices.Equals(value) Then
                _AllowedAudioDevices = value
                NotifyPropertyChanged("AllowedAudioDevices")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Holds one entry per player, keyed 1 to N, followed by a fixed final entry keyed 255 that
    ''' UpdateAllowedPlayers always keeps last.
    ''' </summary>
    Private _AllowedPlayers As New ObservableCollection(Of KeyValuePair(Of Integer, String))

    Public Property AllowedPlayers() As ObservableCollection(Of KeyValuePair(Of Integer, String))
        Get
            Return _AllowedPlayers
        End Get
        Set(ByVal value As ObservableCollection(Of KeyValuePair(Of Integer, String)))
            If _AllowedPlayers Is Nothing OrElse Not _AllowedPlayers.Equals(value) Then
                _AllowedPlayers = value
                NotifyPropertyChanged("AllowedPlayers")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Requires _MediaEngineSettings to be set. It edits the existing collection in place instead
    ''' of replacing it, so bound controls keep the same instance. Inserts and removes always happen
    ''' just before the final 255 entry.
    ''' </summary>
    Private Sub UpdateAllowedPlayers()
        With _AllowedPlayers
            If .Count = 0 Then .Add(New KeyValuePair(Of Integer, String)(255, "the last player"))
            ' VB evaluates the loop bounds once, so it starts at the current Count, which is the
            ' next missing player number. For example, from [last] with 3 players, it inserts
            ' Player 1, 2 and 3 at index Count-1, giving [P1, P2, P3, last].
            For i As Integer = .Count + 1 - 1 To _MediaEngineSettings.NumberPlayers
                .Insert(.Count - 1, New KeyValuePair(Of Integer, String)(i, "Player " & i.ToString))
            Next

            ' Removes surplus players from the end of the player range. For example, with Count 6
            ' ([P1..P5, last]) and 3 players, i runs 5 down to 4, and each pass removes the item
            ' at Count-2, dropping P5 and then P4.
            For i As Integer = .Count - 1 To _MediaEngineSettings.NumberPlayers + 1 Step -1
                .RemoveAt(.Count - 1 - 1)
            Next
        End With
    End Sub

    ''' <summary>
    ''' Acts as an edit/lock toggle. Clicking while locked only unlocks. Clicking while unlocked
    ''' accepts a value from 0 to 32, pushes it through the Value binding explicitly, then locks,
    ''' which rebuilds AllowedPlayers. An empty or out-of-range value shows a warning and leaves the
    ''' box unlocked.
    ''' </summary>
    Private Sub SetNumberPlayersButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles SetNumberPlayersButton.Click
        If Not Me.NumberPlayersLocked Then
            If Not NumberPlayersTextbox.Value.HasValue OrElse Not IsInRange(NumberPlayersTextbox.Value, 0, 32) Then
                System.Windows.MessageBox.Show(String.Format("You must enter a number from 0 to {0}!", 32.ToString), "Set Number of Media Players", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning)
                Exit Sub
            Else
                Dim binding As System.Windows.Data.BindingExpression = NumberPlayersTextbox.GetBindingExpression(Xceed.Wpf.Toolkit.Primitives.UpDownBase(Of Integer?).ValueProperty)
                If binding IsNot Nothing Then
                    binding.UpdateSource()
                End If
            End If
        End If
        Me.NumberPlayersLocked = Not Me.NumberPlayersLocked
    End Sub

    ''' <summary>
    ''' Space is rejected at key-down so it cannot reach the number box; the digit check on text
    ''' input handles everything else.
    ''' </summary>
    Private Sub NumbersOnlyPreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles NumberPlayersTextbox.PreviewKeyDown
        If e.Key = System.Windows.Input.Key.Space Then
            e.Handled = True
        End If
    End Sub

    ' WPF Textbox Prevent Numbers
    ' http://stackoverflow.com/questions/11301754/wpf-textbox-prevent-numbers
    Private Sub NumbersOnlyPreviewTextInput(ByVal sender As Object, ByVal e As System.Windows.Input.TextCompositionEventArgs) Handles NumberPlayersTextbox.PreviewTextInput
        ' Under VB's implicit conversion, only the first character of the composed text is tested.
        If Not Char.IsDigit(e.Text) Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' A paste goes through only when the data has a string form made entirely of ASCII digits 0-9.
    ''' An empty string fails the one-or-more pattern, and data with no string form is cancelled
    ''' outright.
    ''' </summary>
    Private Sub NumbersOnly_Pasting(ByVal sender As Object, ByVal e As System.Windows.DataObjectPastingEventArgs)
        If e.DataObject.GetDataPresent(System.Type.GetType("System.String")) Then
            Dim text As String = CStr(e.DataObject.GetData(System.Type.GetType("System.String")))
            Dim regex As New System.Text.RegularExpressions.Regex("^[0-9]+$")
            If Not regex.IsMatch(text) Then
                e.CancelCommand()
            End If
        Else
            e.CancelCommand()
        End If
    End Sub
    Private Sub SetPlayersToSrmColorsButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles SetPlayersToSrmColorsButton.Click
        Me._MediaEngineSettings.SetPlayersToSrmColours()
    End Sub

    Private Sub AssignDevicesNowButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles AssignDevicesNowButton.Click
        ' The device rows are rebuilt only when auto-setup reports True. A rebuild re-reads IDs
        ' from the settings, replacing any unsaved choices made in the rows.
        If Me._MediaEngineSettings.AutoSetupDevices(False) Then Me.SetupOtherMediaDevices()
    End Sub

    ''' <summary>
    ''' Constructor options. RemotePlayers left Nothing means a local engine. A MaximumNumberPlayers
    ''' of zero or less means the settings' default player limits are used.
    ''' </summary>
    Public Class SettingsWindowParams
        Public Flags As DisplaySettingsFlags = DisplaySettingsFlags.Normal
        Public RemotePlayers As ObservableDictionary(Of Integer, PlayerSettings) = Nothing
        Public RemotePlayerOrders As PlayerOrdersSettings = Nothing
        Public MinimumNumberPlayers As Integer = -1
        Public MaximumNumberPlayers As Integer = -1
        Public ShowSSDebugSettings As Boolean = True
    End Class

    <Flags>
    Public Enum DisplaySettingsFlags As Integer
        Normal = 0
    End Enum

    ''' <summary>
    ''' One editable row for an audio device used outside the players. The private parameterless
    ''' constructor forces every instance to be created with a device type. DeviceId is the value
    ''' copied back into the settings on OK.
    ''' </summary>
    Public Class OtherMediaDevice
        Public Enum OtherDeviceTypeEnum As Integer
            Record
            Edit
            SegEditPlayback
            SegEditRecord
        End Enum
        Private Sub New()
        End Sub
        Public Sub New(otherDeviceType As OtherDeviceTypeEnum)
            Me.DeviceType = otherDeviceType
        End Sub
        Public Property DeviceType As OtherDeviceTypeEnum
        Public Property Caption As String
        Public Property DeviceId As Integer
        Public Property AllowedAudioDevices As List(Of MediaDevice)
    End Class

    Private _OtherMediaDevices = New ObservableCollection(Of OtherMediaDevice)
    Public Property OtherMediaDevices() As ObservableCollection(Of OtherMediaDevice)
        Get
            Return _OtherMediaDevices
        End Get
        Set(ByVal value As ObservableCollection(Of OtherMediaDevice))
            If _OtherMediaDevices Is Nothing OrElse Not _OtherMediaDevices.Equals(value) Then
                _OtherMediaDevices = value
                NotifyPropertyChanged("OtherMediaDevices")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Clears the existing collection in place and adds four rows in this order: Edit, SegEdit
    ''' Playback, SegEdit Record, Record. The first two offer the WaveOut list held in
    ''' AllowedAudioDevices. The last two share a caption-sorted wave-in list, which stays Nothing
    ''' if the lookup returns Nothing. If no settings are set, the collection is left empty.
    ''' </summary>
    Private Sub SetupOtherMediaDevices()
        _OtherMediaDevices.Clear()

        If Me._MediaEngineSettings IsNot Nothing Then
            _OtherMediaDevices.Add(New OtherMediaDevice(OtherMediaDevice.OtherDeviceTypeEnum.Edit) With {.Caption = "Edit Audio Device",
                                                      .DeviceId = Me._MediaEngineSettings.MediaDevices.EditAudio, .AllowedAudioDevices = Me.AllowedAudioDevices})

            _OtherMediaDevices.Add(New OtherMediaDevice(OtherMediaDevice.OtherDeviceTypeEnum.SegEditPlayback) With {.Caption = "SegEdit Playback Device",
                                                  .DeviceId = Me._MediaEngineSettings.MediaDevices.SegEditPlaybackAudio, .AllowedAudioDevices = Me.AllowedAudioDevices})


            Dim segedit_available As List(Of MediaDevice) = GetAllWaveInDevices(True)
            If segedit_available IsNot Nothing Then segedit_available = segedit_available.OrderBy(Function(a) a.Caption).ToList()

            _OtherMediaDevices.Add(New OtherMediaDevice(OtherMediaDevice.OtherDeviceTypeEnum.SegEditRecord) With {.Caption = "SegEdit Recording Device",
                       .DeviceId = Me._MediaEngineSettings.MediaDevices.SegEditRecordAudio, .AllowedAudioDevices = segedit_available})

            _OtherMediaDevices.Add(New OtherMediaDevice(OtherMediaDevice.OtherDeviceTypeEnum.Record) With {.Caption = "Recording Audio Device",
                           .DeviceId = Me._MediaEngineSettings.MediaDevices.RecordAudio, .AllowedAudioDevices = segedit_available})

        End If

    End Sub
    Public Property DisplaySmoothStreamSettingsCommand As DelegateCommand =
        (New DelegateCommand(New Action(AddressOf ExecuteDisplaySmoothStreamSettings),
                             New Func(Of Boolean)(AddressOf CanExecuteDisplaySmoothStreamSettings)))
    Private Sub ExecuteDisplaySmoothStreamSettings()
        With Me._MediaEngineSettings
        End With
    End Sub

    Private Function CanExecuteDisplaySmoothStreamSettings() As Boolean
        Return True
    End Function

    Private _SmoothStreamDebug As ObservableCollection(Of KeyValuePair(Of SmoothStreamDebugMode, String))

    ''' <summary>
    ''' Built on first read with three choices pairing each debug mode with its caption; later reads
    ''' return the same collection.
    ''' </summary>
    Property SmoothStreamDebug() As ObservableCollection(Of KeyValuePair(Of SmoothStreamDebugMode, String))
        Get
            If Me._SmoothStreamDebug Is Nothing Then
                Me._SmoothStreamDebug = New ObservableCollection(Of KeyValuePair(Of SmoothStreamDebugMode, String))() From
                {
                    New KeyValuePair(Of SmoothStreamDebugMode, String)(SmoothStreamDebugMode.Off, "Off"),
                    New KeyValuePair(Of SmoothStreamDebugMode, String)(SmoothStreamDebugMode.Normal, "Normal logging"),
                    New KeyValuePair(Of SmoothStreamDebugMode, String)(SmoothStreamDebugMode.Maximum, "Maximum logging")
              }
            End If
            Return Me._SmoothStreamDebug
        End Get

        Set(ByVal value As ObservableCollection(Of KeyValuePair(Of SmoothStreamDebugMode, String)))
            If Me._SmoothStreamDebug Is Nothing OrElse Not Me._SmoothStreamDebug.Equals(value) Then
                Me._SmoothStreamDebug = value
                Me.NotifyPropertyChanged("SmoothStreamDebug")
            End If
        End Set
    End Property
    Private _SMXVersion As AudioPlayer.SmxVersionEnum
    Public Property SMXVersion() As AudioPlayer.SmxVersionEnum
        Get
            Return Me._SMXVersion
        End Get
        Set(ByVal value As AudioPlayer.SmxVersionEnum)
            If Not Me._SMXVersion.Equals(value) Then
                Me._SMXVersion = value
                Me.NotifyPropertyChanged("SMXVersion")
            End If
        End Set
    End Property

    ' ReSharper disable once InconsistentNaming
    Private ReadOnly _WindowWatcher = New WindowWatcher(Me)

End Class
