Imports GaldeLio.MyriadDatabaseCore5

Namespace Connections.SignalR

    ''' <summary>
    ''' The playout server's word of a station's current and next log items (the server calls
    ''' SetCurrentAndNextLogItemsByCallback with it).
    ''' </summary>
    Public Class NowPlayingEventArgs
        Inherits EventArgs

        Public Sub New()
        End Sub

        Public Sub New(stationId As Integer, items As LogItems)
            Me.StationId = stationId
            Me.Items = items
        End Sub

        Public Property StationId As Integer

        ''' <summary>The item on air first, then the items to come.</summary>
        Public Property Items As LogItems

    End Class

    ''' <summary>
    ''' The playout server's word of the show on air at a station (the server calls
    ''' SetCurrentShowInformationByCallback with it).
    ''' </summary>
    Public Class ShowInformationEventArgs
        Inherits EventArgs

        Public Sub New()
        End Sub

        Public Sub New(stationId As Integer, info As MyriadCore5.NowPlaying.ShowInformation)
            Me.StationId = stationId
            ShowInformation = info
        End Sub

        Public Property StationId As Integer

        Public Property ShowInformation As MyriadCore5.NowPlaying.ShowInformation

    End Class

End Namespace
