Namespace Connections

    ''' <summary>
    ''' The kind of outside system a station connection talks to. Stored as its number in the
    ''' StationConnections table's ConnectionType column.
    ''' </summary>
    Public Enum ConnectionTypeEnum
        None = 0
        SqlServer = 1
        Encoder = 2
        Informer = 3
        OCP_5 = 4
        LocalTextTransfer = 5
        NetworkSplit = 6
        RemoteControlRemoteStudio = 7
        JingleControlSplitStudio = 8
    End Enum

End Namespace
