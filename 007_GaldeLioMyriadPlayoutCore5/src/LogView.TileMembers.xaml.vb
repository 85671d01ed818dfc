' Hosts a playout log view as a configurable tile and keeps its bindings in step with the attached
' log. Assigning Log moves the subscription to the on-air controller change event from the old log
' to the new one. When that event fires, the handler refreshes highlit-hour editability and
' command availability on the UI thread. SetXml and GetXml read and write the same three settings,
' and StopTile stops the auto-follow timer and forgets the last trashed item.
Option Strict On
Option Explicit On
Imports System.Data.SqlClient
Imports GaldeLio.MyriadCore5
Imports GaldeLio.Common5.Core
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports Prism.Commands
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports GaldeLio.Common5
Imports GaldeLio.MyriadPlayoutCore5.Hardware
Imports System.Threading
Imports GaldeLio.Common5.XmlFn
Imports GongSolutions.Wpf.DragDrop
Imports System.Xml.Linq
Imports GaldeLio.Common5.Metrics
Imports System.Windows.Markup

Partial Public Class LogView
    Inherits UserControl
    Implements INotifyPropertyChanged
    Implements IDragSource
    Implements IDropTarget
    Implements IViewTileSmartInfoSource
    Implements IViewTileDatabase
    Implements IViewTileDatabaseBasic
    Implements IViewTileStation
    Implements IViewTilePlayout
    Implements IViewTileEngine
    Implements IViewTileQae
    Implements IViewTileHardware
    Implements IViewTileScheduledLog
    Implements IViewTileNotification
    Implements IViewTilePreferences
    Implements IJogable


    ''' <summary>
    ''' The event may be raised off the UI thread, so the work is queued on the dispatcher with
    ''' InvokeAsync; a Nothing sender is ignored and nothing is refreshed.
    ''' </summary>
    Private Sub OnAirControllerChangedEventHandler(sender As OnAirControl)
        If sender IsNot Nothing Then
            Dispatcher.InvokeAsync(Sub()
                                       NotifyPropertyChanged(NameOf(IsHighlitHourEditable))

                                       ' Runs after the property notification so commands are
                                       ' re-evaluated once the controller change is visible to
                                       ' bindings.
                                       HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)
                                   End Sub)
        End If
    End Sub


    Public Property Log As ILog Implements IViewTilePlayout.Log
        Get
            Return _Log
        End Get
        Private Set(value As ILog)
            ' Only a MyriadLog exposes OnAirControl, so other ILog types are neither unsubscribed
            ' nor subscribed. Detaching from the old log first stops its controller changes from
            ' reaching this view after it is replaced.
            If _Log IsNot Nothing And TypeOf _Log Is MyriadLog Then
                RemoveHandler DirectCast(_Log, MyriadLog).OnAirControl.IsControllerChangedEvent, AddressOf OnAirControllerChangedEventHandler
            End If

            _Log = value

            ' Attaches to the new log only after _Log has been assigned, so the handler always
            ' belongs to the current log.
            If _Log IsNot Nothing And TypeOf _Log Is MyriadLog Then
                AddHandler DirectCast(_Log, MyriadLog).OnAirControl.IsControllerChangedEvent, AddressOf OnAirControllerChangedEventHandler
            End If

            ' HasLog is derived from _Log, so both names are raised whenever the log changes.
            NotifyPropertyChanged(NameOf(Log))
            NotifyPropertyChanged(NameOf(HasLog))
        End Set
    End Property

    Public ReadOnly Property HasLog As Boolean
        Get
            Return _Log IsNot Nothing
        End Get
    End Property

    Private _StationInfo As StationInfo
    Public Property StationInfo As StationInfo Implements IViewTilePlayout.StationInfo
        Get
            Return _StationInfo
        End Get
        Set(value As StationInfo)
            ' Equals skips redundant notifications; while _StationInfo is Nothing the value is
            ' always assigned and announced, even when it is Nothing too.
            If _StationInfo Is Nothing OrElse Not _StationInfo.Equals(value) Then
                _StationInfo = value
                NotifyPropertyChanged(NameOf(StationInfo))
            End If
        End Set
    End Property

    Public Property FavouritesModel As FavouritesModel

    Public Property HardwareManager As HardwareManager Implements IViewTileHardware.HardwareManager

    Public Property AppCallback As IAppCallback Implements IViewTileDatabase.AppCallback,
                                                           IViewTileDatabaseBasic.AppCallback

    Private WithEvents _CurrentUser As MyriadUser

    Public Property CurrentUser As MyriadUser Implements IViewTile.CurrentUser
        Get
            Return _CurrentUser
        End Get
        Set(value As MyriadUser)
            ' Compares references, so an equal but distinct user object still replaces the current
            ' one and raises a notification.
            If value IsNot _CurrentUser Then
                _CurrentUser = value
                NotifyPropertyChanged(NameOf(CurrentUser))
            End If
        End Set
    End Property

    Public Sub ProcessUserLoggingOut() Implements IViewTile.ProcessUserLoggingOut

    End Sub

    Public Property MediaEngine As GaldeLio.MyriadMediaEngineCore5.MediaEngine Implements IViewTileEngine.MediaEngine
    ''' <summary>
    ''' A common mediaList for logitems to add their media item to
    ''' </summary>
    Public Property PadMediaList As MediaList Implements IViewTileEngine.PadMediaList

    ''' <summary>
    ''' Id of the Engine that contains a SmartInfoDisplay from which we can call
    ''' ... i.e. to display info about a Myriad Item in a SmartInfoDisplay
    ''' </summary>
    Public Property SmartInfoEngineId As Integer Implements IViewTileSmartInfoSource.SmartInfoEngineId

    Event DisplaySmartInfoEvent As IViewTileSmartInfoSource.DisplaySmartInfoEventHandler Implements IViewTileSmartInfoSource.DisplaySmartInfo
    Public Event DisplayItemInfo As IViewTileSmartInfoSource.DisplayItemInfoEventHandler Implements IViewTileSmartInfoSource.DisplayItemInfo

    Public Sub RestartTile() Implements IViewTile.RestartTile


    End Sub

    Public Sub StopTile(unloading As Boolean) Implements IViewTile.StopTile

        LastTrashedLogItem = Nothing
        _IsTileStarted = False
        ' The timer may never have been created; any exception from Stop is swallowed so the tile
        ' still finishes stopping.
        If _AutoFollowPlaybackTimer IsNot Nothing Then
            Try
                _AutoFollowPlaybackTimer.Stop()
            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Returns False and leaves the settings unchanged for a Nothing element. Missing keys fall
    ''' back to -1 for the station lock, 0 for the SmartInfo engine and True for highlit item
    ''' notifications.
    ''' </summary>
    Public Function SetXml(x As XElement, layoutBasePath As String) As Boolean Implements IViewTile.SetXml
        If x Is Nothing Then
            Return False
        End If

        LockToStationId = ReadSettingFromXml(Of Integer)(x, "lockToStationId", -1)
        SmartInfoEngineId = ReadXmlValue(Of Integer)(x, "smartInfoEngineId", 0)
        _SendHighlitItemNotifications = ReadXmlValue(Of Boolean)(x, "sendSelectedItemNotifications", True)

        Return True
    End Function

    ''' <summary>
    ''' Writes the same three keys that SetXml reads, under a logViewSettings element, so saved
    ''' settings reload unchanged.
    ''' </summary>
    Public Function GetXml() As XElement Implements IViewTile.GetXml
        Dim retv = New XElement("logViewSettings")
        retv.Add(ToXElement(LockToStationId, "lockToStationId"))
        retv.Add(ToXElement(SmartInfoEngineId, "smartInfoEngineId"))
        retv.Add(ToXElement(_SendHighlitItemNotifications, "sendSelectedItemNotifications"))

        Return retv
    End Function

    ''' <summary>
    ''' Created once per view with this instance and never replaced.
    ''' </summary>
    Public ReadOnly Property MetricsWatcher As ViewWatcher = New ViewWatcher(Me) Implements IViewTileScheduledLog.MetricsWatcher

    Public Sub New()

        InitializeComponent()
        ' Commands are set up after InitializeComponent so the controls built from XAML exist
        ' first.
        InitialiseCommands()

        Dim pl As New PlayoutCoreLicenseChecker

    End Sub

    Private Sub LogView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ___BRDebug.EnterMethod()
        ' WPF bindings format dates and numbers with the element's Language, so this applies the
        ' current thread culture to this view.
        Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
        ___BRDebug.ExitMethod()
    End Sub

End Class
