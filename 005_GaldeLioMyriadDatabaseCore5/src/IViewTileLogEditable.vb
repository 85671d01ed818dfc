' Declares the event a log tile raises to ask for a log view. Its arguments name the database and
' station, and give one starting point: an item, a UTC time or an item sequence.
Imports System.Windows

''' <summary>
''' Interface to view logs on a tile
''' </summary>
Public Interface IViewTileLogEditable
  Inherits IViewTile

  Event DisplayLogView(sender As FrameworkElement, e As DisplayLogViewEventArgs)

  Class DisplayLogViewEventArgs
    Public Database As MyriadDatabaseBase
    Public StationId As Integer
    Public Item As LogItem
    Public SpecificDateTimeUtc As DateTime
    Public SpecificItemSequence As LogItemSequence
    ''' <summary>
    ''' Each constructor sets only one of Item, SpecificDateTimeUtc or SpecificItemSequence, so the
    ''' other two keep their default values. A handler can tell which starting point was given by
    ''' which field is not at its default.
    ''' </summary>
    Public Sub New(database As MyriadDatabaseBase, stationId As Integer, item As LogItem)
      Me.Database = database
      Me.StationId = stationId
      Me.Item = item
    End Sub
    Public Sub New(database As MyriadDatabaseBase, stationId As Integer, specificDateTimeUtc As DateTime)
      Me.Database = database
      Me.StationId = stationId
      Me.SpecificDateTimeUtc = specificDateTimeUtc
    End Sub
    Public Sub New(database As MyriadDatabaseBase, stationId As Integer, specificItemSequence As LogItemSequence)
      Me.Database = database
      Me.StationId = stationId
      Me.SpecificItemSequence = specificItemSequence
    End Sub
  End Class

End Interface
