' Shows a station's playout log as a WPF tile and keeps the tile bound to one database and one
' station at a time. Setting the database drives the station setter, and the station setter loads
' that station's shared playout log and its StationInfo, so both follow any change of either.
' LockToStationId, when zero or above, overrides whatever station is requested. Settable
' properties raise PropertyChanged only when their value really changes, while the dependency
' properties carry display options. The remaining fields hold state for commands, display refresh,
' selection, scrolling and jogging.
#Region " Option Statements "

Option Explicit On
Option Strict On
Option Infer On

#End Region

#Region " Imports "

Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.DbCoreShared
Imports GaldeLio.MyriadDatabaseCore5.Stations
Imports GaldeLio.MyriadMediaEngineCore5
Imports DevComponents.WpfRibbon
Imports GongSolutions.Wpf.DragDrop
Imports Prism.Commands
Imports PlayoutCoreShared

#End Region

Partial Public Class LogView : Inherits UserControl : Implements INotifyPropertyChanged, IDragSource, IDropTarget, IViewTileSmartInfoSource, IViewTileDatabase, IViewTileDatabaseBasic, IViewTileStation, IViewTilePlayout, IViewTileEngine, IViewTileQae, IViewTileHardware, IViewTileScheduledLog, IViewTileNotification, IViewTilePreferences, IJogable

#Region " New Events "

