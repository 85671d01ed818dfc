' Refreshes the log view when the audio engine finishes auto-trimming an hour, either by splicing
' that hour's freshly read items into the displayed list or by falling back to a full re-read.
' Both paths hold _DisplayUpdateSemaphore, waiting at most one second, so only one display update
' runs at a time. The splice copies the shared item list under
' _CurrentSequenceLogDisplayItemsLock, edits the copy outside the lock, assigns it back, pushes it
' to the view and then restarts database notification.
Imports System.ComponentModel
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Timers
Imports System.Windows
Imports System.Windows.Controls
Imports GaldeLio.Common5
Imports GaldeLio.Common5.UI
Imports GaldeLio.Common5.WPF
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.Ui
Imports GaldeLio.MyriadMediaEngineCore5
Imports GongSolutions.Wpf.DragDrop
Imports Newtonsoft.Json
Imports Prism.Commands
Imports Prism.Events
Imports AutoTrimModes = GaldeLio.MyriadDatabaseCore5.LogItem.AutoTrimModeEnum

Partial Public Class LogView
    Inherits UserControl
    Implements INotifyPropertyChanged
    Implements IDragSource
    Implements IDropTarget
    Implements IViewTileSmartInfoSource
    Implements IViewTileDatabase
    Implements IViewTileStation
    Implements IViewTilePlayout
    Implements IViewTileEngine
    Implements IViewTileQae
    Implements IViewTileHardware
    Implements IViewTileScheduledLog
    Implements IViewTileNotification
    Implements IViewTilePreferences
    Implements IJogable

