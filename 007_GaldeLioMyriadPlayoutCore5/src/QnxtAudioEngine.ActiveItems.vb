' Holds the engine's lists of active and completing items, the switch to standby mode, and the
' request flags that hand work to the engine loop. The add, replace and remove helpers ignore
' null, duplicate or out-of-range input and report exceptions instead of throwing them. The
' Request methods only record flags and parameters and then set _EngineWorkRequested, so the
' engine loop does the real work later on its own pass. ChangeToStandbyMode runs a fixed order:
' set the mode to off, stop the loop, clean up items, clear lists, then notify. The split manager
' handlers write break and group lengths into the full log and count how many were received.
Imports GaldeLio.Common5.Logging
Imports GaldeLio.HardwareServiceCore5
Imports GaldeLio.MyriadCore5.Logs
Imports GaldeLio.MyriadCore5.Splits
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.DbCoreShared
Imports GaldeLio.MyriadDatabaseCore5.SecurityLogging
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5.Connections.MyriadNetwork
Imports GaldeLio.MyriadPlayoutCore5.Qae
Imports GaldeLio.MyriadPlayoutCore5.Qae.AnnounceAction
Imports GaldeLio.MyriadPlayoutCore5.Qae.QaeEngineEvent
Imports Prism.Commands
Imports System.Threading
Imports Prism.Regions

Partial Public Class QnxtAudioEngine
    Inherits QaeBase
    Implements IQae

#Region "Variables"

    ''' <summary>
    ''' _SplitManagerConnection is the field named in the Handles clauses below, so assigning a new
    ''' value here moves the SplitBreaksInformation and SplitGroupsInformation handlers over to the
    ''' new connection.
    ''' </summary>
    Public Property SplitManagerConnection As ISplitManager
        Get
            Return _SplitManagerConnection
        End Get
        Private Set(value As ISplitManager)
            ' The Nothing test comes first so Equals is never called on a null field; when the
            ' field is Nothing, even assigning Nothing raises the change notification.
            If _SplitManagerConnection Is Nothing OrElse
                Not _SplitManagerConnection.Equals(value) Then
                _SplitManagerConnection = value
                NotifyPropertyChanged("SplitManagerConnection")
            End If
        End Set
    End Property

#Region "ModeChangedEvent"

#End Region

#Region "Completed Items"

#End Region

#Region "Promote Item Events"

#End Region

#Region "Event wait handles"

#End Region

#End Region

#Region "QNXT Audio Engine Functions"

    ''' <summary>
    ''' This is a dummy don't use this sub as that function is being handled in QNXTAudioEngine system
    ''' </summary>
    <Obsolete("This has not been implemented", True)>
    Public Overloads Function CheckOverridePlayerCommand(ByVal playerNo As Integer, ByRef playerMode As MediaPlayerState.StatusEnum) As Boolean

        ' The Obsolete attribute has its error flag set, so any call to this overload fails to
        ' compile; the body only returns False.
        Return False

    End Function

#End Region