#Region " INotifyPropertyChanged (PropertyChangedEvent) "

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Notifies the client that the value of the provided property has changed.
    ''' Call this method once a property value has changed.
    ''' </summary>
    ''' <param name="propName">Name of the property whose value was changed.</param>
    Protected Friend Sub NotifyPropertyChanged(<System.Runtime.CompilerServices.CallerMemberName> Optional ByVal propName As String = "")
        ' Raised on the calling thread; setters here pass explicit names, which must match the
        ' property names exactly for WPF bindings to refresh.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#End Region

#Region " IViewTileMetaData "

    Public ReadOnly Property TileTitle As String Implements IViewTile.TileTitle
        Get
            ' Fixed title, independent of the station shown.
            Return "Station Log"
        End Get
    End Property

#End Region

#Region " IViewTileWithRibbon "

    Public ReadOnly Property HasRibbon As Boolean Implements IViewTile.HasRibbon
        Get
            Return True
        End Get
    End Property

    Private _IsRibbonMinimised As Boolean
    Public Property IsRibbonMinimised As Boolean Implements IViewTile.IsRibbonMinimised
        Get
            Return _IsRibbonMinimised
        End Get
        Set(Value As Boolean)
            ' Skipping equal values means re-assigning the current value raises no
            ' PropertyChanged.
            If Not _IsRibbonMinimised.Equals(Value) Then
                _IsRibbonMinimised = Value
                NotifyPropertyChanged("IsRibbonMinimised")
            End If
        End Set
    End Property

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

    Private _SharedSettings As SharedSettings
    Public Property SharedSettings As SharedSettings Implements IViewTile.SharedSettings
        Get
            Return _SharedSettings
        End Get
        Set(Value As SharedSettings)
            ' The null test comes first so Equals is never called on Nothing; while the field is
            ' Nothing, any assignment, even Nothing, raises the notification.
            If _SharedSettings Is Nothing OrElse Not _SharedSettings.Equals(Value) Then
                _SharedSettings = Value
                NotifyPropertyChanged("SharedSettings")
            End If
        End Set
    End Property

#End Region

#Region " IViewTileDatabase"

    ''' <summary>
    ''' Typed as the basic database so both basic and full databases fit; the full-database view is
    ''' derived from this same field.
    ''' </summary>
    Private WithEvents _MyriadDatabaseBasic As MyriadDatabaseBase

    Public Property MyriadDatabaseBasic As MyriadDatabaseBase Implements IViewTileDatabaseBasic.MyriadDatabaseBasic
        Get
            Return _MyriadDatabaseBasic
        End Get
        Set(value As MyriadDatabaseBase)
            ' Reference comparison, so handing in the same instance again does nothing at all.
            If value IsNot _MyriadDatabaseBasic Then
                ' The on-air controller handler is detached from the old log before the database
                ' changes; this happens only when the current log is a MyriadLog.
                If _Log IsNot Nothing And TypeOf _Log Is MyriadLog Then
                    RemoveHandler DirectCast(_Log, MyriadLog).OnAirControl.IsControllerChangedEvent, AddressOf OnAirControllerChangedEventHandler
                End If
                _MyriadDatabaseBasic = value
                If _MyriadDatabaseBasic IsNot Nothing Then
                    If TypeOf _MyriadDatabaseBasic Is MyriadDatabase Then
                        ' The SQL notification object is built only for a full MyriadDatabase,
                        ' from its connection string; other database kinds leave the field as it
                        ' was.
                        _DatabaseNotification = New SqlNotification("LogView", DirectCast(_MyriadDatabaseBasic, MyriadDatabase).GetDatabaseConnectionString(), 65, False)
                    End If
                    ' Forces a reload: the StationId setter acts only when the id differs, so
                    ' parking the internal id at -1 makes re-assigning the same id count as a
                    ' change. Example: with internal id 3, it becomes -1, then StationId = 3
                    ' differs and fetches station 3's log from the new database.
                    Dim currentStationId As Int32 = _InternalStationId
                    _InternalStationId = -1
                    StationId = currentStationId
                Else
                    ' With no database, the log, notification and station are all cleared;
                    ' StationId = -1 also empties StationInfo and LastTrashedLogItem unless the id
                    ' was already -1.
                    Log = Nothing
                    _DatabaseNotification = Nothing
                    StationId = -1
                End If
                ' Both names are raised because MyriadDatabase is only a typed view of the same
                ' field.
                NotifyPropertyChanged("MyriadDatabase")
                NotifyPropertyChanged("MyriadDatabaseBasic")
                ' Command availability depends on the database, so every DelegateCommand
                ' re-queries CanExecute.
                HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)
            End If
        End Set
    End Property

    Public Property MyriadDatabase As MyriadDatabase Implements IViewTileDatabase.MyriadDatabase
        Get
            ' Yields Nothing when the stored database is only a basic one; the setter routes
            ' through MyriadDatabaseBasic so all rebinding happens in one place.
            If TypeOf _MyriadDatabaseBasic Is MyriadDatabase Then
                Return DirectCast(_MyriadDatabaseBasic, MyriadDatabase)
            Else
                Return Nothing
            End If
        End Get
        Set(value As MyriadDatabase)
            MyriadDatabaseBasic = value
        End Set
    End Property

#End Region

#Region " IViewTileStation "

    ''' <summary>
    ''' Zero or above pins the tile to that station; a negative value leaves the station free to
    ''' change.
    ''' </summary>
    Private _LockToStationId As Int32
    Public Property LockToStationId As Int32 Implements IViewTileStation.LockToStationId
        Get
            Return _LockToStationId
        End Get
        Set(Value As Int32)
            If Not _LockToStationId.Equals(Value) Then
                _LockToStationId = Value
                ' The lock is pushed into StationId only when a database is present; without one,
                ' the StationId getter still reports the lock. Setting the lock back to a negative
                ' value keeps the current internal station.
                If _LockToStationId >= 0 And _MyriadDatabaseBasic IsNot Nothing Then
                    StationId = _LockToStationId
                End If
                NotifyPropertyChanged("LockToStationId")
            End If
        End Set
    End Property

    Private _InternalStationId As Int32
    Public Property StationId As Int32 Implements IViewTileStation.StationId
        Get
            ' The lock wins over the internal id. Example: lock 2 with internal id 5 reads as 2.
            If _LockToStationId >= 0 Then
                Return _LockToStationId
            Else
                Return _InternalStationId
            End If
        End Get
        Set(Value As Int32)
            ' With a database and a lock, any requested id is replaced by the lock id; without a
            ' database, the value is stored as given.
            If _MyriadDatabaseBasic IsNot Nothing AndAlso _LockToStationId >= 0 Then
                Value = _LockToStationId
            End If
            If Not _InternalStationId.Equals(Value) Then
                _InternalStationId = Value
                If _InternalStationId >= 0 AndAlso _MyriadDatabaseBasic IsNot Nothing Then
                    ' Fetches the database's shared playout log for this station instead of
                    ' building a separate one.
                    Log = _MyriadDatabaseBasic.GetSharedPlayoutLog(_InternalStationId, False)
                    If MyriadDatabase IsNot Nothing Then
                        Dim foundStationInfo As StationInfo = Nothing
                        ' TryGetValue leaves foundStationInfo as Nothing when the station is
                        ' unknown, so StationInfo is cleared rather than left stale.
                        MyriadDatabase.Stations.TryGetValue(StationId, foundStationInfo)
                        StationInfo = foundStationInfo
                    End If
                Else
                    ' A negative id or a missing database clears both the log and the station
                    ' info.
                    Log = Nothing
                    StationInfo = Nothing
                End If
                ' Reset on every station change, so an item trashed from one station's log is not
                ' kept once another station's log is shown.
                LastTrashedLogItem = Nothing
                NotifyPropertyChanged("StationId")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only stored and notified here; nothing in this code ties it to StationId.
    ''' </summary>
    Private _AttributesStationId As Int32
    Public Property AttributesStationId As Int32 Implements IViewTileStation.AttributesStationId
        Get
            Return _AttributesStationId
        End Get
        Set(Value As Int32)
            If Not _AttributesStationId.Equals(Value) Then
                _AttributesStationId = Value
                NotifyPropertyChanged("AttributesStationId")
            End If
        End Set
    End Property

