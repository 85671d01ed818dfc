Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' Base of the QNXT audio engine (QAE) that plays a station's log: the station, database, log
''' and on-air control it works with, its state and its active items, and the log's change
''' events, which it hands on to the engine's handlers.
''' </summary>
Public MustInherit Class QaeBase
    Implements INotifyPropertyChanged

#Region "Nested types"

    ''' <summary>
    ''' An item of the QAE; a handler of a Preview… event may Cancel what is about to happen.
    ''' </summary>
    Public Class QaeItemEventArgs
        Inherits EventArgs

        Public ReadOnly Property Item As QaeBaseItem
        Public Property Cancel As Boolean

        Public Sub New(qaeItem As QaeBaseItem)
            Me.Item = qaeItem
        End Sub
    End Class

    ''' <summary>
    ''' How an item is taken out of the QAE's list
    ''' </summary>
    Public Enum DumpTypeEnum
        ''' <summary>Skip the item: it stays in the log, marked dropped</summary>
        Drop = 0
        ''' <summary>Delete the item from the log (it can be restored)</summary>
        SoftDelete = 1
    End Enum

    ''' <summary>
    ''' The played position of an item, as sent to remote views of the QAE
    ''' </summary>
    <DataContract>
    Public Class QaeItemPositionUpdate
        <DataMember> Public Property PlayedTime As TimeSpan
        <DataMember> Public Property RemainingTimeOverall As TimeSpan
        <DataMember> Public Property EffectiveRemainingTime As TimeSpan
        <DataMember> Public Property PercentPlayed As Double
        <DataMember> Public Property OverallPercentPlayed As Double
        <DataMember> Public Property CurrentSection As MediaPlayerState.CurrentSectionEnum
        <DataMember> Public Property SectionPercentPlayed As Double
        <DataMember> Public Property WarningSeconds As Integer

        Public Sub New()
        End Sub

        Public Sub New(item As QaeBaseItem)
            With item
                PlayedTime = .PlayedTime
                RemainingTimeOverall = .RemainingTimeOverall
                EffectiveRemainingTime = .EffectiveRemainingTime
                PercentPlayed = .PercentPlayed
                OverallPercentPlayed = .OverallPercentPlayed
                CurrentSection = .CurrentSection
                SectionPercentPlayed = .SectionPercentPlayed
                WarningSeconds = .WarningSeconds
            End With
        End Sub

        ''' <summary>
        ''' Shows this position on a (remote copy of an) item
        ''' </summary>
        Public Sub ApplyTo(item As QaeBaseItem)
            item.SetPlayedPositions(PlayedTime, EffectiveRemainingTime, RemainingTimeOverall, CurrentSection, SectionPercentPlayed, WarningSeconds)
        End Sub
    End Class

#End Region

#Region "Constructors"

    Protected Sub New()
        Me.New(False)
    End Sub

    ''' <param name="isSegEditMode">The engine runs a segue editor's items: it plays a copy of the
    ''' log and writes nothing back</param>
    Protected Sub New(isSegEditMode As Boolean)
        SegEditMode = isSegEditMode
        _QaeState = New QaeState()
        _ActiveItems = New QaeItems()
    End Sub

#End Region

#Region "Property changes"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#End Region

#Region "Properties"

    Public ReadOnly Property SegEditMode As Boolean

    Protected ReadOnly Property MetricsWatcher As New Metrics.ObjectWatcher(Me)

    Protected _QaeState As QaeState
    Public ReadOnly Property QaeState As QaeState
        Get
            Return _QaeState
        End Get
    End Property

    ''' <summary>
    ''' True while the engine is being started (QaeState.IsStarting)
    ''' </summary>
    Public ReadOnly Property IsStarting As Boolean
        Get
            Return _QaeState IsNot Nothing AndAlso _QaeState.IsStarting
        End Get
    End Property

    Protected WithEvents _ActiveItems As QaeItems
    Public ReadOnly Property ActiveItems As QaeItems
        Get
            Return _ActiveItems
        End Get
    End Property

    Protected _StationId As Integer
    Public Property StationId As Integer
        Get
            Return _StationId
        End Get
        Set(value As Integer)
            If Not _StationId.Equals(value) Then
                _StationId = value
                NotifyPropertyChanged(NameOf(StationId))
            End If
        End Set
    End Property

    Protected _MyriadDatabase As MyriadDatabaseBase
    Public Property MyriadDatabase As MyriadDatabaseBase
        Get
            Return _MyriadDatabase
        End Get
        Set(value As MyriadDatabaseBase)
            If _MyriadDatabase IsNot value Then
                _MyriadDatabase = value
                NotifyPropertyChanged(NameOf(MyriadDatabase))
            End If
        End Set
    End Property

    Protected WithEvents _Log As ILog
    Private WithEvents _FullLog As MyriadLog

    ''' <summary>
    ''' The station's log the engine plays
    ''' </summary>
    Public Property Log As ILog
        Get
            Return _Log
        End Get
        Set(value As ILog)
            If _Log IsNot value Then
                _Log = value
                _FullLog = TryCast(value, MyriadLog)
                NotifyPropertyChanged(NameOf(Log))
                NotifyPropertyChanged(NameOf(FullLog))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The log when it is a database log (Nothing for a remote or edited copy)
    ''' </summary>
    Public ReadOnly Property FullLog As MyriadLog
        Get
            Return _FullLog
        End Get
    End Property

    Protected _OnAirControl As OnAirControl
    Public Property OnAirControl As OnAirControl
        Get
            Return _OnAirControl
        End Get
        Set(value As OnAirControl)
            If _OnAirControl IsNot value Then
                _OnAirControl = value
                NotifyPropertyChanged(NameOf(OnAirControl))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Watches the log rows of the active items; a change refreshes them
    ''' </summary>
    Protected _DatabaseNotification As SqlNotification

#End Region

#Region "Events"

    ''' <summary>
    ''' The log item of an active item was changed and taken by the item
    ''' </summary>
    Public Event ActiveItemLogItemUpdatedEvent(sender As QnxtAudioEngine, e As QaeItemEventArgs)

    Protected Sub TriggerActiveItemLogItemUpdatedEvent(sender As QnxtAudioEngine, e As QaeItemEventArgs)
        RaiseEvent ActiveItemLogItemUpdatedEvent(sender, e)
    End Sub

