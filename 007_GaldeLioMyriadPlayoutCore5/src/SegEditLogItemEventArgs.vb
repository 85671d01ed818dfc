' Adds the LogSegEditItem event to the partial IViewTileScheduledLog interface, declared through
' the explicit SegEditItemEventHandler delegate. Its argument class holds the database, station
' id, one LogItem and a LogItems collection of related items. All of these are public fields
' copied from the constructor.
Imports GaldeLio.MyriadDatabaseCore5

Partial Public Interface IViewTileScheduledLog

    Class SegEditLogItemEventArgs : Inherits EventArgs
        Public Database As MyriadDatabaseBase
        Public StationId As Integer
        Public Item As MyriadDatabaseCore5.LogItem
        Public RelatedItems As MyriadDatabaseCore5.LogItems

        Public Sub New(ByVal database As MyriadDatabaseBase, ByVal stationId As Integer, ByVal item As MyriadDatabaseCore5.LogItem, ByVal relatedItems As MyriadDatabaseCore5.LogItems)
            Me.Database = database
            Me.StationId = stationId
            Me.Item = item
            Me.RelatedItems = relatedItems
        End Sub
    End Class

    Delegate Sub SegEditItemEventHandler(ByVal sender As IViewTileScheduledLog, ByVal e As SegEditLogItemEventArgs)

    Event LogSegEditItem As SegEditItemEventHandler
End Interface
