' Gathers play logs from local players and from a remote engine into one shared list and tells
' subscribers when logs are waiting. Producers append while holding a lock on PlayLogs. A 250 ms
' one-shot timer then raises NewPlayLogsAvailableEvent, so a burst of adds gives one notification.
' Consumers pull a copy with GetPlayLogs and may empty the list in the same locked step.
Imports System.ComponentModel
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.Common5.WPF
Imports GaldeLio.Multimedia5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadMediaEngineCore5.PlayHistory
Imports GaldeLio.SmoothStream5

Partial Public Class MediaEngine

#Region "PlayLog List"
    ''' <summary>
    ''' The adds and GetPlayLogs take their lock on this list object itself.
    ''' </summary>
    Public ReadOnly Property PlayLogs As New List(Of PlayHistory.PlayLogItem)

    ''' <summary>
    ''' In a remote scenario not all of the playlog information is back therefore we centralise ALL playlogs at the head
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents _PlayLogNotifyTimer As New Timers.Timer(250)

    Public Sub AddLocalPlayLog(ByVal playLog As PlayHistory.PlayLogItem)

        Dim reason As DebugMode = DebugMode.Normal
        EnterMethod2(reason, "Playlog: " & If(playLog Is Nothing, "nothing", playLog.MediaId), "AddLocalPlayLog")

        If playLog Is Nothing Then
            ExitMethod2(DebugMode.Normal, "No play log passed in", "AddLocalPlayLog")
            Exit Sub
        End If

        SyncLock PlayLogs
            PlayLogs.Add(playLog)
            ' The oldest entries are trimmed from the front. Because the test is >= 1024, adding
            ' the 1024th entry drops the oldest one, so the list holds at most 1023 entries
            ' afterwards.
            While PlayLogs.Count >= 1024
                PlayLogs.RemoveAt(0)
            End While

            If _PlayLogNotifyTimer IsNot Nothing Then
                Try
                    ' With AutoReset False the timer fires once. Calling Start while it is already
                    ' pending adds no second firing, so several adds within 250 ms produce one
                    ' event.
                    _PlayLogNotifyTimer.AutoReset = False
                    _PlayLogNotifyTimer.Start()

                Catch ex As Exception

                End Try
            Else
                ' With no timer the event is raised at once, while the lock is still held.
                Try
                    If PlayLogs.Count > 0 Then
                        RaiseEvent NewPlayLogsAvailableEvent(Me, New NewPlayLogsAvailableEventArgs(PlayLogs.Count))
                    End If
                Catch ex As Exception

                End Try
            End If

        End SyncLock
        ExitMethod2(DebugMode.Normal, "", "AddLocalPlayLog")

    End Sub

    ''' <summary>
    ''' Unless a SynchronizingObject is set, System.Timers.Timer raises this on a thread-pool
    ''' thread. The Count sent is the list's total, not the number of new logs.
    ''' </summary>
    Private Sub _PlayLogNotifyTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _PlayLogNotifyTimer.Elapsed
        If PlayLogs.Count > 0 Then
            RaiseEvent NewPlayLogsAvailableEvent(Me, New NewPlayLogsAvailableEventArgs(PlayLogs.Count))
        End If
    End Sub

    Public Event NewPlayLogsAvailableEvent(sender As MediaEngine, e As NewPlayLogsAvailableEventArgs)

    Public Function GetPlayLogs(clearPlayLogCache As Boolean) As List(Of PlayHistory.PlayLogItem)
        SyncLock PlayLogs
            ' The copy can be used outside the lock. With clearPlayLogCache True the logs are
            ' handed over once: two calls in a row return the logs, then an empty list.
            Dim result As New List(Of PlayHistory.PlayLogItem)(PlayLogs)
            If clearPlayLogCache Then
                PlayLogs.Clear()
            End If
            Return result
        End SyncLock
    End Function

    Public NotInheritable Class NewPlayLogsAvailableEventArgs
        Inherits EventArgs

        Public Count As Integer

        Public Sub New(ByRef playLogsCount As Integer)
            Count = playLogsCount
        End Sub
    End Class

#End Region

End Class
