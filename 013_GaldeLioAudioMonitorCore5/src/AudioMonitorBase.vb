Imports System.ComponentModel
Imports System.Threading
Imports GaldeLio.Multimedia5

''' <summary>
''' Watches the levels of one source and tells when it falls silent: quiet (both channels at or
''' below the threshold) for the settings' silence duration. A source that stops sending levels
''' stays at its last levels, so sources set their levels to zero when they lose their input.
''' </summary>
Public MustInherit Class AudioMonitorBase
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Class SilentChangedEventArgs
        Inherits EventArgs

        Public ReadOnly Property IsSilent As Boolean

        Public Sub New(isSilent As Boolean)
            Me.IsSilent = isSilent
        End Sub
    End Class

    ''' <summary>
    ''' Raised when the source falls silent and when sound returns. Raised on the thread that
    ''' delivered the levels.
    ''' </summary>
    Public Event IsSilentChanged(sender As AudioMonitorBase, e As SilentChangedEventArgs)

    ''' <summary>
    ''' How often silence is checked while no new levels arrive.
    ''' </summary>
    Private Shared ReadOnly CheckInterval As TimeSpan = TimeSpan.FromSeconds(1)

    Private _CheckTimer As Timer
    Private ReadOnly _LevelsLock As New Object
    Private _QuietSinceUtc As Date?

    Public ReadOnly Property Settings As AudioMonitorSettings

    Protected Sub New(settings As AudioMonitorSettings)
        Me.Settings = If(settings, New AudioMonitorSettings)
    End Sub

    Private _Levels As LevelsStructure
    Public ReadOnly Property Levels As LevelsStructure
        Get
            Return _Levels
        End Get
    End Property

    Private _IsSilent As Boolean
    Public ReadOnly Property IsSilent As Boolean
        Get
            Return _IsSilent
        End Get
    End Property

    Private _IsRunning As Boolean
    Public ReadOnly Property IsRunning As Boolean
        Get
            Return _IsRunning
        End Get
    End Property

    Private _IsConnected As Boolean
    Public Property IsConnected As Boolean
        Get
            Return _IsConnected
        End Get
        Protected Set(value As Boolean)
            If Not _IsConnected.Equals(value) Then
                _IsConnected = value
                NotifyPropertyChanged("IsConnected")
            End If
        End Set
    End Property

    Private _ConnectionCaption As String = "Not started"
    ''' <summary>
    ''' What the monitor is connected to, or why it is not.
    ''' </summary>
    Public Property ConnectionCaption As String
        Get
            Return _ConnectionCaption
        End Get
        Protected Set(value As String)
            If _ConnectionCaption Is Nothing OrElse Not _ConnectionCaption.Equals(value) Then
                _ConnectionCaption = value
                NotifyPropertyChanged("ConnectionCaption")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Opens the source and starts watching it. Returns True when already running.
    ''' </summary>
    Public Function Startup() As Boolean
        If _IsRunning Then Return True
        ___BRDebug.Append($"Starting audio monitor on {Settings.Source}", DebugMode.Normal, DebugIndent.None)
        If Not DoStartup() Then Return False
        _IsRunning = True
        _CheckTimer = New Timer(Sub() CheckSilence(Date.UtcNow), Nothing, CheckInterval, CheckInterval)
        Return True
    End Function

    ''' <summary>
    ''' Stops watching and closes the source. A silent monitor stays silent until it is started
    ''' again.
    ''' </summary>
    Public Sub Shutdown()
        If Not _IsRunning Then Return
        _IsRunning = False
        _CheckTimer?.Dispose()
        _CheckTimer = Nothing
        DoShutdown()
        IsConnected = False
        ConnectionCaption = "Stopped"
    End Sub

    Protected MustOverride Function DoStartup() As Boolean
    Protected MustOverride Sub DoShutdown()

    ''' <summary>
    ''' Takes new levels from the source, as of nowUtc.
    ''' </summary>
    Protected Sub UpdateLevels(newLevels As LevelsStructure, nowUtc As Date)
        If Not _Levels.Equals(newLevels) Then
            _Levels = newLevels
            NotifyPropertyChanged("Levels")
        End If
        CheckSilence(nowUtc)
    End Sub

    ''' <summary>
    ''' Quiet levels start the silence clock; loud levels stop it and end any silence. Silence
    ''' begins once the clock has run for the silence duration.
    ''' </summary>
    Private Sub CheckSilence(nowUtc As Date)
        Dim changedTo As Boolean?
        SyncLock _LevelsLock
            If Math.Max(_Levels.LeftLevel, _Levels.RightLevel) > Settings.SilenceThresholdPercent Then
                _QuietSinceUtc = Nothing
                If _IsSilent Then changedTo = False
            Else
                If Not _QuietSinceUtc.HasValue Then _QuietSinceUtc = nowUtc
                If Not _IsSilent AndAlso nowUtc - _QuietSinceUtc.Value >= Settings.SilenceDuration Then changedTo = True
            End If
            If changedTo.HasValue Then _IsSilent = changedTo.Value
        End SyncLock
        If changedTo.HasValue Then
            ___BRDebug.Append($"Audio monitor on {Settings.Source}: {If(changedTo.Value, "silence", "sound returned")}", DebugMode.Normal, DebugIndent.None)
            NotifyPropertyChanged("IsSilent")
            RaiseEvent IsSilentChanged(Me, New SilentChangedEventArgs(changedTo.Value))
        End If
    End Sub

End Class
