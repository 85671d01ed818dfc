' Tracks which log item is highlighted in this log view and which audio engine is attached, and
' builds a gap text for the highlighted item. Highlight changes arrive through the visible items'
' HighlitItemChanged event and flow out to the engine's last-highlighted sequence, the station's
' recent info and the outgoing event notifications. The current sequence display items are shared
' under a lock between their setter and GapTimeText, which filters them to the highlighted item's
' sequence base time. Assigning an engine replays its current mode and the current highlight so
' the new engine starts in step. Auto-trim events from the engine set or clear a progress flag
' only when they come from this tile's station.
Imports GaldeLio.Common5.Extensions
Imports GaldeLio.Common5.Logging
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.LogItems
Imports GaldeLio.MyriadDatabaseCore5.Media
Imports GaldeLio.MyriadDatabaseCore5.SchedulerLogs
Imports GaldeLio.MyriadDatabaseCore5.Stations
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5.GridHelpers
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports GaldeLio.MyriadDatabaseCore5.DbCoreShared
Imports LogViewItem = GaldeLio.MyriadPlayoutCore5.QaeLogItemViewModel

Partial Public Class LogView
    Inherits UserControl
    Implements INotifyPropertyChanged, GongSolutions.Wpf.DragDrop.IDragSource, GongSolutions.Wpf.DragDrop.IDropTarget, IViewTileSmartInfoSource, IViewTileDatabase, IViewTileDatabaseBasic, IViewTileStation, IViewTilePlayout, IViewTileEngine, IViewTileQae, IViewTileHardware, IViewTileScheduledLog, IViewTileNotification, IViewTilePreferences, IJogable


#Region "Fields"

#End Region

#Region "Events"

    Public Event SendEventNotification As IViewTileNotification.SendEventNotificationEventHandler Implements IViewTileNotification.SendEventNotification

#End Region


#Region "Properties"

    Private WithEvents _EventSubscriber As New EventSubscriber

    Public ReadOnly Property EventSubscriber As EventSubscriber Implements IViewTileNotification.EventSubscriber
        Get
            Return _EventSubscriber
        End Get
    End Property

    Public Property StationRecentInfo As StationRecentInformation Implements IViewTilePlayout.StationRecentInfo

    Private WithEvents _Qae As QnxtAudioEngine

    Public Property Qae As QnxtAudioEngine Implements IViewTileQae.Qae
        Get
            Return _Qae
        End Get
        Set(value As QnxtAudioEngine)
            ' Acts only when the engine actually changes, or when none was set before. A non-null
            ' engine gets a synthesised mode change with reason Unknown, so the view reacts as if
            ' the engine had just reported its current mode.
            If _Qae Is Nothing OrElse Not _Qae.Equals(value) Then
                _Qae = value
                If _Qae IsNot Nothing Then
                    _Qae_ModeChanged(_Qae, New QnxtAudioEngine.ModeChangedEventArgs(_Qae.QaeState.Mode, IQae.ChangeModeReasonEnum.Unknown))
                    If _VisibleLogViewItems IsNot Nothing Then
                        ' Re-running the highlight handler passes the current highlighted sequence
                        ' to the newly attached engine, subject to that handler's started-tile and
                        ' station checks.
                        _VisibleLogViewItems_HighlitItemChanged(_VisibleLogViewItems, _VisibleLogViewItems.HighlitIndex)
                    End If
                End If
                NotifyPropertyChanged()
                NotifyPropertyChanged(NameOf(HasQae))
                ' Bound commands must re-query whether they can execute now that an engine may
                ' have appeared or gone.
                ToggleQaeModeCommand.RaiseCanExecuteChanged()
                ChangeQaeModeCommand.RaiseCanExecuteChanged()
            End If
        End Set
    End Property

    Public ReadOnly Property HasQae As Boolean
        Get
            Return _Qae IsNot Nothing
        End Get
    End Property

