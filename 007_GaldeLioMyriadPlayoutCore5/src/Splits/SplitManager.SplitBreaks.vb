' Fans split-break commands out to every split player and collapses the per-player results into
' one Boolean. For break lengths, it reads them locally and raises SplitBreaksInformation when
' local splits exist; otherwise it hands the request, without waiting, to the first remote split
' master that has a connection. Play, cue and dump each record a tracking event through _Watcher,
' start one task per player, await them all, and succeed if any player returned True. Play and cue
' also raise SplitBreakNotification on success; dump does not.
Imports System.Management
Imports System.Runtime.Remoting.Messaging
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Windows
Imports GaldeLio.Common5.Dialogs
Imports GaldeLio.Common5.Events
Imports GaldeLio.Common5.Extensions
Imports GaldeLio.Common5.Logging
Imports GaldeLio.Common5.Wpf.Dialogs
Imports GaldeLio.MyriadCore5.Breaks
Imports GaldeLio.MyriadCore5.Commands
Imports GaldeLio.MyriadCore5.Interfaces
Imports GaldeLio.MyriadCore5.Splits
Imports GaldeLio.MyriadCore5.Splits.Interfaces
Imports GaldeLio.MyriadCore5.Splits.Log
Imports GaldeLio.MyriadCore5.System
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.Breaks
Imports GaldeLio.MyriadDatabaseCore5.Templates
Imports GaldeLio.MyriadMediaEngineCore5.WaveLibrary.WaveCore
Imports GaldeLio.MyriadPlayoutCore5.Breaks
Imports GaldeLio.MyriadPlayoutCore5.Connections
Imports GaldeLio.MyriadPlayoutCore5.Connections.MyriadNetwork
Imports GaldeLio.MyriadPlayoutCore5.Events

Namespace Splits
Partial Public Class SplitManager
    Inherits MyriadConnectionBase
    Implements ISplitManager

#Region "Request Break Lengths"

    ''' <summary>
    ''' Returns False only for a null list; an empty list counts as success with nothing requested.
    ''' On the remote-only path, True means the request was started, not that lengths arrived.
    ''' </summary>
    Async Function RequestSplitBreakLengthsAsync(ByVal breakDates As List(Of Date)) As Task(Of Boolean) Implements ISplitManager.RequestSplitBreakLengthsAsync
        ' One debug level shared by every log call in this method.
        Const requestDebugMode As DebugMode = DebugMode.Maximum

        ___BRDebug.EnterMethod2(requestDebugMode)

        If breakDates Is Nothing Then
            ___BRDebug.ExitMethod2(requestDebugMode, "No Break Dates object")
            Return False
        ElseIf breakDates.Count = 0 Then
            ___BRDebug.ExitMethod2(requestDebugMode, "No Break Dates requested")
            Return True
        End If

        '
        ' MasterSplitStreamPlayer already has this request handled
        '
        If Not HasAnyLocalSplits Then
            ' Looks for the first remote master with a live connection. If none has one, nothing
            ' is requested and the method still returns True.
            For Each spl In _SplitPlayers

                '
                ' Request from all remote slaves, and we are done
                '
                If TypeOf (spl) Is RemoteSplitMaster Then
                    With DirectCast(spl, RemoteSplitMaster)
                        If .RemoteSplitMasterConnection IsNot Nothing Then
                            ' The task is not awaited, so the method returns before the remote
                            ' replies. Exceptions from the proxy call are caught and logged inside
                            ' the task, so the caller never sees them.
                            Task.Run(Async Function()
                                         Try
                                             ___BRDebug.Append("Requesting...", requestDebugMode)
                                             ' The response is used here only to log its count; it
                                             ' is not raised as an event on this path.
                                             Dim resp = Await .RemoteSplitMasterConnection.Proxy.ReadSplitBreakLengths(breakDates)
                                             ___BRDebug.Append("Response:" & resp.Count, requestDebugMode)
                                         Catch ex As Exception
                                             ___BRDebug.AppendException(requestDebugMode, ex)
                                         End Try
                                     End Function
                                     )
                            Exit For     ' If multiple remote slaves? Still only do it for the first one.
                        End If
                    End With
                End If
            Next
            ___BRDebug.ExitMethod2(requestDebugMode, "Success - async requested from remote splits")
            Return True
        End If

        '
        ' Get break lengths directly
        '
        Dim breaksInfo = Await ReadSplitBreakLengthsAsync(breakDates)


        '
        ' Notify UI
        '
        Dim args = New SplitBreakInfoEventArgs With {
            .BreakInfos = breaksInfo
        }

        ' Subscribers receive whatever ReadSplitBreakLengthsAsync returned, and they run before
        ' this method returns True.
        RaiseEvent SplitBreaksInformation(Me, args)

        ___BRDebug.ExitMethod2(requestDebugMode, "Success following fresh ReadSplitBreakLengths")
        Return True
    End Function

#End Region