#End Region

#Region "Log events"

    Protected Overridable Sub PreviewHourStartTimesUpdatedHandler(sender As MyriadLog, e As MyriadLog.HourStartTimesUpdatedEventArgs)
    End Sub

    Protected Overridable Sub HourStartTimesUpdatedHandler(sender As MyriadLog, e As MyriadLog.HourStartTimesUpdatedEventArgs)
    End Sub

    Protected Overridable Sub LogHoursChangedHandler(sender As ILog, starthourutc As Date, endhourutc As Date, changetype As ILog.HoursChangeTypeEnum)
    End Sub

    Private Sub _FullLog_PreviewHourStartTimesUpdated(sender As MyriadLog, e As MyriadLog.HourStartTimesUpdatedEventArgs) Handles _FullLog.PreviewHourStartTimesUpdated
        PreviewHourStartTimesUpdatedHandler(sender, e)
    End Sub

    Private Sub _FullLog_HourStartTimesUpdated(sender As MyriadLog, e As MyriadLog.HourStartTimesUpdatedEventArgs) Handles _FullLog.HourStartTimesUpdated
        HourStartTimesUpdatedHandler(sender, e)
    End Sub

    Private Sub _Log_HoursChangedEvent(sender As ILog, startHourUtc As Date, endHourUtc As Date, changeType As ILog.HoursChangeTypeEnum) Handles _Log.HoursChangedEvent
        LogHoursChangedHandler(sender, startHourUtc, endHourUtc, changeType)
    End Sub

#End Region

#Region "Completing items"

    ''' <summary>
    ''' Fades out every item still playing out after leaving the air (the station's Go fade when
    ''' no duration is given)
    ''' </summary>
    Public MustOverride Sub FadeAllCompletingItems(duration As TimeSpan?)
    Public MustOverride Sub CloseAllCompletingItems()

#End Region

#Region "Debug trace"

    Protected Sub DbgEnter(info As String, Optional mode As DebugMode = DebugMode.Normal, <System.Runtime.CompilerServices.CallerMemberName> Optional method As String = "")
        ___BRDebug.EnterMethod2(mode, $"(StationId:{_StationId}) {info}", method)
    End Sub

    Protected Sub DbgExit(Optional info As String = "", Optional mode As DebugMode = DebugMode.Normal, <System.Runtime.CompilerServices.CallerMemberName> Optional method As String = "")
        ___BRDebug.ExitMethod2(mode, $"(StationId:{_StationId}) {info}", method)
    End Sub

#End Region

End Class
