' Holds the type declarations of the LogView control's partial class, together with its base class
' and full interface list, which the other partial parts must fulfil. It declares a delegate that
' receives the highlighted QAE log item, plus enums for restart notification mode, log selection
' preservation and the private scroll-timer actions.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports GongSolutions.Wpf.DragDrop
Imports GaldeLio.Common5
Imports GaldeLio.Multimedia5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.DbCoreShared

Partial Public Class LogView
    Inherits UserControl
    Implements INotifyPropertyChanged
    Implements IDragSource, IDropTarget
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


#Region "Messenger Messages"

    ''' <summary>
    ''' Indicates an Item is highlit in the QAE View
    ''' </summary>
    Public Delegate Sub HighlitItemChangedEventEventHandler(qaeLogItemViewModel As QaeLogItemViewModel)

    ''' <summary>
    ''' Disabled is the first member and therefore the enum's default value (0).
    ''' </summary>
    Public Enum RestartNotificationEnum
        Disabled
        Instant
        Delayed
    End Enum

    Public Enum PreserveLogViewSelection
        ''' <summary>
        ''' Every member is negative, so none of them equals a zero-based list position.
        ''' </summary>
        ResetToFirst = -1
        PreserveIndex = -2
        PreserveSequence = -3
        DontSelect = -4
    End Enum

#End Region

#Region "Private Elements"
    ''' <summary>
    ''' Being private, these scroll-timer actions can only be used inside LogView.
    ''' </summary>
    Private Enum LogScrollTimerActionEnum
        None
        Disable
        ScrollUp
        ScrollDown
    End Enum
#End Region

End Class