#Region "Change to standby mode "

    ''' <summary>
    ''' To preserve the QAE being initialised in standby mode we can bypass the log events
    ''' </summary>
    Public Sub ChangeToStandbyMode(reason As IQae.ChangeModeReasonEnum,
                                   clearNonRunningItems As Boolean) Implements IQae.ChangeToStandbyMode

        Const methodDebugMode = DebugMode.Normal

        ___BRDebug.EnterMethod2(methodDebugMode, $"reason: {reason.ToString}")

        ' Set for the length of the mode change and cleared again just before exit.
        _IsChangingMode = True

        Dim eventTrackingProperties As New Dictionary(Of String, String)
        ' The recorded mode is the one in force before the change, because SetStateMode has not
        ' run yet.
        eventTrackingProperties("qaeMode") = QaeState.Mode.ToString
        eventTrackingProperties("requestedMode") = QaeModeEnum.off.ToString
        eventTrackingProperties("changeModeReason") = reason.ToString
        MetricsWatcher.TrackEvent("ChangeMode", eventTrackingProperties)
        MetricsWatcher.AppCenterTrackEvent("ChangeMode", eventTrackingProperties)

        ' Outgoing smart transfers are cancelled on every reason except a crash start, and only
        ' when at least one transfer is active.
        If reason <> IQae.ChangeModeReasonEnum.CrashStart AndAlso
           ActiveQaeTransfersOut.Count > 0 Then CancelSmartTransferAsync()

        ' ** Change to standby and assign system resources based on QNXT Mode
        SetStateMode(QaeModeEnum.off)

        ' Runs after the mode is set to off, so the engine loop stops with the standby mode
        ' already in place.
        FinishEngineLoopAsync()

        Dim msg As String

        ' ** Remove auto fades from currently running and completed items
        ' ** in the active event log
        If (Not SegEditMode) Then
            ' Picks the sequence of the first active item that has a positive log reference.
            ' ToList takes a snapshot so the query does not walk the live list.
            Dim topItemSeq = (From item In _ActiveItems.Items.ToList
                              Where item IsNot Nothing AndAlso
                                  item.LogItem.Reference > 0
                              Select item.LogItem.ItemSequence).FirstOrDefault

            ' When no item qualified, the sequence base is not positive and the auto-fade restore
            ' is skipped.
            If topItemSeq.SequenceBase > 0 Then
                msg = "Removing AutoFade and Restoring from " & topItemSeq.ToString
                ___BRDebug.Append(msg, DebugMode.Normal)
                RemoveAutoFadeAndRestoreDropped(topItemSeq, True)
            End If

            ' The fallback list is cleared only outside segment edit mode, like the auto-fade
            ' restore above.
            ClearFallbackListOnEngineAsync()
        End If

        msg = "Clear QAE Lists"
        ___BRDebug.Append(msg, DebugMode.Normal)
        ' Runs after the auto-fade restore, because that restore reads the active items.
        ClearActiveItems(True, clearNonRunningItems)

        ' The mark-done queue is processed after the lists are cleared, so items removed by the
        ' clear are included.
        ProcessMarkDoneQueueAsync()

        '** Notify higher objects of mode change
        msg = "Raising ModeChangedEvent"
        ___BRDebug.Append(msg, DebugMode.Normal)
        ' Listeners always receive off as the new mode, together with the caller's reason.
        RaiseEvent ModeChangedEvent(Me, New ModeChangedEventArgs(QaeModeEnum.off, reason))

        If Not SegEditMode Then
            _Log.LogActionToHistory(ScheduledLogEventIdsEnum.ChangedMode, "", "",
                                    $"Standby (reason:{reason.ToString})", Directory5.EventItem.DirectoryEventStatusEnum.Success)

            ' ** Update NowPlaying stuff
            UpdateNowPlayingInformationAsync(True, True)
        End If

        ' ** Update recalculate timing button status ***
        DispatchService.Invoke(Sub() RecalculateTimingCommand.RaiseCanExecuteChanged())

        _IsChangingMode = False

        ___BRDebug.ExitMethod2(methodDebugMode)

    End Sub

#End Region

#Region "Remove all play markers for hours logged from another playout mode"

    ''' <summary>
    ''' Clears the playing markers in the log table so that several engines do not try to play the
    ''' same item. It does nothing unless the database is a full MyriadDatabase, a full log exists,
    ''' and this instance is the on-air controller. SQL errors are reported under SilentMode, while
    ''' errors opening the connection are always reported.
    ''' </summary>
    Private Sub RemoveAllPlayMarkersForHour(sequenceBase As Integer)

        If _MyriadDatabase Is Nothing Then Exit Sub

        Dim ItemDb As MyriadDatabase

        ItemDb = TryCast(_MyriadDatabase, MyriadDatabase)
        ' The full MyriadDatabase type is needed for GetNewDbConnection and LocationId.
        If ItemDb Is Nothing Then
            ___BRDebug.ExitMethod($"Not a full Myriad DB object")
            Exit Sub
        End If

        If FullLog Is Nothing Then
            ___BRDebug.ExitMethod($"Not a full Myriad Log object")
            Exit Sub
        End If

        Dim commandText As String
        If (_OnAirControl IsNot Nothing AndAlso _OnAirControl.IsController) Then
            'We are the controller so it is ok to ensure multiple QAE's aren't attempting to play the same item.

            Try
                Using connection As SqlClient.SqlConnection = ItemDb.GetNewDbConnection(False)
                    ' The table name is inserted into the text, while both filter values go in as
                    ' typed parameters.
                    commandText = $"UPDATE [{FullLog.TableName}] " &
                                      "SET PlayingLocation=0,PlayingState=0,LastModifiedDateUtc=GETUTCDATE()"
                    ' Example: sequenceBase 5 and LocationId 3 reset every row of hour 5 that has
                    ' a non-zero location or state, plus any row in the table still marked as
                    ' playing at location 3.
                    commandText &= $" WHERE (([SequenceBase]=@SequenceBase AND (PlayingLocation<>0 OR PlayingState<>0)) OR PlayingLocation=@PlayingLocation)"
                    Using command As New SqlClient.SqlCommand(commandText, connection)
                        command.Parameters.Add("@SequenceBase", SqlDbType.Int).Value = sequenceBase
                        command.Parameters.Add("@PlayingLocation", SqlDbType.Int).Value = ItemDb.LocationId
                        Try
                            command.ExecuteNonQuery()
                        Catch ex As SqlClient.SqlException
                            ___BRDebug.ReportError($"Resetting the Playing Status information for the hour sequence '{sequenceBase}'", ex, SilentMode)
                        Catch ex As Exception
                            ___BRDebug.ReportError($"Resetting the Playing Status information for the hour sequence '{sequenceBase}'", ex, SilentMode)
                        End Try
                    End Using
                    connection.Close()
                End Using
            Catch ex As Exception
                ___BRDebug.ReportError($"opening a connection to the Myriad Database to reset Play markers {ex.ToString}", ex, False)
            End Try
        End If

    End Sub

#End Region

#Region "QAE Active Item Functions"

#Region "Active Items Property"
    ''' <summary>
    ''' Adds an item only if it is not null and not already present, so each item appears at most
    ''' once. A failed add is reported silently and the list is left unchanged.
    ''' </summary>
    Private Sub AddItemToActiveItems(item As QaeBaseItem)

        'Useful debug line to identify events that cause Active item carnage - when the array is updated by other threads for 
        'reasons that aren't obvious. - Chase the event that made the change to the array that wasn't expected.        

        Const methodDebugMode = DebugMode.Maximum
        ___BRDebug.EnterMethod2(methodDebugMode)
        If item Is Nothing Then
            ___BRDebug.ExitMethod2(methodDebugMode, "no item supplied")
            Exit Sub
        End If

        ___BRDebug.Append($"Item: {item.ToString}", methodDebugMode)

        If _ActiveItems.Items.Contains(item) Then
            ___BRDebug.ExitMethod2(methodDebugMode, $"Already in active items list")
            Exit Sub
        End If

        Try

            _ActiveItems.AddItem(item)

        Catch ex As Exception
            ___BRDebug.ReportError($"Adding item to active items list", ex, SilentMode)
            ___BRDebug.ExitMethod2(methodDebugMode, "Failed to add to active items list")
            Exit Sub
        End Try

        ___BRDebug.ExitMethod2(methodDebugMode, "Success")

    End Sub

    ''' <summary>
    ''' Accepts only indexes from 0 to ItemsCount - 1. For example, with 4 items an index of 4 or -1
    ''' is logged and ignored.
    ''' </summary>
    Private Sub ReplaceActiveItem(index As Integer, newItem As QaeBaseItem)

        Const methodDebugMode = DebugMode.Maximum
        ___BRDebug.EnterMethod2(methodDebugMode, $"index: {index}")

        If (index < 0) Or (index >= _ActiveItems.ItemsCount) Then
            ___BRDebug.ExitMethod2(methodDebugMode, $"invalid index number")
            Exit Sub
        End If

        Try

            _ActiveItems.ReplaceItemAt(index, newItem)

        Catch ex As Exception
            ___BRDebug.ReportError($"Replacing item in active items list", ex, SilentMode)
            ___BRDebug.ExitMethod2(methodDebugMode, "Failed to replace in active items list")
            Exit Sub
        End Try

        ___BRDebug.ExitMethod2(methodDebugMode, "Success")

    End Sub

    ''' <summary>
    ''' Mirrors AddItemToActiveItems: null items and items not in the list are ignored, and a failed
    ''' removal is reported silently.
    ''' </summary>
    Friend Sub RemoveItemFromActiveItems(item As QaeBaseItem)

        Const methodDebugMode = DebugMode.Maximum
        ___BRDebug.EnterMethod2(methodDebugMode)

        If item Is Nothing Then
            ___BRDebug.ExitMethod2(methodDebugMode, $"No item supplied")
            Exit Sub
        End If

        ___BRDebug.Append($"Item: {item.ToString}", methodDebugMode)

        If Not _ActiveItems.Items.Contains(item) Then
            ___BRDebug.ExitMethod2(methodDebugMode, $"Item is not in active items list")
            Exit Sub
        End If

        Try

            _ActiveItems.RemoveItem(item)

        Catch ex As Exception
            ___BRDebug.ReportError($"Removing item from active items list", ex, SilentMode)
            ___BRDebug.ExitMethod2(methodDebugMode, "Failed to remove from active items list")
            Exit Sub
        End Try

        ___BRDebug.ExitMethod2(methodDebugMode, "Success")

    End Sub

#End Region

#Region "CompletedItems Property"

    ''' <summary>
    ''' Declared WithEvents, so the QaeItemStateChangeEvent handler below follows whichever
    ''' collection the CompletingItems setter assigns.
    ''' </summary>
    Private WithEvents _CompletingItems As New CompletingQaeItems

    Public Property CompletingItems As CompletingQaeItems
        Get
            Return _CompletingItems
        End Get
        Set(value As CompletingQaeItems)
            If _CompletingItems Is Nothing OrElse
                Not _CompletingItems.Equals(value) Then
                _CompletingItems = value
                NotifyPropertyChanged("CompletingItems")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only the Completed change type is acted on; every other state change from the completing
    ''' list is ignored here.
    ''' </summary>
    Private Sub _CompletingItems_QaeItemStateChangeEvent(sender As QaeBaseItem,
                                                         e As QaeBaseItem.StateChangeEventArgs) _
        Handles _CompletingItems.QaeItemStateChangeEvent

        Select Case e.ChangeType

            Case QaeBaseItem.StateChangeEventArgs.ChangeTypeEnum.Completed
                ' This only raises a flag; the removal happens later on the engine loop.
                RequestRemoveCompletedItems()

        End Select

    End Sub

    Private Sub AddItemToCompletedItems(item As QaeBaseItem)

        'Useful debug line to identify events that cause Active item carnage - when the array is updated by other threads for 
        'reasons that aren't obvious. - Chase the event that made the change to the array that wasn't expected.        

        Const methodDebugMode = DebugMode.Maximum
        ___BRDebug.EnterMethod2(methodDebugMode)
        If item Is Nothing Then
            ___BRDebug.ExitMethod2(methodDebugMode, "no item supplied")
            Exit Sub
        End If

        ___BRDebug.Append($"Item: {item.ToString}", methodDebugMode)

        ' Waiting-for-go placeholders never go into the completing list, so they stay in the
        ' active list.
        If TypeOf item Is QaeWaitingForGoItem Then
            'Leave the Placeholder item in the active list
            ___BRDebug.ExitMethod2(methodDebugMode, "Dummy item, so no work to do")
            Exit Sub
        End If

        ' The duplicate check keeps each item at most once in the completing list.
        If _CompletingItems.Items.Contains(item) Then
            ___BRDebug.ExitMethod2(methodDebugMode, $"Already in completing items list")
            Exit Sub
        End If

        Try

            _CompletingItems.AddItem(item)

        Catch ex As Exception
            ___BRDebug.ReportError($"Adding item to completing items list", ex, SilentMode)
            ___BRDebug.ExitMethod2(methodDebugMode, "Failed to add to completing items list")
            Exit Sub
        End Try

        ___BRDebug.ExitMethod2(methodDebugMode, "Success")

    End Sub

    Private Sub RemoveItemFromCompletedItems(item As QaeBaseItem)

        Const methodDebugMode = DebugMode.Maximum

        ___BRDebug.EnterMethod2(methodDebugMode)
        If item Is Nothing Then
            ___BRDebug.ExitMethod2(methodDebugMode, $"No item supplied")
            Exit Sub
        End If

        ___BRDebug.Append($"Item: {item.ToString}", methodDebugMode)

        If Not _CompletingItems.Items.Contains(item) Then
            ___BRDebug.ExitMethod2(methodDebugMode, $"Item is not in completing items list")
            Exit Sub
        End If

        Try

            _CompletingItems.RemoveItem(item)

        Catch ex As Exception
            ___BRDebug.ReportError($"Removing item from completing items list", ex, SilentMode)
            ___BRDebug.ExitMethod2(methodDebugMode, "Failed to remove from completing items list")
            Exit Sub
        End Try

        ___BRDebug.ExitMethod2(methodDebugMode, "Success")

    End Sub

#End Region

#Region "StartNextItemRequested"

    ''' <summary>
    ''' The timestamp is taken only on the first request, so repeated requests keep the original
    ''' request time until the flag is reset.
    ''' </summary>
    Private Sub RequestStartNextItem()

        If Not _StartNextItemRequested Then
            _StartNextItemRequestedDateTimeUtc = DateTime.UtcNow
            _StartNextItemRequested = True
        End If

        'Value _StartNextItemRequestedDateTimeUtc will have been set at this point 
        '(as StartNextItemRequested is False otherwise in above logic)
        _EngineWorkRequested.Set()

    End Sub

#End Region

#Region "RemoveCompletedItemsRequested"

    ''' <summary>
    ''' Unlike the other Request methods, this does not set _EngineWorkRequested. The flag is picked
    ''' up the next time the loop wakes for some other reason.
    ''' </summary>
    Private Sub RequestRemoveCompletedItems()

        _RemoveCompletedItemsRequested = True

    End Sub

#End Region

#Region "UpdateActiveItemsRequested"

    ''' <summary>
    ''' A pending request keeps only the latest argument. For example, a call with True followed by
    ''' one with False before the loop runs leaves logHasChanged False.
    ''' </summary>
    Private Sub RequestUpdateActiveItems(logHasChanged As Boolean)

        _UpdateActiveItemsRequestLogHasChanged = logHasChanged
        _UpdateActiveItemsRequested = True

        _EngineWorkRequested.Set()

    End Sub

#End Region

#Region "CheckEnoughMediaItemsFullyCuedRequested"

    ''' <summary>
    ''' As with the update request, a second call before the loop runs overwrites forceCue from the
    ''' first.
    ''' </summary>
    Private Sub RequestCheckEnoughMediaItemsFullyCued(forceCue As Boolean)

        _CheckEnoughMediaItemsFullyCuedForceCue = forceCue
        _CheckEnoughMediaItemsFullyCuedRequested = True

        _EngineWorkRequested.Set()

    End Sub

#End Region

#Region "UpdateLogItemTiming"

    ''' <summary>
    ''' Any parameters still waiting are replaced by the new ones, and the loop is woken.
    ''' </summary>
    Private Sub RequestUpdateLogItemTiming(params As UpdateLogItemTimingParamsStruct,
                                           runDelayed As Boolean)

        SetupRequestUpdateLogItemTiming(params, runDelayed)

        _EngineWorkRequested.Set()

    End Sub

    ''' <summary>
    ''' Records the request without waking the loop, so a caller can queue timing work and let it
    ''' run on the next pass.
    ''' </summary>
    Private Sub SetupRequestUpdateLogItemTiming(params As UpdateLogItemTimingParamsStruct,
                                                runDelayed As Boolean)

        _UpdateLogItemTimingParams = params
        _UpdateLogItemTimingRunDelayed = runDelayed
        _UpdateLogItemTimingRequested = True
    End Sub

