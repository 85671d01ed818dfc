' Sends split cue and dump requests to every split player in parallel and reports success when at
' least one player returns True; a successful cue also raises SplitGroupNotification with the
' Opened type. Each public call first logs an event through _Watcher with numeric properties.
' ReadSplitBreakLengthsAsync combines advert break durations from all split-break-enabled players
' into one SplitBreak per requested date. For each player it uses either the player's loaded
' AdvertBreaks or, for a LocalSplitPlayer whose loaded window does not cover the dates, a fresh
' database read.
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5.Splits
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.AdvertBreaks
Imports GaldeLio.MyriadPlayoutCore5.Connections
Imports GaldeLio.MyriadPlayoutCore5.Connections.Responses
Imports GaldeLio.MyriadPlayoutCore5.Schedules
Imports GaldeLio.MyriadPlayoutCore5.Stations
Imports System.ServiceModel

Namespace Splits
Partial Public Class SplitManager
    Inherits MyriadConnectionBase
    Implements Connections.MyriadNetwork.ISplitManager

    Public Async Function CueSplitGroupAsync(groupId As Integer, reference As Integer) As Task(Of Boolean) Implements MyriadNetwork.ISplitManager.CueSplitGroupAsync
        Const dbMode = DebugMode.Normal

        EnterMethod2(dbMode, $"GroupID:{groupId}, reference:{reference}")

        'Track
        Dim properties As New Dictionary(Of String, Double)
        properties("groupId") = groupId
        ' VB converts a Boolean to Double as -1 for True and 0 for False, so a connected manager
        ' records -1.
        properties("isConnected") = Me.IsConnected
        _Watcher.TrackEvent("CueSplitGroup", Nothing, properties)

        'First cue the content, then trigger the playout.
        Dim tasks = (From q In _SplitPlayers Select q.CueSplitGroupAsync(groupId, reference)).ToList()
        ' Task.WhenAll rethrows if any player's task faults, so in that case the exception
        ' propagates and no notification is raised.
        Await Task.WhenAll(tasks)

        ' One True result is enough. An empty _SplitPlayers collection gives False.
        Dim result = tasks.Any(Function(t) t.IsCompleted AndAlso t.Result)

        ' The Opened notification follows the cue, so listeners only act after at least one player
        ' holds the content.
        If result Then
            'Activate the cued split
            RaiseEvent SplitGroupNotification(Me, New MyriadNetwork.SplitGroupNotificationEventArgs(MyriadNetwork.ISplitManager.NotificationTypeEnum.Opened, groupId, reference))
        End If
        ExitMethod2(dbMode, $"Result:{result}")
        Return result
    End Function
    Public Async Function DumpSplitGroupAsync(groupId As Integer, reference As Integer) As Task(Of Boolean) Implements MyriadNetwork.ISplitManager.DumpSplitGroupAsync
        Const dbMode = DebugMode.Normal

        EnterMethod2(dbMode, $"GroupID:{groupId}, reference:{reference}")

        'Track
        Dim properties As New Dictionary(Of String, Double)
        properties("groupId") = groupId
        properties("isConnected") = Me.IsConnected
        _Watcher.TrackEvent("DumpSplitGroup", Nothing, properties)

        ' All players are told to dump, even if some have nothing cued, and their results are
        ' combined the same way as in CueSplitGroupAsync.
        Dim tasks = (From q In _SplitPlayers Select q.DumpSplitGroupAsync(groupId, reference)).ToList()
        Await Task.WhenAll(tasks)

        Dim result = tasks.Any(Function(t) t.IsCompleted AndAlso t.Result)

        ExitMethod2(dbMode, $"Result:{result}")
        Return result
    End Function
    Public Async Function DumpAllSplitGroupsAsync() As Task(Of Boolean) Implements MyriadNetwork.ISplitManager.DumpAllSplitGroupsAsync
        Const dbMode = DebugMode.Normal
        EnterMethod2(dbMode, "")

        'Track
        Dim properties As New Dictionary(Of String, Double)
        properties("isConnected") = Me.IsConnected
        _Watcher.TrackEvent("DumpAllSplitGroups", Nothing, properties)

        Dim tasks = (From s In _SplitPlayers Select t = s.DumpAllSplitGroupsAsync()).ToList()
        Await Task.WhenAll(tasks)
        Dim result = tasks.Any(Function(t) t.IsCompleted AndAlso t.Result)
        ExitMethod2(dbMode, $"Result:{result}")
        Return result
    End Function


    Public Async Function ReadSplitBreakLengthsAsync(breakDates As List(Of DateTime)) As Task(Of List(Of SplitBreak))
        Const dbMode = DebugMode.Normal
        EnterMethod2(dbMode, "")

        ' A null request returns Nothing, while an empty list returns an empty result, so callers
        ' can tell the two apart.
        If breakDates Is Nothing Then
            ExitMethod2(dbMode, $"No break dates object")
            Return Nothing
        End If
        If breakDates.Count = 0 Then
            ExitMethod2(dbMode, $"No break dates requested")
            Return New List(Of SplitBreak)
        End If

        'Only do a one off query so it does not create too many queries in the parallel function
        Dim firstDate = (From d In breakDates Order By d Select d).FirstOrDefault
        Dim lastDate = (From d In breakDates Order By d Select d).LastOrDefault
        Dim splitBreaks As New Dictionary(Of Date, SplitBreak)

        For Each d In breakDates
            Dim breakLength As New SplitBreak(d)
            ' Duplicate entries in breakDates make Add throw, so each requested date must be
            ' unique.
            splitBreaks.Add(d, breakLength)
        Next

        For Each player In _SplitPlayers
            If player.IsSplitBreaksEnabled = False Then
                Continue For
            End If
            Dim storage = player.AdvertBreaks
            ' AndAlso binds tighter than OrElse, so the cached breaks are used when the loaded
            ' window covers both dates, or whenever the player is not a LocalSplitPlayer.
            If firstDate >= player.LoadedAdvertBreaksStartDateUtc AndAlso
                    lastDate <= player.LoadedAdvertBreaksEndDateUtc OrElse
                    TypeOf (player) IsNot LocalSplitPlayer Then
                'Standard query
            Else
                'Use a direct proper query
                Dim splitPlayer = DirectCast(player, LocalSplitPlayer)
                'Prefetch breaks
                Dim prefetchCheck = Await splitPlayer.MyriadDatabase.AdvertBreaksStorage.CheckAndUpdateBreaksAsync(player.StationId, firstDate, lastDate, Nothing)
                ' When the check result is Unknown, the read is skipped and the player's cached
                ' AdvertBreaks stay in use.
                If prefetchCheck IsNot Nothing AndAlso prefetchCheck.Result <> AdvertBreaks.Storage.CheckAndUpdateResults.ResultEnum.Unknown Then
                    'Only read the breaks if checked or updated
                    Dim breakResult = Await splitPlayer.MyriadDatabase.AdvertBreaksStorage.ReadBreaksAsync(player.StationId, firstDate, lastDate, True)
                    If breakResult?.Result IsNot Nothing Then
                        ' Only this local variable is replaced; the player's own AdvertBreaks
                        ' dictionary is left unchanged.
                        storage = New Dictionary(Of Date, AdvertBreak)
                        For Each br In breakResult.Result
                            storage.Add(br.ReferenceDateTimeUtc, br)
                        Next
                    End If
                End If
            End If

            For Each d In breakDates
                Dim breakLength As SplitBreak = splitBreaks(d)

                Dim advertBreak As AdvertBreak = Nothing
                ' A date that this player has no break for leaves that SplitBreak as it is.
                If storage.TryGetValue(d, advertBreak) Then
                    Dim length = advertBreak.GetBreakDuration()
                    ' Negative durations are ignored. A negative ShortestLength means no value has
                    ' been set yet. For example, durations of 30s and 45s from two players give
                    ' ShortestLength 30s and LongestLength 45s.
                    If length >= TimeSpan.Zero Then
                        If breakLength.ShortestLength < TimeSpan.Zero OrElse
                            length < breakLength.ShortestLength Then
                            breakLength.ShortestLength = length
                        End If
                        If length > breakLength.LongestLength Then
                            breakLength.LongestLength = length
                        End If
                    End If
                End If

            Next
        Next

        Dim result = (From b In splitBreaks.Values Select b).ToList

        ExitMethod2(dbMode, $"BreakCount:{result.Count}")
        Return result
    End Function

End Class
End Namespace
