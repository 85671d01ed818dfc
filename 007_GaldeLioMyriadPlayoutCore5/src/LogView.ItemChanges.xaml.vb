#Region "Imports"

Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Timers
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports DevComponents.WPF.Controls
Imports GongSolutions.Wpf.DragDrop
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Logging
Imports GaldeLio.Common5.Elvivo
Imports GaldeLio.HardwareServiceCore5
Imports GaldeLio.Multimedia5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadCore5.Meta
Imports GaldeLio.MyriadCore5.Splits
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.Ui
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.Commands
Imports GaldeLio.MyriadPlayoutCore5.LogItemPropertyTiles
Imports GaldeLio.MyriadPlayoutCore5.Services
Imports GaldeLio.MyriadPlayoutCore5.Util.Drag

#End Region 'Imports

''' <summary>
''' Interaction logic for LogView.xaml
''' </summary>
Partial Public Class LogView
    Inherits UserControl
    Implements INotifyPropertyChanged, IDragSource, IDropTarget
    Implements IViewTileSmartInfoSource
    Implements IViewTileDatabase, IViewTileDatabaseBasic, IViewTileStation
    Implements IViewTilePlayout, IViewTileEngine, IViewTileQae, IViewTileHardware
    Implements IViewTileScheduledLog, IViewTileNotification, IViewTilePreferences
    Implements IJogable


#Region "UI Event Handlers"

    ''' <summary>
    ''' Additions are ignored during bulk changes; other changes update matching display items
    ''' in place or reload the display. Nothing happens before display items are loaded.
    ''' </summary>
    Private Async Sub _Log_ItemChangedEvent(ByVal sender As ILog, ByVal reference As Integer, ByVal changeType As ILog.ItemChangeTypeEnum, ByVal newValue As Object) Handles _Log.ItemChangedEvent
        '-- Watch for LogItem additions
        '-- Need to make sure that:
        '--   a) LogItem is in section currently being displayed; and
        '--   b) no TxLogItem AND not currently being imported

        If _CurrentSequenceLogDisplayItems Is Nothing Then Exit Sub

        If changeType = ILog.ItemChangeTypeEnum.ItemAdded Then
            '-- A new LogItem has just been added

            If _Log.IsBulkChangeActive Then Exit Sub

            ' newValue is expected to be the added LogItem; Nothing ends the handler.
            Dim logItem As LogItem = DirectCast(newValue, LogItem)
            If logItem Is Nothing Then Exit Sub

            ' Any exception during insertion or refresh ends the handler with no further
            ' action.
            Try
                '-- Now make sure the new LogItem is actually in the section being displayed
                '-- Get a copy of the displayed items in case we're in the middle of loading the atual view items
                Dim logDisplayItems As LogItems = _CurrentSequenceLogDisplayItems

                ' The local variable keeps the collection that was current when the event
                ' arrived, so a new collection assigned to the field during a reload does not
                ' change which list is searched and inserted into.
                With logDisplayItems
                    ' Nothing is inserted into an empty display list or outside the
                    ' first-to-last sequence range, and an item whose sequence is already
                    ' shown is never added twice.
                    If .Count > 0 AndAlso logItem.ItemSequence.IsInRange(.First.ItemSequence, .Last.ItemSequence) AndAlso
                    .IndexOfItemSequence(logItem.ItemSequence) < 0 Then
                        '-- OK, it's in the range of the current scope - find a good place to insert it

                        Dim insertPoint = logDisplayItems.Select(Function(existingLogItem, i) New With {.LogItem = existingLogItem, .Index = i}).
                            FirstOrDefault(Function(i) logItem.ItemSequence < i.LogItem.ItemSequence AndAlso
                            Not i.LogItem.ItemTx.IsLogOnlyItem_ AndAlso
                            Not i.LogItem.IsSecondaryScopedChainItem_)

                        ' The target is the first later item that is neither log-only nor a
                        ' secondary scoped chain item. For display sequences 10, 20 and 30,
                        ' where 20 is log-only, a new item 15 goes in at index 2, after 20 and
                        ' before 30.
                        If insertPoint IsNot Nothing Then
                            ' A cue whose TxContentReference points at the new item passes its
                            ' ParentSectionHourMode on, so the inserted item shows in the
                            ' cue's hour mode. This search reads the field, not the local
                            ' reference taken above.
                            Dim ignoredCue As LogItem = _CurrentSequenceLogDisplayItems.Where(Function(li) li.ItemTx.IsCueItem AndAlso li.ItemTx.TxContentReference = logItem.Reference).FirstOrDefault()
                            If ignoredCue IsNot Nothing Then
                                logItem.ParentSectionHourMode = ignoredCue.ParentSectionHourMode
                            End If

                            '-- Now that we've figured out the insert point and ensured compatability of the parent section hour mode, it's time to insert the LogItem into the local display items collection
                            logDisplayItems.Insert(insertPoint.Index, logItem)

                            '-- Now repopulate LogView display
                            '-- 2018-10-03: Changed from RefreshDisplayAsync in order to prevent auto-scroll after selection
                            Await SetLogViewItemsAsync(PreserveLogViewSelection.PreserveIndex)
                        Else
                            ' No later eligible item to insert before, so the whole display is
                            ' reloaded instead.
                            Await RefreshDisplayAsync()
                        End If

                    End If
                End With

            Catch ex As Exception

            End Try

        Else

            Select Case changeType
                Case ILog.ItemChangeTypeEnum.ItemGroupEffectiveLength
                    '-- Split group lengths have changed - update all displayed LogItems of the group
                    If TypeOf newValue Is SplitGroup Then
                        Dim grp As SplitGroup = DirectCast(newValue, SplitGroup)

                        ' Every displayed item that refers to the group is updated, not just
                        ' one, so repeated entries stay consistent.
                        SyncLock _CurrentSequenceLogDisplayItemsLock
                            For Each groupLi As LogItem In _CurrentSequenceLogDisplayItems.Where(Function(gli) gli.ItemTx.TxContentReference = grp.Reference)
                                groupLi.ItemTitle = grp.GroupTitle
                                groupLi.ActualLength = grp.EffectiveLength
                                ' Slots 5 and 6 hold the shortest and longest lengths in
                                ' seconds, e.g. 2 min 30 s becomes 150.0.
                                groupLi.Information(5) = CSng(grp.ShortestLength.TotalSeconds)
                                groupLi.Information(6) = CSng(grp.LongestLength.TotalSeconds)
                                ' Only the two break flags are switched; all other status bits
                                ' are kept. A zero effective length marks the item BreakEmpty.
                                groupLi.ItemStatus = If(grp.EffectiveLength.TotalSeconds > 0, (groupLi.ItemStatus And Not LogItemStatusEnum.BreakEmpty) Or LogItemStatusEnum.BreakNotEmpty, (groupLi.ItemStatus And Not LogItemStatusEnum.BreakNotEmpty) Or LogItemStatusEnum.BreakEmpty)
                            Next
                        End SyncLock
                    End If

                Case ILog.ItemChangeTypeEnum.ItemDeleted
                    Await RefreshDisplayAsync()

                Case Else

                    Dim li As LogItem

                    SyncLock _CurrentSequenceLogDisplayItemsLock

                        li = _CurrentSequenceLogDisplayItems.ItemByReference(reference)
                        If li Is Nothing Then

                            '-- 2017-02-16 ADDITION - IN THE CASE OF DELETED ITEMS, IT CAN HAPPEN THAT THE TX IS SUCCESSFULLY DELETED BEFORE THE REFERENCES ARE UPDATED IN THE LOGITEMS

                            If changeType = ILog.ItemChangeTypeEnum.SequenceDeleted OrElse changeType = ILog.ItemChangeTypeEnum.SequenceStateChanged Then
                                '-- These two are the only change types that can occur if the LogItems have been deleted from the log
                                If TypeOf newValue Is LogItemSequence Then
                                    Dim changedSequence As LogItemSequence = DirectCast(newValue, LogItemSequence)
                                    If _CurrentSequenceLogDisplayItems.Count >= 1 Then
                                        If changedSequence.IsInRange(_CurrentSequenceLogDisplayItems.First.ItemSequence, _CurrentSequenceLogDisplayItems.Last.ItemSequence) Then

                                        End If
                                    End If
                                End If
                            End If

                            ' Items not in the display list are ignored, and the GapTimeText
                            ' notification below is skipped for them.
                            Exit Sub
                        End If

                    End SyncLock

                    Select Case changeType
                        Case ILog.ItemChangeTypeEnum.ChainType
                            '-- Only change that needs to be handled somewhere else
                            '-- HAD TO MOD THIS ONE!
                            li.ChainType = CInt(newValue)
                            Exit Select

                        Case ILog.ItemChangeTypeEnum.ValidationErrorsCleared

                            '-- Still need to evaluate the mechanism to trigger this change to take effect - i.e., remove red flag
                            li.ItemStatus = li.ItemStatus And Not LogItemStatusEnum.ValidationErrors

                        Case ILog.ItemChangeTypeEnum.ValidationErrorsFound

                            '-- Still need to evaluate the mechanism to trigger this change to take effect - i.e., show red flag
                            li.ItemStatus = li.ItemStatus Or LogItemStatusEnum.ValidationErrors
                            Exit Select

                        Case ILog.ItemChangeTypeEnum.PlayingState
                            '-- Changes how line is displayed on log
                            Dim tempPrevious As LogItemPlayingStateEnum = Nothing
                            ' TryParse only gates the update; the stored value comes from
                            ' CInt(newValue), so newValue must also convert to an integer, or
                            ' the conversion throws.
                            If [Enum].TryParse(Of LogItemPlayingStateEnum)(CStr(newValue), tempPrevious) Then
                                li.PlayingState = CInt(newValue)
                            End If
                            ' Raised even when parsing fails, since the playing state decides
                            ' whether the chain type command is available.
                            ChangeHighlitItemChainTypeCommand.RaiseCanExecuteChanged()
                            Exit Select

                        Case ILog.ItemChangeTypeEnum.FailureCode
                            '-- Changes how line is displayed on log
                            Dim newFailureCode As LogItemFailureCodeFlags = Nothing
                            ' Accepts a number or comma-separated flag names; an unparseable
                            ' value leaves the failure code as it was.
                            If [Enum].TryParse(CStr(newValue), newFailureCode) Then
                                li.FailureCode = newFailureCode
                            End If
                            Exit Select

                        Case ILog.ItemChangeTypeEnum.PlayedDetails
                            '-- These details are displayed under the logitems in newer layouts
                            Dim plai As LogItem = TryCast(newValue, LogItem)
                            If plai Is Nothing Then Exit Select

                            ' Only the three played fields are copied; the rest of the
                            ' incoming LogItem is not used.
                            li.PlayedDateTime = plai.PlayedDateTime
                            li.PlayedLength = plai.PlayedLength
                            li.PlayedLocation = plai.PlayedLocation

                            Exit Select

                        Case ILog.ItemChangeTypeEnum.EstimatedStartDateTimeUtc
                            If TypeOf (newValue) Is Date Then
                                ' A Utc value is unchanged, a Local value is converted, and an
                                ' Unspecified value is treated as local time and converted.
                                li.EstimatedStartDateTimeUtc = DirectCast(newValue, Date).ToUniversalTime

                            End If
                            Exit Select

                        Case ILog.ItemChangeTypeEnum.ActualLength
                            If TypeOf (newValue) Is TimeSpan Then
                                li.ActualLength = DirectCast(newValue, TimeSpan)
                            End If
                            Exit Select

                        Case ILog.ItemChangeTypeEnum.ItemBreakEffectiveLength
                            '-- We only care about updates to [EffectiveLength] via breaks
                            '-- The log will handle dynamic break updates internally and will notify us of new values appropriately
                            '-- In the case of breaks, we don't really care whether [length] has changed, because we simply want to display [effectiveLength]
                            '-- We'll store [length] inside [effectiveLength] for display purposes, and [power] elsewhere

                            Dim br As SplitBreak = TryCast(newValue, SplitBreak)
                            If br Is Nothing Then Exit Select

                            li.ActualLength = br.EffectiveLength
                            li.Information(5) = CSng(br.ShortestLength.TotalSeconds)
                            li.Information(6) = CSng(br.LongestLength.TotalSeconds)
                            ' As in the group case, only the two break flags are switched; all
                            ' other status bits, such as ValidationErrors, are kept.
                            li.ItemStatus = If(br.EffectiveLength.TotalSeconds > 0, (li.ItemStatus And Not LogItemStatusEnum.BreakEmpty) Or LogItemStatusEnum.BreakNotEmpty, (li.ItemStatus And Not LogItemStatusEnum.BreakNotEmpty) Or LogItemStatusEnum.BreakEmpty)


                        Case ILog.ItemChangeTypeEnum.QaeDetailsUpdated

                            Dim reclaLi As LogItem = DirectCast(newValue, LogItem)
                            If reclaLi IsNot Nothing Then
                                Dim vmLi As QaeLogItemViewModel = _VisibleLogViewItems.ItemByReference(reclaLi.Reference)
                                If vmLi IsNot Nothing Then

                                    vmLi.LogItem = reclaLi
                                    ' The view model is reloaded from the database with the
                                    ' new LogItem before the display list is updated.
                                    DbCoreShared.SetLogItemViewModelFromDatabase(vmLi, _MyriadDatabaseBasic, _AttributesStationId)

                                    '-- For transparency, try to push the new log item object back into visible log view items - most likely not necessary, but just to be consistent with Myriad4
                                    SyncLock _CurrentSequenceLogDisplayItemsLock
                                        Dim lii As Integer = _CurrentSequenceLogDisplayItems.IndexOfReference(reclaLi.Reference)
                                        If lii >= 0 Then
                                            ' Replacing the entry makes later lookups by
                                            ' reference return the reloaded object.
                                            _CurrentSequenceLogDisplayItems(lii) = reclaLi
                                        End If
                                    End SyncLock

                                    '-- HACK: This is to trigger a re-evaluation of playback buttons in case LogItem is the top not-played item now
                                    _LastSelectedItemSequence = New LogItemSequence

                                    ' Does nothing when no visible items exist.
                                    _VisibleLogViewItems?.TriggerHighlitItemChanged()

                                Else
                                    '-- LogItem is not currently on screen due to scrolling - the rendered log items will be updated by the view model and therefore no update is necessary

                                End If
                            End If

                        ' These changes reload the whole display, but not while a bulk change
                        ' is active; ItemDeleted above reloads regardless.
                        Case ILog.ItemChangeTypeEnum.ItemTxChanged, ILog.ItemChangeTypeEnum.SequenceDeleted, ILog.ItemChangeTypeEnum.SequenceStateChanged, ILog.ItemChangeTypeEnum.ItemContentChanged
                            If Not _Log.IsBulkChangeActive Then
                                Await RefreshDisplayAsync()
                            End If

                    End Select

                    '-- Catch all to signal that Gap Time Text needs refreshing
                    NotifyPropertyChanged("GapTimeText")

            End Select

        End If

    End Sub

#End Region 'UI Event Handlers


#Region "Auto Follow Playback Control"

    Private Async Function RefreshDisplayAsync() As Task(Of Boolean)
        ___BRDebug.EnterMethod2(DebugMode.Normal, String.Format("StationId: {0}", StationId), "RefreshDisplayAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayoutCore5\LogItems\View\LogView.xaml.vb", 2047)
        Try
            ' Reloads while keeping the selected index; any failure is reported as False
            ' rather than thrown.
            Return Await ReadAndUpdateLogDisplayAsync(PreserveLogViewSelection.PreserveIndex, True, RestartNotificationEnum.Delayed, False)
        Catch ex As Exception
            Return False
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Normal, String.Format("StationId: {0}", StationId), "RefreshDisplayAsync", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayoutCore5\LogItems\View\LogView.xaml.vb", 2064)
        End Try

    End Function

    Private Async Sub _AutoFollowPlaybackTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles _AutoFollowPlaybackTimer.Elapsed

        Dim notifyTimeout As Double = 60


        '-- First, calculate when the next PfL monitoring timeout is due
        If Me.CurrentUser IsNot Nothing Then

            ' Time left before jumping home is the configured delay minus time since last
            ' activity, both in UTC. With a 120 s delay and activity 45 s ago this gives 75 s.
            Dim pfLTimeOut As TimeSpan = TimeSpan.FromSeconds(_TilePreferences.AutoFollowPlaybackDelay) - (Date.UtcNow - _LastUserActivityUtc)
            notifyTimeout = pfLTimeOut.TotalSeconds
        End If


        ' With no current user the timeout stays at 60, so the view never jumps and the
        ' countdown shows 60.
        If notifyTimeout <= 0 Then

            ' The timer is stopped before the jump and not restarted here, so a single timeout
            ' causes one jump.
            Me._AutoFollowPlaybackTimer.Stop()

            ' In remote mode the timer stops without jumping.
            If Me.RemoteMode Then
                '-- Not a fact - just a belief that it's possible for us to get to this point with Remote.Mode = True if there was a period of latency in remote mode switching from True to False and a timer elapse happening in this period

            Else
                ___BRDebug.Append("Jumping to now after AutoFollowPlayback Elapse", DebugMode.Normal, DebugIndent.None)
                Await JumpToNowAsync()

            End If


        Else

            ' CInt rounds half to even, so 74.5 s shows as 74.
            Me.SecondsUntilAutoHome = CInt(notifyTimeout)

            '-- If we have pending PfL monitoring active - start recurring update timer again
            Try
                ' Any exception from restarting the timer is ignored, leaving the countdown
                ' stopped.
                _AutoFollowPlaybackTimer.Start()
            Catch ex As Exception

            End Try

        End If

    End Sub

#End Region 'Auto Follow Playback Control


#Region "Display Item Preview"

#End Region 'Display Item Preview

End Class