#End Region


    ''' <summary>
    ''' Hands the sender's QaeState, captured when the event is handled, to a delegate queued on the
    ''' application dispatcher.
    ''' </summary>
    Private Sub _Qae_ModeChanged(sender As QnxtAudioEngine, e As QnxtAudioEngine.ModeChangedEventArgs) Handles _Qae.ModeChangedEvent
        'OK, so this state stuff needs tidied up and squared away properly at the QAE core level.
        'until that is done we'll continue to fine-tune things right here in the view.

        Application.Current.Dispatcher.BeginInvoke(Sub(state As QaeState)
                                                       Dim changeQaeMode As QaeModeEnum = state.Mode
                                                   End Sub, sender.QaeState)


    End Sub

#Region "QAE Auto-Trim (de-fossil)"

    Public Property QaeAutoTrimInProgress As Boolean
        Get
            Return _QaeAutoTrimInProgress
        End Get
        Set(value As Boolean)
            ' Raises a change notification only when the flag really flips.
            If Not _QaeAutoTrimInProgress.Equals(value) Then
                _QaeAutoTrimInProgress = value
                NotifyPropertyChanged()
            End If

        End Set
    End Property

    Private Sub _Qae_AutoTrimStarting(sender As Object, e As QnxtAudioEngine.AutoTrimProcessEventArgs) Handles _Qae.AutoTrimStarting
        Dim audioEngine As QnxtAudioEngine = TryCast(sender, QnxtAudioEngine)
        If audioEngine Is Nothing Then Exit Sub
        ' An engine can report trims for another station, so events whose StationId differs from
        ' this tile's are ignored.
        If audioEngine.StationId <> Me.StationId Then Exit Sub

        ' Set by a starting trim and cleared again by an abandoned one.
        Me.QaeAutoTrimInProgress = True
    End Sub

    Private Sub _Qae_AutoTrimAbandoned(sender As Object, e As QnxtAudioEngine.AutoTrimProcessEventArgs) Handles _Qae.AutoTrimAbandoned
        Dim audioEngine As QnxtAudioEngine = TryCast(sender, QnxtAudioEngine)
        If audioEngine Is Nothing Then Exit Sub
        If audioEngine.StationId <> Me.StationId Then Exit Sub

        Me.QaeAutoTrimInProgress = False
    End Sub

#End Region

    Public Property CurrentSequenceLogDisplayItems As LogItems
        Get
            Return _CurrentSequenceLogDisplayItems
        End Get
        Set(value As LogItems)
            ' The lock covers only the field swap, and GapTimeText takes the same lock while it
            ' copies and filters the collection.
            If _CurrentSequenceLogDisplayItems Is Nothing OrElse Not _CurrentSequenceLogDisplayItems.Equals(value) Then
                SyncLock _CurrentSequenceLogDisplayItemsLock
                    _CurrentSequenceLogDisplayItems = value
                End SyncLock
                NotifyPropertyChanged()
            End If
        End Set
    End Property


    Private WithEvents _VisibleLogViewItems As LogViewItems

    Public Property VisibleLogViewItems As LogViewItems
        Get
            Return _VisibleLogViewItems
        End Get
        Private Set(value As LogViewItems)
            ' Because the field is WithEvents, assigning a new collection moves the
            ' HighlitItemChanged handler onto it.
            If _VisibleLogViewItems Is Nothing OrElse Not _VisibleLogViewItems.Equals(value) Then
                _VisibleLogViewItems = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

#Region "Highlit Item"

    Public Event HighlitItemChangedEvent As HighlitItemChangedEventEventHandler

#End Region

#Region "Firstness/Lastness"

    Public Property FirstHourUtc As DateTime
        Get
            Return _FirstHourUtc
        End Get
        Private Set(value As DateTime)
            If Not _FirstHourUtc.Equals(value) Then
                _FirstHourUtc = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Public Property LastHourUtc As DateTime
        Get
            Return _LastHourUtc
        End Get
        Private Set(value As DateTime)
            If Not _LastHourUtc.Equals(value) Then
                _LastHourUtc = value
                NotifyPropertyChanged()
                NotifyPropertyChanged(NameOf(LastHourEndUtc))
            End If
        End Set
    End Property

    Public ReadOnly Property LastHourEndUtc As DateTime
        Get
            ' Builds the last whole second of LastHourUtc's hour, e.g. 14:00 gives 14:59:59. The
            ' new value drops milliseconds and has an unspecified DateTimeKind.
            Return New DateTime(_LastHourUtc.Year, _LastHourUtc.Month, _LastHourUtc.Day, _LastHourUtc.Hour, 59, 59)
        End Get
    End Property