#End Region

#Region " IViewTileQae "

    Private _QaeAutoTrimInProgress As Boolean

#End Region

#End Region

#Region " Event Handlers "

    ' The element fields (ribbon, mode buttons, add-item drop-down, double-height box, Now and bin
    ' buttons, the rows and the scroll borders) come from LogView.xaml's names.

#Region " Attached Properties "

#Region " RemoteMode "

    ''' <summary>
    ''' Defaults to False; the registration name must match the CLR wrapper below for XAML bindings.
    ''' </summary>
    Public Shared ReadOnly RemoteModeProperty As DependencyProperty = DependencyProperty.Register("RemoteMode",
                                                            GetType(Boolean),
                                                            GetType(LogView),
                                                            New PropertyMetadata(False))

    Public Property RemoteMode As Boolean
        Get
            ' Dependency properties may only be read on their dispatcher's thread, so off-thread
            ' reads are marshalled with a blocking Dispatcher.Invoke. The setter has no such
            ' marshalling and must run on the UI thread.
            If Me.CheckAccess Then
                Return CBool(GetValue(RemoteModeProperty))
            Else
                Return CBool(Dispatcher.Invoke(Function()
                                                   Return GetValue(RemoteModeProperty)
                                               End Function))
            End If
        End Get
        Set(value As Boolean)
            SetValue(RemoteModeProperty, value)
        End Set
    End Property

    Public Shared ReadOnly IsRibbonCompactModeProperty As DependencyProperty = DependencyProperty.Register("IsRibbonCompactMode",
                                                            GetType(Boolean),
                                                            GetType(LogView),
                                                            New PropertyMetadata(False))


    ''' <summary>
    ''' Unlike RemoteMode, this getter does no thread check, so it must be read on the UI thread.
    ''' </summary>
    Public Property IsRibbonCompactMode As Boolean
        Get
            Return CBool(GetValue(IsRibbonCompactModeProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsRibbonCompactModeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Defaults to True, so SmartInfo is on unless turned off.
    ''' </summary>
    Public Shared ReadOnly SmartInfoEnabledProperty As DependencyProperty = DependencyProperty.Register("SmartInfoEnabled",
                                                                                                    GetType(Boolean),
                                                                                                    GetType(LogView),
                                                                                                    New PropertyMetadata(True))

    Public Property SmartInfoEnabled As Boolean
        Get
            Return CBool(GetValue(SmartInfoEnabledProperty))
        End Get
        Set(value As Boolean)
            SetValue(SmartInfoEnabledProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Defaults to True.
    ''' </summary>
    Public Shared ReadOnly AutoJumpToNowOnStartupProperty As DependencyProperty = DependencyProperty.Register("AutoJumpToNowOnStartup",
                                                      GetType(Boolean),
                                                      GetType(LogView),
                                                      New PropertyMetadata(True))

    Public Property AutoJumpToNowOnStartup As Boolean
        Get
            Return CBool(GetValue(AutoJumpToNowOnStartupProperty))
        End Get
        Set(value As Boolean)
            SetValue(AutoJumpToNowOnStartupProperty, value)
        End Set
    End Property

#End Region

#End Region

#Region " IViewTileSmartInfo "

    ''' <summary>
    ''' Always False for this tile.
    ''' </summary>
    Public ReadOnly Property ShowInternalFeatures As Boolean
        Get
            Return False
        End Get
    End Property

#Region " Property SmartInfoEngineId "

#End Region

#End Region

#Region " IViewTileHardware "

#End Region

#Region " IViewTileScheduledLog "

    Private _IsTileStarted As Boolean

#End Region


#Region " IViewTileNotification "

    Private _SendHighlitItemNotifications As Boolean

#End Region

#Region " IViewTileEventSubscriber "

#End Region

#Region " Stations "

#End Region

#Region " Log "

    ''' <summary>
    ''' Holds the current station's playout log; it is replaced through the Log property whenever
    ''' the station or the database changes.
    ''' </summary>
    Private WithEvents _Log As ILog

#End Region

#Region " CurrentSequence "

    ''' <summary>
    ''' A Dim at class level declares a Private field.
    ''' </summary>
    Dim _CurrentSequenceLogDisplayItemsLock As Object
    Private _CurrentSequenceLogDisplayItems As LogItems
    Private _LastSelectedItemSequence As LogItemSequence
    Private _FirstHourUtc As Date
    Private _LastHourUtc As Date
    Private _BaseLogItemSequence As LogItemSequence
    Private _NumberItemsToDisplay As Int32
    ''' <summary>
    ''' ReadOnly, so it can be assigned only in its declaration or a constructor, and the same
    ''' semaphore serves the tile's whole lifetime.
    ''' </summary>
    Private ReadOnly _DisplayUpdateSemaphore As SemaphoreSlim
    Private _RefreshDisplayTask As Task(Of Boolean)
    ''' <summary>
    ''' Lets a running display refresh be signalled to stop; a CancellationTokenSource cannot be
    ''' reset once cancelled, so each new refresh needs a fresh source.
    ''' </summary>
    Private _RefreshDisplayCancelSource As CancellationTokenSource

#End Region

#End Region

#Region " Commands "

#Region " Tile "

    Private _RunScheduleWarningsReportCommand As DelegateCommand
    Private _RunScheduleSummaryReportCommand As DelegateCommand
    Private _RunScheduleDiscrepanciesReportCommand As DelegateCommand
    Private _RunTestedLogItemsReportCommand As DelegateCommand(Of LogItemViewModel)
    Private _JumpToNowInProgress As Boolean
    Private _IsScrolling As Boolean
    Private _DisplayItemInfoCommand As DelegateCommand(Of QaeLogItemViewModel)
    Private _EditItemCommand As DelegateCommand(Of QaeLogItemViewModel)
    ''' <summary>
    ''' Prism's generic DelegateCommand needs a reference type or a Nullable type argument, so enum
    ''' parameters are declared nullable and may arrive as Nothing.
    ''' </summary>
    Private _ToggleHighlitItemFlagsCommand As DelegateCommand(Of LogItemFlagsEnum?)
    Private _ToggleItemLockedCommand As DelegateCommand(Of QaeLogItemViewModel)
    Private _PreviewItemCommand As DelegateCommand(Of QuickPlayMediaModeEnum?)
    Private _PlayLogItemCommand As DelegateCommand(Of QuickPlayMediaModeEnum?)
    Private _CueLogItemCommand As DelegateCommand(Of QuickPlayMediaModeEnum?)
    Private _SegEditCommand As DelegateCommand(Of QaeLogItemViewModel)
    Private _DeleteItemCommand As DelegateCommand(Of QaeLogItemViewModel)
    Private _SoftDeleteRestoreItemCommand As DelegateCommand(Of QaeLogItemViewModel)
    Private _ReplaceItemCommand As DelegateCommand(Of QaeLogItemViewModel)
    Private _AddNewItemCommand As DelegateCommand(Of MyriadItemTypes?)
    Private _FillHourRangeInLogCommand As DelegateCommand
    Private _ImportHourIntoLogCommand As DelegateCommand
    Private _ImportEntireLogFileIntoLogCommand As DelegateCommand
    Private _ScheduleAdvertsIntoLogCommand As DelegateCommand
    Private _RemoveAdvertsFromLogCommand As DelegateCommand
    Private _MixdownHourToFileCommand As DelegateCommand
    Private _MixdownHourToMediaItemCommand As DelegateCommand
    Private _ExportHourToFileCommand As DelegateCommand
    Private _SendToHindenburgCommand As DelegateCommand
    Private _RemoveHoursFromLogCommand As DelegateCommand
    Private _PrintLogCommand As DelegateCommand
    Private _PrintSelectedHourCommand As DelegateCommand(Of QaeLogItemViewModel)
    Private _ChangeHourModeCommand As DelegateCommand(Of QaeModeEnum?)
    Private _RefreshHourTimingCommand As DelegateCommand(Of QaeLogItemViewModel)
    Private _PreCalculateHourTimingCommand As DelegateCommand(Of QaeLogItemViewModel)
    Private _ChangeRestOfHourChainTypeCommand As DelegateCommand(Of LogItemChainTypeEnum?)

#End Region

#Region " ItemNav "

#End Region

#Region " LogScroller "

#End Region

#End Region

#Region " Properties "

    ''' <summary>
    ''' Assigned when a full MyriadDatabase is set and cleared when the database is removed.
    ''' </summary>
    Private WithEvents _DatabaseNotification As SqlNotification

#Region " AutoFollowPlayback "

    ''' <summary>
    ''' Class-level Dim fields, Private like the others.
    ''' </summary>
    Dim _IsFollowingPlayback As Boolean
    Dim _LastUserActivityUtc As Date
    Dim _SecondsUntilAutoHome As Int32

#End Region

#Region " LogScroller "

    Private _IsValidDragOverActive As Boolean
    Private _LogScrollTimerAction As LogScrollTimerActionEnum

#End Region

#Region " Selection "

    Private _TilePreferences As LogTilePreferences

    Private _SelectionMode As LogItemSelectedEnum
    Private _SelectionStartItemSequence As LogItemSequence
    Private _SelectionEndItemSequence As LogItemSequence

    Private _ClearClipboardCommand As DelegateCommand
    Private _ClearSelectionCommand As DelegateCommand
    Private _CopyItemsCommand As DelegateCommand(Of QaeLogItemViewModel)
    Private _CutItemsCommand As DelegateCommand(Of QaeLogItemViewModel)
    Private _PasteItemsCommand As DelegateCommand(Of QaeLogItemViewModel)
    Private _IsSwapModeActive As Boolean
    Private _SwapItemCommand As DelegateCommand(Of QaeLogItemViewModel)

#End Region

#Region " Jog "

    ''' <summary>
    ''' ReadOnly, so it is set only in a declaration or a constructor and is never swapped for
    ''' another instance.
    ''' </summary>
    Private ReadOnly _JogSemaphore As SemaphoreSlim

#End Region

#End Region

End Class