#Region "Play"

    ''' <summary>
    ''' Asks every player to play the break and reports success if at least one accepted.
    ''' </summary>
    Async Function PlaySplitBreakAsync(ByVal breakDateUtc As Date, ByVal reference As Integer) As Task(Of Boolean) Implements ISplitManager.PlaySplitBreakAsync

        ___BRDebug.EnterMethod2(DebugMode.Normal, $"breakDateUtc:{breakDateUtc}, reference:{reference}")

        ' The Date is converted implicitly to its string form to fit the string dictionary.
        Dim trackEvent = New Dictionary(Of String, String) From {
             {"breakDateUtc", breakDateUtc}
        }
        ' CInt of a VB Boolean gives -1 for True, so a connected manager records -1 and a
        ' disconnected one 0.
        Dim trackEventDouble = New Dictionary(Of String, Double) From {
             {"isConnected", CInt(IsConnected)}
        }
        _Watcher.TrackEvent("PlaySplitBreak", trackEvent, trackEventDouble)

        ' ToList starts every player call now. Without it, the lazy Select would be enumerated
        ' again by WhenAll and Any, calling each player twice.
        Dim tasks As List(Of Task(Of Boolean)) = _SplitPlayers.Select(Function(s As SplitPlayerBase) s.PlaySplitBreakAsync(breakDateUtc, reference)).ToList()
        ' If any player task faults, this Await rethrows, so no notification is raised and the
        ' exit log is skipped.
        Await Task.WhenAll(tasks)

        ' All tasks are complete once WhenAll returns, so Result does not block. For example,
        ' players returning False, True, False give True, and an empty player list gives False.
        Dim playing As Boolean = tasks.Any(Function(t) t.IsCompleted AndAlso t.Result)
        If playing Then
            RaiseEvent SplitBreakNotification(Me, New SplitBreakNotificationEventArgs(ISplitManager.NotificationTypeEnum.Playing, breakDateUtc))
        End If

        ___BRDebug.ExitMethod2(DebugMode.Normal, $"Result:{playing}")

        Return playing
    End Function

#End Region

#Region "Cue"

    ''' <summary>
    ''' Same fan-out as play, but the success notification is Opened rather than Playing.
    ''' </summary>
    Async Function CueSplitBreakAsync(ByVal breakDateUtc As Date, ByVal reference As Integer) As Task(Of Boolean) Implements ISplitManager.CueSplitBreakAsync

        ___BRDebug.EnterMethod2(DebugMode.Normal, $"breakDateUtc:{breakDateUtc}, reference:{reference}")
        Dim trackEvent = New Dictionary(Of String, String) From {
             {"breakDateUtc", breakDateUtc}
        }
        Dim trackEventDouble = New Dictionary(Of String, Double) From {
             {"isConnected", CInt(IsConnected)}
        }
        _Watcher.TrackEvent("CueSplitBreak", trackEvent, trackEventDouble)

        ' ToList for the same reason as in play: each player's cue runs exactly once.
        Dim tasks As List(Of Task(Of Boolean)) = _SplitPlayers.Select(Function(s As SplitPlayerBase) s.CueSplitBreakAsync(breakDateUtc, reference)).ToList()
        Await Task.WhenAll(tasks)

        ' Any single player opening the break is enough to report it opened.
        Dim opened As Boolean = tasks.Any(Function(t) t.IsCompleted AndAlso t.Result)
        If opened Then
            RaiseEvent SplitBreakNotification(Me, New SplitBreakNotificationEventArgs(ISplitManager.NotificationTypeEnum.Opened, breakDateUtc))
        End If

        ___BRDebug.ExitMethod2(DebugMode.Normal, $"Result:{opened}")

        Return opened
    End Function

#End Region

#Region "Dump (Before and After)"

    ''' <summary>
    ''' Same fan-out pattern for dumping one break, but no SplitBreakNotification is raised on
    ''' success.
    ''' </summary>
    Async Function DumpSplitBreakAsync(ByVal breakDateUtc As Date, ByVal reference As Integer) As Task(Of Boolean) Implements ISplitManager.DumpSplitBreakAsync

        ___BRDebug.EnterMethod2(DebugMode.Normal, $"breakDateUtc:{breakDateUtc}, reference:{reference}")
        Dim trackEvent = New Dictionary(Of String, String) From {
             {"breakDateUtc", breakDateUtc}
        }
        Dim trackEventDouble = New Dictionary(Of String, Double) From {
             {"isConnected", CInt(IsConnected)}
        }
        _Watcher.TrackEvent("DumpSplitBreak", trackEvent, trackEventDouble)

        Dim tasks As List(Of Task(Of Boolean)) = _SplitPlayers.Select(Function(s As SplitPlayerBase) s.DumpSplitBreakAsync(breakDateUtc, reference)).ToList()
        Await Task.WhenAll(tasks)
        ' Follows the same any-of rule: True when at least one player dumped the break.
        Dim dumped As Boolean = tasks.Any(Function(t) t.IsCompleted AndAlso t.Result)

        ___BRDebug.ExitMethod2(DebugMode.Normal, $"Result:{dumped}")

        Return dumped
    End Function

    ''' <summary>
    ''' Dumps every split break on every player, with no date or reference to narrow it.
    ''' </summary>
    Async Function DumpAllSplitBreaksAsync() As Task(Of Boolean) Implements ISplitManager.DumpAllSplitBreaksAsync

        ___BRDebug.EnterMethod2(DebugMode.Normal)
        Dim trackEventDouble = New Dictionary(Of String, Double) From {
             {"isConnected", CInt(IsConnected)}
        }
        ' This event has no string properties, so Nothing is passed in place of that dictionary.
        _Watcher.TrackEvent("DumpAllSplitBreaks", Nothing, trackEventDouble)

        Dim tasks As List(Of Task(Of Boolean)) = _SplitPlayers.Select(Function(s As SplitPlayerBase) s.DumpAllSplitBreaksAsync()).ToList()
        Await Task.WhenAll(tasks)
        ' Follows the same any-of rule, so an empty player list yields False.
        Dim dumped As Boolean = tasks.Any(Function(t) t.IsCompleted AndAlso t.Result)

        ___BRDebug.ExitMethod2(DebugMode.Normal, $"Result:{dumped}")

        Return dumped
    End Function

#End Region

End Class
End Namespace
