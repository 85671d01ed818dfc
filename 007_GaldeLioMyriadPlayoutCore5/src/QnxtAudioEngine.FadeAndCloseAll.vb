' Fades out or closes every item in the completing list: media items go through their player in
' the media engine, and other items use their own fade or close methods. It also builds a
' split-length request for a span of hours after a sequence start. It does this by collecting
' split group ids and hard-break times from the full log and sending them over the split manager
' connection. A timer handler works through the mark-done queue and starts the timer again while
' entries remain.
Imports System.Threading
Imports System.Timers
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5.ListSignalRServer
Imports Newtonsoft.Json
Imports Prism.Regions
Imports GaldeLio.HardwareServiceCore5

Partial Public Class QnxtAudioEngine
    Inherits QaeBase
    Implements IQae

#Region "Methods - Timer"

#Region "Methods - Timer - Go Button"
#End Region

#Region "Methods - Timer - Fade, Close All"

    ''' <summary>
    ''' Async Sub, so callers cannot await it. The media player fade is not awaited, so the loop
    ''' moves on at once, while each non-media fade is awaited in turn.
    ''' </summary>
    Public Overrides Async Sub FadeAllCompletingItems(duration As TimeSpan?)
        DbgEnter("")

        Dim items As List(Of QaeBaseItem) = CompletingItems?.GetAllItems()

        If items Is Nothing OrElse items.Count = 0 Then
            DbgExit("No completing items left")
            Return
        End If

        ' A Nothing duration falls back to the station's go-fade duration, which makes
        ' duration.Value safe to read below.
        If duration Is Nothing Then duration = _Log.StationSettings.Qae.GoFadeDuration

        For Each item As QaeBaseItem In items
            If item.QaeType = QaeBaseItem.QaeItemTypeEnum.MediaItem Then
                ' Media items without a log item are skipped, because the player lookup needs
                ' LogItem.Reference.
                If item.LogItem Is Nothing Then
                    Continue For
                End If
                Dim player As MediaPlayerBase = MediaEngine.MediaPlayers.GetPlayerByMediaId(item.MediaId, item.LogItem.Reference, MediaPlayerState.StatusEnum.Any)
                ' Media players fade to volume 0 from their actual played time. Non-media items
                ' get the database FadeFirePercent in that same argument.
                player?.FadeAsync(player.State.PlayedTimeActual, duration.Value, 0, MediaPlayerState.VolumeChangeReasonEnum.FadeOut)
            Else

                Await item.FadeOutAsync(item.PlayedTime, duration.Value, MyriadDatabase.DatabaseSettings.PlayerVolumes.FadeFirePercent, MediaPlayerState.VolumeChangeReasonEnum.FadeOut)
            End If
        Next


        DbgExit()
    End Sub

    ''' <summary>
    ''' Uses the same routing as FadeAllCompletingItems. Media players are closed with User as the
    ''' action source, and other items are closed at level All.
    ''' </summary>
    Public Overrides Async Sub CloseAllCompletingItems()
        DbgEnter("")

        Dim items As List(Of QaeBaseItem) = CompletingItems?.GetAllItems()

        If items Is Nothing OrElse items.Count = 0 Then
            DbgExit("No completing items left")
            Return
        End If

        For Each item As QaeBaseItem In items
            If item.QaeType = QaeBaseItem.QaeItemTypeEnum.MediaItem Then
                If item.LogItem Is Nothing Then
                    Continue For
                End If
                Dim player As MediaPlayerBase = MediaEngine.MediaPlayers.GetPlayerByMediaId(item.MediaId, item.LogItem.Reference, MediaPlayerState.StatusEnum.Any)
                If player IsNot Nothing Then
                    Await player.CloseAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User)
                End If
            Else
                item.Close(MediaListPlayer.CloseItemLevelEnum.All)
            End If
        Next

        DbgExit()
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Returns True if either the break request or the group request succeeds. It returns False
    ''' when a prerequisite is missing, the read returns Nothing, or neither kind of item is found.
    ''' </summary>
    Private Async Function RequestSplitItemLengthsAsync(startSequence As LogItemSequence, numberOfHours As Int16) As Task(Of Boolean)

        If _MyriadDatabase Is Nothing Then Return False

        If _SplitManagerConnection Is Nothing Then Return False

        If Not _SplitManagerConnection.IsConnected Then Return False

        If FullLog Is Nothing Then Return False

        ' The end sequence base is the start base plus numberOfHours. For example, a 10:00 UTC
        ' base with 3 hours gives 13:00.
        Dim endDate As DateTime = LogItemSequence.GetUtcDateTimeFromSequenceBase(startSequence.SequenceBase)

        endDate = endDate.AddHours(numberOfHours)

        Dim endSequence As New LogItemSequence
        endSequence.SequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(endDate)
        endSequence.SequenceIndex = MyriadLog.SequenceLastHourIndex()

        Dim data As LogItems = FullLog.ReadSplitItems(startSequence, endSequence, _SilentMode)

        If data Is Nothing Then Return False

        Dim splitGroupList As New List(Of Integer)

        Dim breakList As New List(Of Date)

        For Each item As LogItem In data

            Select Case item.ItemType

                Case MyriadItemTypes.Group

                    ' Duplicate group ids are added once. A group whose Information(1) cannot
                    ' convert to Integer is skipped by the empty Catch.
                    Try
                        If Not splitGroupList.Contains(CInt(item.Information(1))) Then
                            splitGroupList.Add(CInt(item.Information(1)))
                        End If
                    Catch ex As Exception

                    End Try

                Case MyriadItemTypes.SplitHardBreak

                    ' Every hard break is kept as a UTC time, including duplicates.
                    breakList.Add(item.ReferenceDateTimeUtc.ToUniversalTime)

            End Select

        Next

        Dim sendmsg As Boolean = False

        If breakList.Count > 0 Then
            ' The requested count is stored whether or not the send below succeeds.
            Interlocked.Exchange(SplitLengthsRequest.NumberBreaksRequested, breakList.Count)
            If Await _SplitManagerConnection.RequestSplitBreakLengthsAsync(breakList) = True Then
                sendmsg = True
            End If
        End If

        If splitGroupList.Count > 0 Then
            Interlocked.Exchange(SplitLengthsRequest.NumberGroupsRequested, splitGroupList.Count)
            If Await _SplitManagerConnection.RequestSplitGroupLengthsAsync(splitGroupList) Then
                sendmsg = True
            End If
        End If

        Return sendmsg

    End Function

    ''' <summary>
    ''' Drains the queue, then restarts the timer only while items remain, so an empty queue leaves
    ''' the timer stopped.
    ''' </summary>
    Private Async Sub MarkDoneTimerElapsed(sender As Object, e As ElapsedEventArgs)

        DbgEnter("", DebugMode.Maximum)

        If _MarkDoneQueue IsNot Nothing AndAlso Not _MarkDoneQueue.IsEmpty Then
            Await ProcessMarkDoneQueueAsync()
        End If

        If _MarkDoneQueue IsNot Nothing AndAlso Not _MarkDoneQueue.IsEmpty Then
            Try
                ' A failure to restart the timer is ignored, and the remaining items stay queued.
                _MarkDoneTimer.Start()
            Catch ex As Exception

            End Try
        End If

        DbgExit("Items left:" & _MarkDoneQueue.Count, DebugMode.Maximum)

    End Sub
End Class
