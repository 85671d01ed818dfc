Imports GaldeLio.MyriadDatabaseCore5

''' <summary>
''' A View Tile that is relevant for the specified station and is segue editable
''' </summary>
Public Interface IViewTileSegEdit
    Inherits IViewTile

    ''' <summary>
    ''' This class does not derive from EventArgs. The constructor stores the four references
    ''' without checks, so any of them may be Nothing, and handlers can reassign the public fields.
    ''' </summary>
    Class SegEditLogItemEventArgs
        Public Database As MyriadDatabaseBase
        Public StationId As Integer
        Public Item As MyriadDatabaseCore5.LogItem
        Public RelatedItems As MyriadDatabaseCore5.LogItems
        Public Sub New(database As MyriadDatabaseBase, stationId As Integer, item As MyriadDatabaseCore5.LogItem, relatedItems As MyriadDatabaseCore5.LogItems)
            Me.Database = database
            Me.StationId = stationId
            Me.Item = item
            Me.RelatedItems = relatedItems
        End Sub
    End Class
    Event SegEditItem(sender As IViewTileSegEdit, e As SegEditLogItemEventArgs)

End Interface
