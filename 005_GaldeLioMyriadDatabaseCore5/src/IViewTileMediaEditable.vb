Imports System.Windows

''' <summary>
''' Interface for a View tile that allows editing of media items, using the MediaGrid
''' </summary>
Public Interface IViewTileMediaEditable
  Inherits IViewTile

  Event DisplayMediaGridView(sender As FrameworkElement, e As DisplayMediaGridViewEventArgs)

#Region "EventArgs"

  ''' <summary>
  ''' Carries the database, station and media id that a handler needs to open the media grid at a
  ''' given item.
  ''' </summary>
  Class DisplayMediaGridViewEventArgs
    Public Database As MyriadDatabaseBase
    Public StationId As Integer
    Public MediaId As Integer
    Public Sub New(database As MyriadDatabaseBase, stationId As Integer, mediaId As Integer)
      Me.Database = database
      Me.StationId = stationId
      Me.MediaId = mediaId
    End Sub
  End Class
#End Region

End Interface