#End Region

#End Region

#Region "Smart Breaks and Groups"

    ''' <summary>
    ''' Writes each break length into the full log unless the engine is off, and skips breaks whose
    ''' time is still Date.MinValue.
    ''' </summary>
    Private Sub _SplitManagerConnection_SplitBreaksInformation(sender As ISplitManager,
                                                                e As SplitBreakInfoEventArgs) _
                Handles _SplitManagerConnection.SplitBreaksInformation

        If FullLog Is Nothing Then Return
        If e?.BreakInfos Is Nothing Then Return

        If _QaeState.Mode <> QaeModeEnum.off Then
            For Each BreakInfo In e.BreakInfos
                If BreakInfo.BreakDateTimeUtc > Date.MinValue Then
                    FullLog.WriteSplitBreakLength(BreakInfo, _SilentMode)
                End If
            Next
        End If
        ' Every received break is counted, even ones skipped or not written while off. For
        ' example, 3 infos with one at MinValue write 2 and add 3. Interlocked.Add makes the
        ' increment atomic.
        Interlocked.Add(SplitLengthsRequest.NumberBreaksReceived, e.BreakInfos.Count)

    End Sub

    ''' <summary>
    ''' Writes group lengths against the current main item sequence unless the engine is off, and
    ''' skips groups whose id is not positive.
    ''' </summary>
    Private Sub _SplitManagerConnection_SplitGroupsInformation(sender As ISplitManager,
                                                               e As SplitGroupInfoEventArgs) _
                Handles _SplitManagerConnection.SplitGroupsInformation

        If FullLog Is Nothing Then Return
        If e.GroupInfos Is Nothing Then Return

        If _QaeState.Mode <> QaeModeEnum.off Then
            For Each GroupInfo In e.GroupInfos
                If GroupInfo.GroupId > 0 Then FullLog.SetSplitGroupLength(_QaeState.MainItemSequence, GroupInfo, _SilentMode)
            Next
        End If
        ' As with breaks, the full received count is added whether or not each group was written.
        Interlocked.Add(SplitLengthsRequest.NumberGroupsReceived, e.GroupInfos.Count)

    End Sub

#End Region

End Class