#Region "QAE"

    Private Async Sub _Qae_AutoTrimFinished(sender As Object, e As QnxtAudioEngine.AutoTrimProcessEventArgs) Handles _Qae.AutoTrimFinished
        BRDebug.EnterMethod(DebugMode.Normal)
        Dim Qae = TryCast(sender, QnxtAudioEngine)
        If Qae Is Nothing Then
            BRDebug.ExitMethod(DebugMode.Normal, "No QAE")
            Exit Sub
        End If
        ' Engines raise this event for their own station, so events from other stations are
        ' ignored.
        If Qae.StationId <> StationId Then
            BRDebug.ExitMethod(DebugMode.Normal, "wrong stationId")
            Exit Sub
        End If

        ' The in-progress flag is cleared before the view checks, so it resets even when the
        ' trimmed hour isn't displayed.
        QaeAutoTrimInProgress = False

        If e Is Nothing Or _Log Is Nothing Then
            BRDebug.ExitMethod(DebugMode.Normal, "No eventargs or Log")
            Exit Sub
        End If
        ' The view covers whole hours from _FirstHourUtc to the end of _LastHourUtc: with 10:00
        ' and 12:00, 12:30 passes but 09:59 and 13:00 are rejected.
        If e.AutoTrimmedHourUtc < _FirstHourUtc Or e.AutoTrimmedHourUtc >= _LastHourUtc.AddHours(1) Then
            BRDebug.ExitMethod(DebugMode.Normal, "Not in View")
            Exit Sub
        End If

        Dim SequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(e.AutoTrimmedHourUtc)
        Dim IndexInView = 0

        SyncLock _CurrentSequenceLogDisplayItemsLock
            If _CurrentSequenceLogDisplayItems IsNot Nothing Then
                ' IndexInView stays 0 when no list is loaded.
                IndexInView = _CurrentSequenceLogDisplayItems.IndexOfItemSequence(SequenceBase, MyriadLog.HourStartIndex)
            End If
        End SyncLock

        ' Any index of zero or less, including the top of the list, falls back to a full re-read
        ' that keeps the selected sequence.
        If IndexInView <= 0 Then
            Await ReadAndUpdateLogDisplayAsync(PreserveLogViewSelection.PreserveSequence, True, RestartNotificationEnum.Instant, False)
            BRDebug.ExitMethod(DebugMode.Normal, "Full ReadAndUpdateLogDisplay called")
            Exit Sub
        End If

        BRDebug.Append("Getting DisplayUpdateSemaphore", DebugMode.Normal, DebugIndent.None)
        ' The wait happens before the Try, so a timeout exits without releasing. The event is then
        ' dropped with no refresh.
        If Not Await _DisplayUpdateSemaphore.WaitAsync(1000) Then
            BRDebug.ExitMethod(DebugMode.Normal, "Didn't get DisplayUpdateSemaphore")
            Exit Sub
        End If
        Try
            ' The same SequenceBase is given as both first and last hour, so only the trimmed hour
            ' is read.
            Dim newItems = (Await _Log.ReadDisplayItemsForHoursAsync(SequenceBase, SequenceBase, True, True))
            If newItems Is Nothing OrElse newItems.Count = 0 Then
                BRDebug.ExitMethod(DebugMode.Normal, "No log items read from DB")
                ' Exiting inside the Try still runs the Finally, so the semaphore is released.
                Exit Sub
            End If

            Dim unscheduledItems = newItems.Where(Function(i) (i.ItemStatus And LogItemStatuses.Unscheduled) <> 0).ToList
            Dim trimmedItems = newItems.Where(Function(i) i.AutoTrimMode <> AutoTrimModes.None).ToList

            Dim UpdatedLogDisplayItems = New LogItems

            SyncLock _CurrentSequenceLogDisplayItemsLock
                Try
                    ' The shared list is copied under the lock and only the copy is edited.
                    UpdatedLogDisplayItems.AddRange(_CurrentSequenceLogDisplayItems.ToList)
                    ' The index is looked up again because the list may have changed since the
                    ' first lookup. Max turns a not-found result into 0, so the loop scans from
                    ' the top.
                    IndexInView = Math.Max(0, UpdatedLogDisplayItems.IndexOfItemSequence(SequenceBase, MyriadLog.HourStartIndex))

                Catch ex As Exception
                    Throw
                End Try
            End SyncLock

            With UpdatedLogDisplayItems
                ' remove all the items in this sequence...
                While IndexInView < .Count
                    ' This loop removes every item of the hour, steps past earlier hours and stops
                    ' at the first later one. That leaves IndexInView at the insertion point: with
                    ' bases A,B,B,C, target B and start 1, both B's go and the new items land at
                    ' index 1 before C.
                    If .Item(IndexInView).SequenceBase = SequenceBase Then
                        .RemoveAt(IndexInView)
                    ElseIf .Item(IndexInView).SequenceBase > SequenceBase Then
                        Exit While
                    Else
                        IndexInView += 1
                    End If
                End While

                If IndexInView >= .Count Then
                    .AddRange(newItems)
                Else
                    .InsertItems(IndexInView, newItems)
                End If
            End With

            ' The list is replaced as a whole rather than edited in place.
            CurrentSequenceLogDisplayItems = UpdatedLogDisplayItems
            Await SetLogViewItemsAsync(PreserveLogViewSelection.PreserveSequence)

            RestartDatabaseNotification(True)
        Catch ex As Exception
            BRDebug.ReportError("while updating the LogDisplay due to AutoTrimFinished", ex, True)
        Finally
            ' Released on every path that got past the wait.
            _DisplayUpdateSemaphore.Release()
        End Try

        BRDebug.ExitMethod(DebugMode.Normal)

    End Sub

#End Region ' QAE

#Region "Read and Update LogDisplayItems"

    ''' <summary>
    ''' Returns the worker's result, or False when the semaphore isn't obtained within one second or
    ''' the worker throws. silentMode is passed on to the error report.
    ''' </summary>
    Public Async Function ReadAndUpdateLogDisplayAsync(itemSelection As PreserveLogViewSelection, updateDisplay As Boolean, restartNotification As RestartNotificationEnum, silentMode As Boolean) As Task(Of Boolean)
        BRDebug.EnterMethod(DebugMode.Normal, $"stationId:{StationId}, itemSelection:{itemSelection.ToString}")
        If Not Await _DisplayUpdateSemaphore.WaitAsync(1000) Then
            BRDebug.ExitMethod(DebugMode.Normal, $"Couldn't get semaphore - stationId:{StationId}, itemSelection:{itemSelection.ToString}")
            Return False
        End If
        Try
            Return Await DoReadAndUpdateLogDisplayWorkAsync(itemSelection, updateDisplay, restartNotification, silentMode)

        Catch ex As Exception
            BRDebug.ReportError("while updating the Log Display", ex, silentMode)

        Finally
            BRDebug.ExitMethod(DebugMode.Normal, $"stationId:{StationId}, itemSelection:{itemSelection.ToString}")
            _DisplayUpdateSemaphore.Release()
        End Try
        ' Reached only after an exception has been caught and reported.
        Return False
    End Function


#End Region ' Read and Update LogDisplayItems

End Class
