' Handles the volume and position-notification side of a player that forwards settings to two
' engine wrappers and applies volume through a current engine. Wave buffer settings are checked,
' pushed to whichever wrapper exists, then stored. Scheduled volume changes and position
' notifications live in two lists, each locked on itself and matched by Reference. Adding or
' removing an entry recomputes the earliest and latest active times, with -1 second meaning none,
' and raises property-change notifications. The trigger methods raise each entry's event once and
' compare _OpenedFileCounter before and after so they can stop if it changed while handlers ran.
Option Explicit On
Option Strict On
Imports System.ComponentModel
Imports GaldeLio.Common5
Imports GaldeLio.Smx5

Namespace SmoothStream5
Partial Public Class AudioPlayer
    Implements INotifyPropertyChanged
    Implements IDisposable
    Implements IPlayerCallback


    ''' <summary>
    ''' Each event-raising method copies this counter before raising and compares it afterwards. A
    ''' different value makes the method stop its remaining steps.
    ''' </summary>
    Private _OpenedFileCounter As Integer

    ''' <summary>
    ''' Bounds of the playable range: volume-change start times and notification positions are
    ''' passed through ToRange with these bounds, and entries starting after _AudioEnd are rejected.
    ''' </summary>
    Private _AudioStart As TimeSpan
    Private _AudioEnd As TimeSpan

    Private _PlayerReference As Integer
    Private _SMX4Player As SMX4PlayerWrapper
    Private _SMX5Player As SMX5PlayerWrapper
    ''' <summary>
    ''' Volume is applied only through this engine; while it is Nothing, SetPlaybackVolume returns
    ''' at once and _PlayVolume keeps its old value.
    ''' </summary>
    Private _CurrentEngine As PlayerBase

    Private _WaveBufferLengthms As Int32
    Public Property WaveBufferLengthms As Int32
        Get
            Return _WaveBufferLengthms
        End Get
        Set(ByVal value As Int32)
            ' An equal value returns with no notification. A zero or negative value shows a
            ' message box and keeps the old value, so the wrappers and the field stay in step.
            If _WaveBufferLengthms.Equals(value) Then Exit Property
            If value <= 0 Then
                MsgBox("Invalid Buffer Length Specified", MsgBoxStyle.Exclamation)
                Exit Property
            End If
            If _SMX4Player IsNot Nothing Then _SMX4Player.WaveBufferLengthms = value
            If _SMX5Player IsNot Nothing Then _SMX5Player.WaveBufferLengthms = value
            _WaveBufferLengthms = value
            NotifyPropertyChanged("WaveBufferLengthms")
        End Set
    End Property

    Private _NumberWavebuffers As Integer
    Public Property NumberWaveBuffers As Integer
        Get
            Return _NumberWavebuffers
        End Get
        Set(ByVal value As Integer)
            If _NumberWavebuffers.Equals(value) Then Exit Property
            If value <= 0 Then
                MsgBox("Invalid Number of Wave Buffers Specified ", MsgBoxStyle.Exclamation)
                Exit Property
            End If
            ' The wrappers take an Int16. A value above 32767 does not fit, so with VB's default
            ' overflow checking the conversion throws before _NumberWavebuffers changes.
            If _SMX4Player IsNot Nothing Then _SMX4Player.NumberWaveBuffers = CType(value, Int16)
            If _SMX5Player IsNot Nothing Then _SMX5Player.NumberWaveBuffers = CType(value, Int16)
            _NumberWavebuffers = value
            NotifyPropertyChanged("NumberWaveBuffers")
        End Set
    End Property

    ''' <summary>
    ''' _LastVolumeAfterChanges is the level RemoveVolumeChange restores once no active volume
    ''' changes remain.
    ''' </summary>
    Private _LastUserVolume As Single
    Private _LastVolumeAfterChanges As Single

    Private _PlayVolume As Single
    Public Property PlayVolume As Single
        Get
            Return _PlayVolume
        End Get
        Set(ByVal value As Single)

            ' Both last-volume fields record the limited value even when playback volume is
            ' unchanged, so a later restore uses the newest user level.
            value = ToRange(value, 0, 100)
            _LastUserVolume = value
            _LastVolumeAfterChanges = value
            ' The comparison is against the level last applied, which volume changes may have
            ' moved. If _CurrentEngine is Nothing, PropertyChanged is still raised although
            ' _PlayVolume did not change.
            If _PlayVolume <> value Then
                SetPlaybackVolume(value, raiseEvents:=True)
                NotifyPropertyChanged("PlayVolume")
            End If
        End Set
    End Property

    Public Event CurrentVolumeChangedEvent As CurrentVolumeChangedEventEventHandler

    ''' <summary>
    ''' Shared by the PlayVolume setter and by RemoveVolumeChange when it restores the user level;
    ''' limits the value, stores it, passes it to the engine and optionally raises
    ''' CurrentVolumeChangedEvent.
    ''' </summary>
    Private Sub SetPlaybackVolume(newVolume As Single, raiseEvents As Boolean)
        If _CurrentEngine Is Nothing Then Exit Sub
        AppendToSsDebugFile("AudPlay", _PlayerReference, "Start SetPlaybackVolume(" & CStr(newVolume) & ")", DebugMode.Normal, DebugIndent.Indent)
        newVolume = ToRange(newVolume, 0, 100)
        _PlayVolume = newVolume
        ' The counter is copied before the engine call and the event. Both later branches end the
        ' method, so the comparison only picks which log entry closes the indent.
        Dim fileCounter = _OpenedFileCounter
        _CurrentEngine.PlayVolume = newVolume
        If raiseEvents Then
            AppendToSsDebugFile("AudPlay", _PlayerReference, "Raising AudioVolumeChanged Event:" & CStr(newVolume), DebugMode.Normal, DebugIndent.None)
            ' CShort rounds to the nearest even number on a tie, so 50.5 is reported as 50 and
            ' 51.5 as 52.
            RaiseEvent CurrentVolumeChangedEvent(Me, New VolumeChangedEventArgs(CShort(newVolume)))
        End If
        If fileCounter <> _OpenedFileCounter Then
            AppendToSsDebugFile("AudPlay", _PlayerReference, "Exit as file has changed", DebugMode.Normal, DebugIndent.Outdent)
            Exit Sub
        End If
        AppendToSsDebugFile("AudPlay", _PlayerReference, "Finish SetPlaybackVolume", DebugMode.Normal, DebugIndent.Outdent)
    End Sub

#Region "Volume Control Management"

    ''' <summary>
    ''' Every access in this class locks on the list itself. VolumeChanges returns this same list
    ''' instance, not a copy.
    ''' </summary>
    Private ReadOnly _VolumeChanges As List(Of VolumeChange)
    Public ReadOnly Property VolumeChanges As List(Of VolumeChange)
        Get
            Return _VolumeChanges
        End Get
    End Property

    ''' <summary>
    ''' requestedChange refers to the caller's object, so the clamping, Active flag and notification
    ''' flags are written into the caller's instance. That instance replaces an entry with the same
    ''' Reference in its slot or is appended, and the list is then re-sorted.
    ''' </summary>
    Public Function AddVolumeChange(volumeChange As VolumeChange) As Boolean
        AppendToSsDebugFile("AudPlay", _PlayerReference, "Start AddVolumeChange:" & volumeChange.ToString, DebugMode.Normal, DebugIndent.Indent)

        Dim existingIndex As Int32 = -1
        SyncLock _VolumeChanges
            Dim requestedChange = volumeChange
            If requestedChange.StartTime > _AudioEnd Then
                AppendToSsDebugFile("AudPlay", _PlayerReference, "Exit as start is after AudioEnd", DebugMode.Normal, DebugIndent.Outdent)
                Return False
            End If
            ' When no entry has this Reference, FirstOrDefault yields Nothing and IndexOf returns
            ' -1, which selects the append branch.
            existingIndex = _VolumeChanges.IndexOf(_VolumeChanges.Where(Function(v) v.Reference = requestedChange.Reference).Select(Function(v) v).FirstOrDefault)

            requestedChange.StartTime = ToRange(requestedChange.StartTime, _AudioStart, _AudioEnd)
            requestedChange.Active = True

            ' A negative Duration becomes the TimeSpan default, zero.
            If requestedChange.Duration < TimeSpan.Zero Then requestedChange.Duration = Nothing
            requestedChange.StartVolume = ToRange(requestedChange.StartVolume, 0, 100)
            requestedChange.EndVolume = ToRange(requestedChange.EndVolume, 0, 100)
            ' NotifyVolume is only capped at 100; values below zero are kept.
            If requestedChange.NotifyVolume > 100 Then requestedChange.NotifyVolume = 100
            ' All three flags are cleared so a replaced or re-added change can notify again.
            requestedChange.Notified = False
            requestedChange.NotifiedStart = False
            requestedChange.NotifiedEnd = False

            If existingIndex >= 0 Then
                _VolumeChanges.Item(existingIndex) = volumeChange
            Else
                _VolumeChanges.Add(volumeChange)
            End If
        End SyncLock
        ' The flag is cleared before the times are recomputed, since a new change now exists.
        _PostLastVolumeCleanupDone = False
        CheckVolumeChangeTimes()

        AppendToSsDebugFile("AudPlay", _PlayerReference, "Finish AddVolumeChange", DebugMode.Normal, DebugIndent.Outdent)
        Return True
    End Function

    ''' <summary>
    ''' Removes by Reference, recomputes first and last times, and restores _LastVolumeAfterChanges
    ''' when no active change is left. Any exception is swallowed and the removal result is
    ''' returned.
    ''' </summary>
    Public Function RemoveVolumeChange(reference As Int32) As Boolean
        AppendToSsDebugFile("AudPlay", _PlayerReference, "Start RemoveVolumeChange:" & CStr(reference), DebugMode.Normal, DebugIndent.Indent)
        Dim result As Boolean
        Try
            SyncLock _VolumeChanges
                result = _VolumeChanges.Remove(_VolumeChanges.Where(Function(v) v.Reference = reference).Select(Function(v) v).FirstOrDefault)
            End SyncLock
            If result Then CheckVolumeChangeTimes()

            ' This check runs even when nothing was removed. A first time of -1 second means no
            ' active change remains, so the user's last volume is applied again with an event.
            If _FirstVolumeChangeTime = TimeSpan.FromSeconds(-1) And Me.PlayVolume <> _LastVolumeAfterChanges Then
                ' no more pending changes - reset the play volume to the last set
                SetPlaybackVolume(_LastVolumeAfterChanges, raiseEvents:=True)
            End If
        Catch ex As Exception

        End Try
        AppendToSsDebugFile("AudPlay", _PlayerReference, "Finish RemoveVolumeChange", DebugMode.Normal, DebugIndent.Outdent)
        ' Returns whether a matching reference was removed, including after an exception has
        ' been swallowed.
        Return result
    End Function

    ''' <summary>
    ''' Computes from a copy taken under the lock, so the LINQ runs unlocked. Example: active
    ''' changes spanning 2–3 s and 5–8 s give a first time of 2 s and a last time of 8 s. With no
    ''' active changes, both become -1 second.
    ''' </summary>
    Private Sub CheckVolumeChangeTimes()
        If _InhibitVolChangeSorting Then Exit Sub
        ' sort the events in time order
        Dim firstTime = TimeSpan.FromSeconds(-1)
        Dim lastTime = TimeSpan.FromSeconds(-1)
        Dim changesList As List(Of VolumeChange)
        SyncLock _VolumeChanges
            changesList = _VolumeChanges.ToList()
        End SyncLock
        Dim firstEvent = (From valChange In changesList Where valChange.Active Order By valChange.StartTime Ascending Select valChange).FirstOrDefault
        If firstEvent IsNot Nothing Then firstTime = firstEvent.StartTime
        FirstVolumeChangeTime = firstTime
        ' The last time uses the greatest EndTime, not StartTime, so a long early change can set
        ' it.
        Dim lastEvent = (From e In changesList Where e.Active Order By e.EndTime Descending Select e).FirstOrDefault
        If lastEvent IsNot Nothing Then lastTime = lastEvent.EndTime
        LastVolumeChangeTime = lastTime

        ' After sorting, index positions change, so callers of TriggerVolumeChangeEndNotification
        ' need indexes taken after the latest add or remove.
        SortVolumeChangeTimes()
    End Sub
    Private Sub SortVolumeChangeTimes()
        ' List.Sort uses VolumeChange's default comparison; without one it throws
        ' InvalidOperationException.
        If _InhibitVolChangeSorting Then Exit Sub
        SyncLock _VolumeChanges
            _VolumeChanges.Sort()
        End SyncLock
    End Sub
    ''' <summary>
    ''' Raises the end notification once for the entry at eventIndex in the current sorted order. It
    ''' skips inactive or already-notified entries and stops if the counter changed. It then removes
    ''' entries flagged RemoveWhenComplete through RemoveVolumeChange, which also recomputes times
    ''' and may restore volume.
    ''' </summary>
    Private Sub TriggerVolumeChangeEndNotification(ByRef eventIndex As Integer)
        AppendToSsDebugFile("AudPlay", _PlayerReference, "Start FinishedVolumeChangeEvent(" & CStr(eventIndex) & ")", DebugMode.Normal, DebugIndent.Indent)
        Dim change As VolumeChange
        SyncLock _VolumeChanges
            If eventIndex < 0 Or eventIndex >= _VolumeChanges.Count Then
                AppendToSsDebugFile("AudPlay", _PlayerReference, "Exit as Event not found", DebugMode.Normal, DebugIndent.Outdent)
                Exit Sub
            End If
            change = _VolumeChanges(eventIndex)
        End SyncLock
        Dim changeReference As Integer
        Dim removeChange As Boolean = False
        ' The entry is used outside the lock, but as the shared object, so flag writes below are
        ' seen by the list.
        With change
            If Not .Active Then
                AppendToSsDebugFile("AudPlay", _PlayerReference, "Exit as not Active", DebugMode.Normal, DebugIndent.Outdent)
                Exit Sub
            End If ' ignore this change
            changeReference = .Reference
            Dim fileCount = _OpenedFileCounter
            If .NotifiedEnd Then
                AppendToSsDebugFile("AudPlay", _PlayerReference, "Exit as already NotifiedEnd", DebugMode.Normal, DebugIndent.Outdent)
                Exit Sub
            End If
            ' The flag is set before the event is raised, so a handler that re-enters for the same
            ' index exits at the check above.
            .NotifiedEnd = True

            AppendToSsDebugFile("AudPlay", _PlayerReference, "Raise event VolumeChangeEndNotify(" & CStr(.Reference) & ")", DebugMode.Normal, DebugIndent.None)
            RaiseEvent VolumeChangeNotifyEvent(Me, New VolumeNotifyEventArgs(change, VolumeNotifyEventArgs.NotificationTypeEnum.NotifyAtEnd))
            If fileCount <> _OpenedFileCounter Then
                AppendToSsDebugFile("AudPlay", _PlayerReference, "Exit as file has changed", DebugMode.Normal, DebugIndent.Outdent)
                Exit Sub
            End If
            If fileCount <> _OpenedFileCounter Then
                AppendToSsDebugFile("AudPlay", _PlayerReference, "Exit after PlayVolume Set as file has changed", DebugMode.Normal, DebugIndent.Outdent)
                Exit Sub
            End If
            If .RemoveWhenComplete Then removeChange = True
        End With
        ' Removal is done after leaving the With block and goes through the public method, so it
        ' takes the lock again on its own.
        If removeChange Then RemoveVolumeChange(changeReference)
        AppendToSsDebugFile("AudPlay", _PlayerReference, "Finish FinishedVolumeChangeEvent", DebugMode.Normal, DebugIndent.Outdent)
    End Sub
    ''' <summary>
    ''' Also serves as the IPlayerCallback.VolumeChangeNotify event.
    ''' </summary>
    Public Event VolumeChangeNotifyEvent As VolumeChangeNotifyEventEventHandler Implements IPlayerCallback.VolumeChangeNotify

    ''' <summary>
    ''' While the first flag is set, CheckVolumeChangeTimes and SortVolumeChangeTimes return at
    ''' once, so the first and last times and the list order are left as they were.
    ''' </summary>
    Private _InhibitVolChangeSorting As Boolean
    Private _PostLastVolumeCleanupDone As Boolean

    ''' <summary>
    ''' Holds -1 second when no active volume change exists. RemoveVolumeChange tests that value.
    ''' </summary>
    Private _FirstVolumeChangeTime As TimeSpan
    Public Property FirstVolumeChangeTime As TimeSpan
        Get
            Return _FirstVolumeChangeTime
        End Get
        Private Set(value As TimeSpan)
            If _FirstVolumeChangeTime.Equals(value) Then Exit Property
            _FirstVolumeChangeTime = value
            NotifyPropertyChanged("FirstVolumeChangeTime")
        End Set
    End Property
    Private _LastVolumeChangeTime As TimeSpan
    Public Property LastVolumeChangeTime As TimeSpan
        Get
            Return _LastVolumeChangeTime
        End Get
        Private Set(value As TimeSpan)
            If _LastVolumeChangeTime.Equals(value) Then Exit Property
            _LastVolumeChangeTime = value
            NotifyPropertyChanged("LastVolumeChangeTime")
        End Set
    End Property
    ''' <summary>
    ''' Returns the stored object itself, or Nothing when no entry has the reference.
    ''' </summary>
    Public Function GetVolumeChange(reference As Int32) As VolumeChange
        Dim result As VolumeChange
        SyncLock _VolumeChanges
            result = _VolumeChanges.Where(Function(v) v.Reference = reference).Select(Function(v) v).FirstOrDefault
        End SyncLock
        Return result
    End Function
    ''' <summary>
    ''' Builds a new list sorted by Reference, so the caller can change it without touching the
    ''' stored changes.
    ''' </summary>
    Public Function GetVolumeChangeReferences() As List(Of Int32)
        Dim result As List(Of Integer)
        SyncLock _VolumeChanges
            result = _VolumeChanges.OrderBy(Function(v) v.Reference).Select(Function(v) v.Reference).ToList
        End SyncLock
        Return result
    End Function
#End Region

#Region "Position Notification control"
    Private ReadOnly _PositionNotifications As List(Of PositionNotification)
    ''' <summary>
    ''' Same flow as AddVolumeChange, but a Nothing argument returns False. Only the Notified flag
    ''' is reset. A position equal to _AudioEnd is accepted; only later ones are rejected.
    ''' </summary>
    Public Function AddPositionNotification(notification As PositionNotification) As Boolean
        If notification Is Nothing Then Return False
        AppendToSsDebugFile("AudPlay", _PlayerReference, "Start AddPositionNotification:" & notification.ToString, DebugMode.Normal, DebugIndent.Indent)
        Dim existingIndex As Integer = -1
        SyncLock _PositionNotifications
            Dim requestedNotification = notification
            If requestedNotification.Position > _AudioEnd Then
                AppendToSsDebugFile("AudPlay", _PlayerReference, "Exit as start is after AudioEnd", DebugMode.Normal, DebugIndent.Outdent)
                Return False
            End If
            existingIndex = _PositionNotifications.IndexOf(_PositionNotifications.Where(Function(e) e.Reference = requestedNotification.Reference).
                           Select(Function(e) e).FirstOrDefault)

            requestedNotification.Position = ToRange(requestedNotification.Position, _AudioStart, _AudioEnd)
            requestedNotification.Active = True

            requestedNotification.Notified = False

            If existingIndex >= 0 Then
                ' A replacement keeps its slot. This list is never sorted, so its indexes follow
                ' insertion order.
                _PositionNotifications.Item(existingIndex) = notification
            Else
                _PositionNotifications.Add(notification)
            End If
        End SyncLock
        _PostLastPositionCleanupDone = False
        CheckPositionNotifications()

        AppendToSsDebugFile("AudPlay", _PlayerReference, "Finish AddPositionNotification", DebugMode.Normal, DebugIndent.Outdent)
        Return True

    End Function

    Public Function RemovePositionNotification(ByVal reference As Integer, userData As Integer) As Boolean
        AppendToSsDebugFile("AudPlay", _PlayerReference, "Start RemovePositionNotification:" & CStr(reference) & ", " & CStr(userData), DebugMode.Normal, DebugIndent.Indent)

        Dim result As Boolean
        SyncLock _PositionNotifications
            result = _PositionNotifications.Remove(_PositionNotifications.Where(Function(e) e.Reference = reference).Select(Function(e) e).FirstOrDefault)
        End SyncLock

        If result Then CheckPositionNotifications()
        AppendToSsDebugFile("AudPlay", _PlayerReference, "Finish RemovePositionNotification", DebugMode.Normal, DebugIndent.Outdent)
        Return result
    End Function

    ''' <summary>
    ''' Like CheckVolumeChangeTimes but uses Position for both ends and does not sort the list. With
    ''' no active notifications, both times become -1 second.
    ''' </summary>
    Private Sub CheckPositionNotifications()
        If _InhibitPosNotifySorting Then Exit Sub
        ' sort the events in time order
        Dim firstTime = TimeSpan.FromSeconds(-1)
        Dim lastTime = TimeSpan.FromSeconds(-1)
        Dim notificationsList As List(Of PositionNotification)
        SyncLock _PositionNotifications
            notificationsList = _PositionNotifications.ToList()
        End SyncLock
        Dim firstEvent = (From posNotify In notificationsList.Where(Function(e) e.Active).OrderBy(Function(e) e.Position)).FirstOrDefault
        If firstEvent IsNot Nothing Then firstTime = firstEvent.Position
        FirstPositionNotificationTime = firstTime
        Dim lastEvent = (From posNotify In notificationsList.Where(Function(e) e.Active).OrderByDescending(Function(e) e.Position)).FirstOrDefault
        If lastEvent IsNot Nothing Then lastTime = lastEvent.Position
        LastPositionNotificationTime = lastTime
    End Sub
    ''' <summary>
    ''' Raises PositionNotifyEvent once for the entry at eventIndex in insertion order. Exceptions
    ''' from handlers are swallowed; the early exits inside the Try skip the closing log entry.
    ''' </summary>
    Private Sub TriggerPositionNotification(eventIndex As Integer)
        AppendToSsDebugFile("AudPlay", _PlayerReference, "Start FinishedPositionNotifyEvent(" & CStr(eventIndex) & ")", DebugMode.Normal, DebugIndent.Indent)
        Dim notification As PositionNotification
        SyncLock _PositionNotifications
            If eventIndex < 0 Or eventIndex >= _PositionNotifications.Count Then
                AppendToSsDebugFile("AudPlay", _PlayerReference, "Exit as Event not found", DebugMode.Normal, DebugIndent.Outdent)
                Exit Sub
            End If
            notification = _PositionNotifications(eventIndex)
        End SyncLock
        Try
            Dim fileCount As Int32
            With notification
                If Not .Active Then
                    AppendToSsDebugFile("AudPlay", _PlayerReference, "Exit as not Active", DebugMode.Normal, DebugIndent.Outdent)
                    Exit Sub
                End If ' ignore this notification

                fileCount = _OpenedFileCounter
                If .Notified Then
                    AppendToSsDebugFile("AudPlay", _PlayerReference, "Exit as already Notified", DebugMode.Normal, DebugIndent.Outdent)
                    Exit Sub
                End If
                ' Set before raising, so a re-entrant call for the same entry does not raise
                ' twice.
                .Notified = True

                AppendToSsDebugFile("AudPlay", _PlayerReference, "Raise event PositionNotifyEndNotify(" & CStr(.Reference) & ")", DebugMode.Normal, DebugIndent.None)
                RaiseEvent PositionNotifyEvent(Me, New PositionNotifyEventArgs(notification))
                If fileCount <> _OpenedFileCounter Then
                    AppendToSsDebugFile("AudPlay", _PlayerReference, "Exit as file has changed", DebugMode.Normal, DebugIndent.Outdent)
                    Exit Sub
                End If
            End With
        Catch ex As Exception

        End Try
        AppendToSsDebugFile("AudPlay", _PlayerReference, "Finish FinishedPositionNotifyEvent", DebugMode.Normal, DebugIndent.Outdent)
    End Sub
    Public Event PositionNotifyEvent As PositionNotifyEventEventHandler Implements IPlayerCallback.PositionNotifyEvent

    Private _InhibitPosNotifySorting As Boolean
    Private _PostLastPositionCleanupDone As Boolean
    ''' <summary>
    ''' Counts all entries, active or not, under the lock.
    ''' </summary>
    Public ReadOnly Property NumberPositionNotifyEvents As Integer
        Get
            SyncLock _PositionNotifications
                Return _PositionNotifications.Count
            End SyncLock
        End Get
    End Property
    ''' <summary>
    ''' Both notification times hold -1 second when no active notification exists, and raise
    ''' PropertyChanged only when the value actually changes.
    ''' </summary>
    Private _FirstPositionNotificationTime As TimeSpan
    Public Property FirstPositionNotificationTime As TimeSpan
        Get
            Return _FirstPositionNotificationTime
        End Get
        Private Set(value As TimeSpan)
            If _FirstPositionNotificationTime.Equals(value) Then Exit Property
            _FirstPositionNotificationTime = value
            NotifyPropertyChanged("FirstPositionNotificationTime")
        End Set
    End Property
    Private _LastPositionNotificationTime As TimeSpan
    Public Property LastPositionNotificationTime As TimeSpan
        Get
            Return _LastPositionNotificationTime
        End Get
        Private Set(value As TimeSpan)
            If _LastPositionNotificationTime.Equals(value) Then Exit Property
            _LastPositionNotificationTime = value
            NotifyPropertyChanged("LastPositionNotificationTime")
        End Set
    End Property
#End Region

End Class
End Namespace
