Imports GaldeLio.Common5.Metrics


''' <summary>
''' Tile contract: layout state goes in through SetXml and out through GetXml, and the tile is
''' driven by the Start, Restart and Stop calls.
''' </summary>
Public Interface IViewTile
	ReadOnly Property MetricsWatcher As ViewWatcher
	ReadOnly Property TileTitle As String
	ReadOnly Property HasRibbon As Boolean
	Property IsRibbonMinimised As Boolean
	Function SetXml(x As XElement, layoutBasePath As String) As Boolean
	Function GetXml() As XElement

	Sub StartTile()
	Sub RestartTile()
	''' <summary>
	''' The unloading argument lets a tile tell a final unload apart from a stop it may be
	''' restarted from.
	''' </summary>
	Sub StopTile(unloading As Boolean)
	Sub ProcessUserLoggingOut()
	''' <summary>
	''' Provides association to the Shared Settings available to all Plugins, Views, Tiles, Windows and Widgets
	''' </summary>
	''' <returns></returns>
	Property SharedSettings As SharedSettings
	Property CurrentUser As MyriadUser
	Property LayoutEditingActive As Boolean

End Interface

''' <summary>
''' For tiles needing the full database. Tiles needing only MyriadDatabaseBase use
''' IViewTileDatabaseBasic instead.
''' </summary>
Public Interface IViewTileDatabase
	Inherits IViewTile

	Property MyriadDatabase As MyriadDatabase
	Property AppCallback As IAppCallback
End Interface

''' <summary>
''' Declares AppCallback like IViewTileDatabase, so a class implementing both must map one
''' property to both members.
''' </summary>
Public Interface IViewTileDatabaseBasic
	Inherits IViewTile

	Property MyriadDatabaseBasic As MyriadDatabaseBase
	Property AppCallback As IAppCallback
End Interface

Public Interface IViewTileStation
	Inherits IViewTile

	''' <summary>
	''' Indicates whether the Station should be locked to a specific id
	''' or whether the user should be able to change station
	''' </summary>
	''' <returns></returns>
	Property LockToStationId As Integer

	''' <summary>
	''' The current station Id that should be used throughout all functions in this view
	''' WARNING: Do not enumerate though this as it could change while your Loop is in progress
	''' </summary>
	''' <returns></returns>
	Property StationId As Integer

	''' <summary>
	''' The Station Id used in the Attributes (i.e. the Station Id of the Default Values to show)
	''' </summary>
	''' <returns></returns>
	Property AttributesStationId As Integer
End Interface
