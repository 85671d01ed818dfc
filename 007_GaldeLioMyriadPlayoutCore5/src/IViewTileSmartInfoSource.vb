' A database-backed tile raises two display requests: DisplayItemInfo with
' DisplayInfoItemEventArgs and DisplaySmartInfo with DisplaySmartInfoItemEventArgs. Both argument
' classes expose public fields filled by their single constructor. Item is typed as Object, so
' handlers must cast it.
Imports GaldeLio.MyriadDatabaseCore5

Public Interface IViewTileSmartInfoSource
    Inherits IViewTileDatabase

    Class DisplaySmartInfoItemEventArgs : Inherits EventArgs
        ''' <summary>
        ''' These initialisers, 0 and -1, never survive, because the only constructor overwrites
        ''' every field.
        ''' </summary>
        Public EngineIndex As Integer = 0
        Public StationId As Integer = -1
        Public Item As Object

        Public Sub New(ByVal engineIndex As Integer, ByVal stationId As Integer, ByVal item As Object)
            Me.EngineIndex = engineIndex
            Me.StationId = stationId
            Me.Item = item
        End Sub
    End Class

    Class DisplayInfoItemEventArgs : Inherits EventArgs
        Public StationId As Integer = 0
        Public Item As Object
        Public Qae As QnxtAudioEngine
        Public StationRecentInfo As MyriadDatabaseCore5.Stations.StationRecentInformation

        Public Sub New(ByVal stationId As Integer, ByVal item As Object, ByVal qae As QnxtAudioEngine, ByVal stationRecentInfo As MyriadDatabaseCore5.Stations.StationRecentInformation)
            Me.StationId = stationId
            Me.Item = item
            Me.Qae = qae
            Me.StationRecentInfo = stationRecentInfo
        End Sub
    End Class

    ''' <summary>
    ''' The engine whose SmartInfo display shows this tile's items
    ''' </summary>
    Property SmartInfoEngineId As Integer

    Event DisplayItemInfo(ByVal sender As IViewTileSmartInfoSource, ByVal e As DisplayInfoItemEventArgs)
    Event DisplaySmartInfo(ByVal sender As IViewTileSmartInfoSource, ByVal e As DisplaySmartInfoItemEventArgs)
End Interface
