Imports System.IO.Ports
Imports System.Linq.Expressions
Imports System.Management
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.Common5.TimeFunctions
Imports GaldeLio.Directory5.EventItem
Imports GaldeLio.HardwareServiceCore5
Imports GaldeLio.Multimedia5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.MyriadLog.ImportLogFactory
Imports GaldeLio.SmoothStream5

Partial Public Class QnxtAudioEngine
    Inherits QaeBase
    Implements IQae

    Private Async Function ChangeModeInternalAsync(params As IQae.ChangeModeParams) As Task(Of Boolean)
        Const DebugThis As DebugMode = DebugMode.Normal
        EnterMethod(DebugThis, params.ToString)

        Dim workingParams = params
        Dim newMode As DbCoreShared.QaeModeEnum = workingParams.NewMode
        ' A SequenceBase of 0 marks a sequence that arrived empty, so it is read again from the
        ' log by its Reference.
        If workingParams.StartSequence.SequenceBase = 0 Then
            'The start sequence passed by Qpc is null as it can't serialise an empty LogItemSequence
            'So we have to re-inflate it
            workingParams.StartSequence = _Log.ReadItemSequence(workingParams.StartSequence.Reference)
        End If

        ' Captured before any state change, because SetStateMode later overwrites the mode and the
        ' standby start path depends on the mode at entry.
        Dim turningOnImmediately As Boolean = _QaeState.Mode = DbCoreShared.QaeModeEnum.Standby

        'Find the actual hour start Item (or first Hour Flags is missing Avert import)
        If workingParams.ActualHourStartItem Is Nothing Then
            Append("Need to Read Hour Start from DB")
            workingParams.ActualHourStartItem = _Log.ReadHourStartItem(workingParams.StartSequence.SequenceBase, params.SilentMode)
        End If
        ' Still missing after the database read. The method gives up with False, and warns the
        ' user only when not silent.
        If workingParams.ActualHourStartItem Is Nothing Then
            workingParams.TimeTaken?.Stop()
            If workingParams.SilentMode = False Then
                MessageBox.Show("The Hour cannot be found in the scheduled log!", "Change Mode", MessageBoxButton.OK, MessageBoxImage.Warning)
            End If
            ExitMethod(DebugThis, "Can't Find Hour Start")
            Return False
        End If

        'Resolve the new mode if required
        If newMode = DbCoreShared.QaeModeEnum.Unknown Then
            'Just query what type of hour it is
            Append("New Mode: Query Log")
            ' Unknown means the hour's own scheduled mode is used.
            newMode = workingParams.ActualHourStartItem.HourMode
            Append("Resolved New Mode: " & newMode.ToString)
        End If

        ' Records the mode before the change and the requested mode after Unknown is resolved but
        ' before any AutoFade downgrade.
        workingParams.MetricsProps("qaeMode") = QaeState.Mode.ToString
        workingParams.MetricsProps("requestedMode") = newMode.ToString
        workingParams.MetricsProps("changeModeReason") = workingParams.Reason.ToString
        workingParams.MetricsProps("promptStartAfterCurrent") = workingParams.PromptStartAfterCurrent.ToString
        workingParams.MetricsProps("StartAfterItemInPlayer") = workingParams.StartAfterItemInPlayer.ToString
        workingParams.MetricsProps("forceTakeOnAirControl") = workingParams.ForceTakeOnAirControl.ToString
        MetricsWatcher.TrackEvent("ChangeMode", workingParams.MetricsProps, Nothing)
        MetricsWatcher.AppCenterTrackEvent("ChangeMode", workingParams.MetricsProps)

        'Determine if we are requesting On-Air control
        'This has to be at least partly synchronous, as Starting Running requires to
        'know what Id the First Scheduled item Id will get
        Dim takeOnAirControl As Boolean = False
        ' Left at its default unless a branch below sets it. It is only read when takeOnAirControl
        ' is True.
        Dim reason As GaldeLio.MyriadDatabaseCore5.OnAirControl.RequestReasonEnum
        If SegEditMode = True Then
            'If we are in segment edit mode then the QAE is behind, we want it to stay behind
            '=> we should not attempt to take on-air control
            takeOnAirControl = False

        ElseIf workingParams.ForceTakeOnAirControl = True Then
            'Special case to always take on-air control regardless
            takeOnAirControl = True
            reason = GaldeLio.MyriadDatabaseCore5.OnAirControl.RequestReasonEnum.Unknown

        ElseIf turningOnImmediately Then
            'When turning on manually, make sure we have have the On-Air Control
            _QaeState.IsStarting = True
            Append("Current Mode: Standby, checking OnAirControllerType")
            If PlayoutSettings Is Nothing = False Then
                With PlayoutSettings.OnAirControl
                    Select Case .ControlMode
                        Case OnAirControl.ControlModeEnum.ReadOnly
                            'Do Nothing
                            takeOnAirControl = False
                        Case OnAirControl.ControlModeEnum.LocalOnly, OnAirControl.ControlModeEnum.Standalone
                            'We can become the On-Air Controller
                            'However we only do that if we turn on after midnight
                            'Otherwise an unsafe edit would cause the Hour Changeover to happen an hour late
                            If params.Reason <> IQae.ChangeModeReasonEnum.HourChangeOver Then
                                ' An hour changeover never takes control here, so a log edit
                                ' cannot push the changeover back by an hour.
                                takeOnAirControl = .TakeAtLogStart
                            End If
                            reason = GaldeLio.MyriadDatabaseCore5.OnAirControl.RequestReasonEnum.ProgrammedStart
                            Append("Take On-Air at Log Start: " & takeOnAirControl)
                    End Select 'On-Air Control Mode
                End With 'Playout Settings OnAirControl
            End If 'Playout Settings present
        End If

        ' The result of the request is only logged. Later steps check IsController again rather
        ' than relying on this result.
        If takeOnAirControl = True AndAlso
            Me._OnAirControl IsNot Nothing AndAlso
            Me._OnAirControl.IsController = False Then
            Append("Request On-Air Control", DebugThis, DebugIndent.Indent)
            Dim result As Boolean = Me._OnAirControl.RequestOnAirControl(reason, False)
            If result = True Then
                Append("Request On-Air Control OK", DebugThis, DebugIndent.Outdent)
            Else
                Append("Request On-Air Control Rejected", DebugThis, DebugIndent.Outdent)
            End If
        End If

        Dim removedAutoFade As Boolean = False
        ' AutoFade is allowed only while this engine holds on-air control. The check follows the
        ' request above, so a rejected request also ends in Fades.
        If newMode = DbCoreShared.QaeModeEnum.AutoFade And (_OnAirControl Is Nothing OrElse _OnAirControl.IsController = False) Then
            'We want Auto Fade but we don't have Control so downgrade to Fades
            Append("Don't have Control so disabling AutoFade Mode")
            newMode = DbCoreShared.QaeModeEnum.Fades
            removedAutoFade = True
        End If

        'If we are already in the requested mode
        If _QaeState.Mode = newMode Then
            ' Returns True without writing history, raising ModeChangedEvent or touching the log.
            ' IsStarting is reset because the standby path may already have set it.
            workingParams.TimeTaken?.Stop()
            _QaeState.IsStarting = False
            ExitMethod(DebugThis, "Already in correct mode so finished")
            Return True
        End If

        'Fix any inconsistencies
        If workingParams.ActualHourStartItem.HourMode <> newMode And removedAutoFade = False Then
            'Hour start and the mode is incorrect, so fix it now
            _Log.ChangeHourMode(workingParams.ActualHourStartItem.SequenceBase, newMode, workingParams.SilentMode)
            ' Skipped when AutoFade was downgraded, so the hour keeps its scheduled AutoFade mode
            ' instead of having Fades written back to the log.
            workingParams.ActualHourStartItem.HourMode = newMode
        End If

        'Handle situation where we are turning on from Standby mode
        If turningOnImmediately = True Then
            'Clear any Played Unplayed "played to" markers as there are no qae items playing yet
            If Me._OnAirControl IsNot Nothing AndAlso Me._OnAirControl.IsController = True Then
                'We are going On Air so remove all Play markers from before the startSequence
                If FullLog IsNot Nothing Then
                    Append("Have On-Air Control so Removing Play Markers")
                    ' Markers are cleared only by the on-air controller, since no engine items are
                    ' playing yet.
                    FullLog.RemoveItemsPlayMarkers(workingParams.StartSequence, Me.SilentMode)
                End If

                'Determine what mode to start in
                If _SplitManagerConnection IsNot Nothing Then
                    ' Waits only while a connection is still being requested. It polls every 50 ms
                    ' for at most 2 seconds, which is about 40 checks, and then carries on whether
                    ' or not it has connected.
                    If _SplitManagerConnection.ConnectionStatus = Connections.IMyriadConnection.StatusEnum.ConnectionRequested Then
                        Dim maxDuration As Date = Date.UtcNow.AddSeconds(2)
                        Const ticksToWait As Integer = 50
                        Do While Date.UtcNow <= maxDuration
                            If _SplitManagerConnection.IsConnected Then
                                Exit Do
                            End If
                            Await Task.Delay(ticksToWait)
                        Loop
                    End If
                    ' If the connection is still down after the wait, no urgent lengths request is
                    ' made and the start continues without it.
                    If _SplitManagerConnection.IsConnected Then
                        'We are connected
                        'Request that it urgently sends us the Lengths
                        SplitLengthsRequest.LengthsNeeded = SplitLengthsRequestStructure.LengthsNeededEnum.UrgentlyNeeded
                    End If
                End If
            End If


            'Do we want to Import Advert logs on Turning on
            If FullLog.StationSettings.AdvertLogs.IsImportEnabled = True AndAlso
                (workingParams.ActualHourStartItem.HourFlags And LogItemFlagsEnum.HourAdvertsMerged) = 0 Then
                ' The from and to times are both the hour start. The import is skipped once the
                ' hour is flagged AdvertImportCompleted.
                Dim mergeAdvertLogsParams As New MyriadLog.MergeAdvertLogsParams(
                            workingParams.ActualHourStartItem.HourStartDateTimeUtc, workingParams.ActualHourStartItem.HourStartDateTimeUtc)
                Dim mergeResult As MyriadLog.MergeAdvertLogResult = Await FullLog.MergeAdvertLogAsync(
                         mergeAdvertLogsParams,
                         If(workingParams.SilentMode = True, MyriadLog.ImportLogReportingEnum.None, MyriadLog.ImportLogReportingEnum.ImportSummaryMonitor))
            End If

            Append("Starting running")
            'Start Running using the selected start points
            Me.SetStateMode(newMode)

            'Pass the start
            Dim startAfterItemInPlayer As Integer = workingParams.StartAfterItemInPlayer
            ' An explicit StartAfterItemInPlayer wins. -1 is passed only when none was given and a
            ' prompt was requested.
            If startAfterItemInPlayer = 0 AndAlso workingParams.PromptStartAfterCurrent = True Then
                'Only Prompt for manual on-air starts
                startAfterItemInPlayer = -1
            End If

            Dim ok As Boolean = Await StartRunningAsync(
                workingParams.StartSequence, startAfterItemInPlayer,
                workingParams.AdoptExistingRunningQaeItems, workingParams.Reason, SilentMode)
            If ok = False Then
                'Error Starting 
                Append("Starting running - Failed")

                'Roll back Mode
                Me.SetStateMode(DbCoreShared.QaeModeEnum.Standby)
                ' On failure the mode is rolled back to Standby, and the requested mode is logged
                ' to history with Error status.
                _Log.LogActionWithDatesToHistory(
                    SecurityLogging.ScheduledLogEventIdsEnum.ModeChanged,
                    workingParams.StartSequence.SequenceBaseDateTimeUtc,
                    Nothing, EnumFunctions.GetEnumDescription(newMode), "", "", DirectoryEventStatusEnum.Error)
                workingParams.TimeTaken?.Stop()
                ' IsStarting is cleared on this exit as well, so a failed start does not leave the
                ' state marked as starting.
                If _QaeState IsNot Nothing Then
                    _QaeState.IsStarting = False
                End If
                ExitMethod(DebugThis, "Exit due to failure")
                Return False

            Else
                Append("Starting Automation OK")
            End If

        Else
            'We are changing mode while already running
            If newMode <> DbCoreShared.QaeModeEnum.AutoFade And (_OnAirControl IsNot Nothing AndAlso _OnAirControl.IsController) Then
                'If we are not going to Auto Fade
                'AND we are the On-Air Controller
                'Then Remove all Trim info
                Append("Changing mode to non AutoFade Mode and DO have on-air control so clearing any trims....")
                ' Iterates a ToList snapshot, so the item collection is not enumerated live while
                ' the awaited calls run.
                For Each qaeItem As QaeBaseItem In _ActiveItems.Items.ToList.Where(Function(g) g.RemainingDuration > TimeSpan.Zero)
                    'Only change it if it is running
                    Append("Removing AutoFade and Restoring")
                    RemoveAutoFadeAndRestoreDropped(qaeItem.LogItem.ItemSequence, True)
                    Await ChangeQaeItemAutoFadeAsync(qaeItem.LogItem.Reference, 0, TimeSpan.Zero, 1)
                Next
            Else
                Append("Didn't remove AutoFade and Restore because in AutoTrim or don't have On-Air Control")
            End If

            Append("Updating Log Times")
            'Update the Log items and associated QaeBaseItems with their correct Durations
            Me.RequestUpdateLogItemTiming(New UpdateLogItemTimingParamsStruct(True, True, True), True)
        End If

        Append("Storing new mode in variables")
        ' Cleared before the final SetStateMode, so the new mode is applied to a state no longer
        ' marked as starting.
        _QaeState.IsStarting = False


        'Set the new State for our QAE
        'Do we need to wait for the on-air Controller to set the state (or request state)?
        SetStateMode(newMode)

        ' History records the mode actually set, which may be Fades after a downgrade.
        _Log.LogActionWithDatesToHistory(
                SecurityLogging.ScheduledLogEventIdsEnum.ModeChanged,
                workingParams.StartSequence.SequenceBaseDateTimeUtc(),
                Nothing, _QaeState.Mode.ToString, "", "", DirectoryEventStatusEnum.Information)

        'Make sure the Engine is running
        If _EngineLoopTask Is Nothing = True Then
            StartEngineLoop()
        End If

        'Only send off events when were are fully started
        Append("Raising ModeChangedEvent")
        ' Raised only after the mode, history and engine loop are in place.
        RaiseEvent ModeChangedEvent(Me, New ModeChangedEventArgs(_QaeState.Mode, workingParams.Reason))

        ' The scheduled list is refreshed on the WPF dispatcher thread, and the method waits for
        ' it before returning.
        Await Application.Current.Dispatcher.InvokeAsync(AddressOf ManualUpdateScheduledList)

        ' TimeTaken is stopped on every exit path, including early returns.
        workingParams.TimeTaken?.Stop()
        ExitMethod(DebugThis, "Finished OK")
        Return True

    End Function

End Class