#End Region


    Public ReadOnly Property GapTimeText As String
        Get
            ' Returns an empty string when there is no highlighted view item, no log item behind
            ' it, or no display items.
            If _VisibleLogViewItems Is Nothing OrElse _VisibleLogViewItems.HighlitItem Is Nothing Then Return ""
            Dim currentItem As LogItem = Me._VisibleLogViewItems.HighlitItem.LogItem
            If currentItem Is Nothing Then Return ""

            Dim gapFormat As String = "(Gap: {0}{1} to {2})"

            ' Defaults used when nothing better is found: the start is the item's sequence base
            ' time and the reference is one hour later, so an empty sequence gives a gap of minus
            ' one hour.
            Dim currentItemStartTimeUtc As DateTime = currentItem.SequenceBaseDateTimeUtc
            Dim currentItemReferenceTimeUtc As DateTime = currentItem.SequenceBaseDateTimeUtc.AddHours(1)
            Dim orderedLogItems As List(Of LogItem)

            SyncLock _CurrentSequenceLogDisplayItemsLock
                If _CurrentSequenceLogDisplayItems Is Nothing Then Return ""
                ' Takes a snapshot under the lock holding only items with the same sequence base
                ' time, ordered by SequenceBase then SequenceIndex, so the later queries run
                ' without the lock.
                orderedLogItems = (From i In _CurrentSequenceLogDisplayItems
                       Where i.SequenceBaseDateTimeUtc.Equals(currentItem.SequenceBaseDateTimeUtc)
                       Order By i.SequenceBase, i.SequenceIndex
                       Select i).ToList
            End SyncLock

            ' The first item for which the highlighted item acts as reference supplies both the
            ' estimated start and the reference time that the gap is measured between.
            Dim referenceItem As LogItem = (From i In orderedLogItems
                                            Where currentItem.IsReferenceForItem(i)
                                            Order By i.SequenceBase, i.SequenceIndex
                                            Select i).FirstOrDefault
            If referenceItem IsNot Nothing Then
                currentItemStartTimeUtc = referenceItem.EstimatedStartDateTimeUtc
                currentItemReferenceTimeUtc = referenceItem.ReferenceDateTimeUtc

            Else
                'OK, this item has slipped off the visible list, and the next visible item has a different base time.
                'So we must look for the LAST visible item in the same sequence display of THIS item:
                Dim lastVisibleItemInSequenceOfCurrentItem = (From i In orderedLogItems
                                                              Where i.SequenceIndex >= currentItem.SequenceIndex
                                                              Order By i.SequenceIndex
                                                              Select i).LastOrDefault
                ' If nothing sits at or after the highlighted item's index and that item has not
                ' played, the last played item of the sequence is used instead.
                If lastVisibleItemInSequenceOfCurrentItem Is Nothing And
                    Not currentItem Is Nothing AndAlso
                    currentItem.ItemStatus <> LogItemStatusEnum.Played Then
                    lastVisibleItemInSequenceOfCurrentItem = (From l In orderedLogItems
                                                              Where l.ItemStatus = LogItemStatusEnum.Played
                                                              Order By l.SequenceIndex
                                                              Select l).LastOrDefault
                End If
                ' Only the start time moves to that item's estimated end, and the reference stays
                ' at base time plus one hour.
                If lastVisibleItemInSequenceOfCurrentItem IsNot Nothing Then
                    currentItemStartTimeUtc = lastVisibleItemInSequenceOfCurrentItem.EstimatedEndUtc
                    'DO NOT SET REFERENCE TIME INSIDE THIS CONDITION BLOCK!!
                End If

            End If

            ' Positive means the sequence runs past its reference, negative means it is short. For
            ' example, start 15:00:12 against reference 15:00:00 gives +12 seconds.
            Dim seqGapTime As TimeSpan = currentItemStartTimeUtc - currentItemReferenceTimeUtc

            ' When the reference is exactly the engine's next timed item and the computed gap is
            ' near the engine's overrun, within the tolerance of 2 passed to IsTimeNear, the
            ' engine's overrun is shown so the text matches the engine.
            If _Qae IsNot Nothing AndAlso
                currentItemReferenceTimeUtc = _Qae.QaeState.NextTimeItemDateTimeUtc AndAlso
                IsTimeNear(seqGapTime, _Qae.QaeState.Overrun, 2) Then
                seqGapTime = _Qae.QaeState.Overrun
            End If

            Dim seqGapSign As String = ""
            ' The sign is split off and the span made positive so TrimmedTime only formats a
            ' magnitude; a zero gap gets no sign.
            If seqGapTime < TimeSpan.Zero Then
                'apply the sign of the overun
                seqGapSign = "-"
                seqGapTime = seqGapTime.Negate
            ElseIf seqGapTime > TimeSpan.Zero Then
                seqGapSign = "+"
            End If

            ' Shows the gap as minutes and seconds, and the reference time converted to local time
            ' of day.
            Return String.Format(gapFormat, seqGapSign, TrimmedTime(seqGapTime, TrimTimeParts.MinsSecs), TrimmedTime(currentItemReferenceTimeUtc.ToLocalTime.TimeOfDay, TrimTimeParts.LHoursMinsSecs))
        End Get
    End Property

    Private Sub _VisibleLogViewItems_HighlitItemChanged(viewItems As LogViewItems, index As Integer) Handles _VisibleLogViewItems.HighlitItemChanged

        Dim newItem As LogViewItem

        newItem = viewItems.HighlitItem

        ' Only a started tile whose engine serves the same station pushes its highlight to the
        ' engine, and a highlight with no log item clears it.
        If _IsTileStarted AndAlso _Qae IsNot Nothing AndAlso _Qae.StationId = StationId Then
            If newItem?.LogItem IsNot Nothing Then
                _Qae.LastHighlightedLogItemSequence = newItem.LogItem.ItemSequence
            Else
                _Qae.LastHighlightedLogItemSequence = Nothing
            End If

        End If


        Dim gotNewLogItemSel As Boolean = False

        If newItem?.LogItem IsNot Nothing Then
            ' Tells a genuinely new selection apart from a repeat highlight of the same sequence.
            ' This matters when the Qae setter re-runs this handler, because a repeat must not
            ' resend notifications.
            gotNewLogItemSel = Not _LastSelectedItemSequence.Equals(newItem.LogItem.ItemSequence)
            If gotNewLogItemSel Then _LastSelectedItemSequence = newItem.LogItem.ItemSequence
        End If

        Me.Dispatcher.InvokeAsync(Sub()
                                  End Sub)

        If newItem IsNot Nothing Then
            ' Recent info is updated on every highlight of a view item, even when it repeats the
            ' same item.
            StationRecentInfo?.SetLastLogViewSelectedItem(newItem?.LogItem)
        End If


        ' Notifications go out only when enabled and the selection is new. A media-selected
        ' message follows the highlight message when the log item carries a media item.
        If _SendHighlitItemNotifications And gotNewLogItemSel AndAlso newItem IsNot Nothing Then
            RaiseEvent SendEventNotification(Me, New EventNotificationStructure(EventNotificationStructure.SourceEnum.LogView, New LogItemHighlitNotificationMessage(StationId, newItem.LogItem, _CurrentSequenceLogDisplayItems)))

            If newItem.LogItem?.MediaItem IsNot Nothing Then
                RaiseEvent SendEventNotification(Me, New EventNotificationStructure(EventNotificationStructure.SourceEnum.LogView, New MediaItemSelectedNotificationMessage(newItem.LogItem, StationId)))
            End If
        End If

    End Sub

End Class
