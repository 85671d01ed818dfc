Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.Libraries
Imports GaldeLio.MyriadDatabaseCore5.OnAirControl
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadCore5.StationDirectory
Imports GaldeLio.MyriadPlayoutCore5.Configuration
Imports GaldeLio.MyriadPlayoutCore5.Connections
Imports GaldeLio.MyriadPlayoutCore5.Connections.MyriadNetwork
Imports GaldeLio.MyriadPlayoutCore5.CueSheet
Imports GaldeLio.MyriadDatabaseCore5.PlaylistProvider
Imports GaldeLio.MyriadPlayoutCore5.Scheduling
Imports GaldeLio.MyriadPlayoutCore5.SourcesAndDestinations
Imports GaldeLio.MyriadPlayoutCore5.Twitter
Imports GaldeLio.MyriadDatabaseCore5.AdvertBreaks

Namespace Splits
Partial Public Class SplitManager
    Inherits MyriadConnectionBase
    Implements ISplitManager

    ''' <summary>
    ''' Releases this instance.
    ''' </summary>
    ''' <param name="reason"></param>
    Public Overrides Async Function ReleaseConnectionAsync(reason As ReleaseReasonEnum) As Task Implements IMyriadConnection.ReleaseConnectionAsync

        Debug($"Reason: {reason}")

        ' Waits up to 2000 ms for the status semaphore. A timeout does not stop the release; it
        ' only means the semaphore must not be released at the end.
        Dim wasConnected As Boolean = Await _ConnectionStatusSemaphore.WaitAsync(2000)

        IsConnectionRequested = False

        ' Players are handled one at a time, so each remote disconnect finishes before the next
        ' player starts.
        For Each Splitplayer In _SplitPlayers

            ' Release the OnAirControl
            Splitplayer.OnAir?.ReleaseOnAirControl(ReleaseReasonEnum.SwitchToLocallyMaster, True)

            If TypeOf Splitplayer Is LocalSplitPlayer Then
                MyriadConnectionBase.UnLinkStationNowPlayingInformation(Splitplayer.StationId)
            End If

            ' This is a separate check, not ElseIf, so a player matching both types gets both
            ' steps.
            If TypeOf Splitplayer Is RemoteSplitMaster Then
                Dim splitMaster = DirectCast(Splitplayer, RemoteSplitMaster)
                Await splitMaster.DisconnectFromMasterAsync()
            End If
        Next

        ' This is set after every player is released, even if the semaphore wait timed out.
        IsConnected = False

        ' Update the split status
        UpdateSplitStatus()

        ' Release only when this call acquired the semaphore. Otherwise it would free a count
        ' another caller holds.
        If wasConnected Then
            _ConnectionStatusSemaphore.Release()
        End If

    End Function

    ''' <summary>
    ''' Sends the current show information to the parent connections.
    ''' </summary>
    Public Overrides Async Function SendCurrentShowInfoAsync() As Task(Of Boolean) Implements IMyriadConnection.SendCurrentShowInfoAsync

        Debug()

        ' Get the status for each player
        For Each player In SplitPlayers

            ' Null players and players without external connections are skipped.
            If player?.ExternalConnections IsNot Nothing Then
                ' Are there any connected connections?
                For Each connection In player.ExternalConnections

                    ' These sends are not awaited, so the method returns before they complete and
                    ' any failure is not seen here.
                    connection.SendCurrentShowInfoAsync()
                Next
            End If

            ' Send to remotesplitmaster
            If TypeOf player Is RemoteSplitMaster Then
                Dim splitMaster = DirectCast(player, RemoteSplitMaster)
                splitMaster.SendCurrentShowInfoAsync()
            End If

            ' Send to remotesplitplayer
            If TypeOf player Is RemoteSplitPlayer Then
                Dim splitPlayer = DirectCast(player, RemoteSplitPlayer)
                splitPlayer.SendCurrentShowInfoAsync()
            End If
        Next

        ' Completes synchronously. This only gives the Async method something to await.
        Await Task.CompletedTask

        ' Always True, whatever the individual sends do.
        Return True

    End Function

    ''' <summary>
    ''' Sends the current and next log items to the parent connections.
    ''' </summary>
    Public Overrides Async Function SendCurrentAndNextLogItemsAsync() As Task Implements IMyriadConnection.SendCurrentAndNextLogItemsAsync

        Debug()

        ' Get the status for each player
        For Each player In SplitPlayers

            If player?.ExternalConnections IsNot Nothing Then
                ' Are there any connected connections?
                For Each connection In player.ExternalConnections

                    connection.SendCurrentAndNextLogItemsAsync()
                Next
            End If

            ' Send to remotesplitmaster
            If TypeOf player Is RemoteSplitMaster Then
                Dim splitMaster = DirectCast(player, RemoteSplitMaster)
                splitMaster.SendCurrentAndNextLogItemsAsync()
            End If

            ' Send to remotesplitplayer
            If TypeOf player Is RemoteSplitPlayer Then
                Dim splitPlayer = DirectCast(player, RemoteSplitPlayer)
                splitPlayer.SendCurrentAndNextLogItemsAsync()
            End If
        Next

        Await Task.CompletedTask

    End Function

    ''' <summary>
    ''' Sends the social media message.
    ''' </summary>
    ''' <param name="reference">The reference.</param>
    ''' <param name="message">The message.</param>
    ''' <param name="source">The source number.</param>
    ''' <returns></returns>
    Public Overrides Async Function SendSocialMessageAsync(reference As String, message As String, source As SendSocialMessageSourceEnum) As Task(Of Boolean) Implements IMyriadConnection.SendSocialMessageAsync

        Debug()

        ' Get the status for each player
        For Each player In SplitPlayers

            ' Send to the connected connections
            If player?.ExternalConnections IsNot Nothing Then

                ' Are there any connected connections?
                For Each connection As IMyriadConnection In player.ExternalConnections

                    ' Social messages go only to external connections, not to remote split masters
                    ' or players.
                    connection.SendSocialMessageAsync(reference, message, source)
                Next
            End If
        Next

        Await Task.CompletedTask

        Return True

    End Function

End Class
End Namespace
