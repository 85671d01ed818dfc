Imports GaldeLio.Directory5

''' <summary>
''' All of a user's Myriad permissions, one object per application area.
''' </summary>
Public Class MyriadPermissions
	''' <summary>
	''' Each of the seven area properties starts as its own new instance. Areas reads whichever
	''' instance a property holds at the moment of each sync, so an area replaced through its setter
	''' takes part in the next sync.
	''' </summary>
	Public Property General As New GeneralPermissions
	Public Property MediaItems As New MediaItemsPermissions
	Public Property Favourites As New FavouritesPermissions
	Public Property Log As New LogPermissions
	Public Property Reports As New ReportsPermissions
	Public Property StationConnections As New StationConnectionsPermissions
	Public Property News As New NewsPermissions

	''' <summary>
	''' A fresh array is built on every read, so the syncs always use the current property values. A
	''' property set to Nothing would make the loop call a method on Nothing, so each area must hold
	''' an object before a sync.
	''' </summary>
	Private ReadOnly Property Areas As MyriadPermissionsBase()
		Get
			Return {General, MediaItems, Favourites, Log, Reports, StationConnections, News}
		End Get
	End Property

	''' <summary>
	''' Reads every area from the Directory permissions list.
	''' </summary>
	Public Sub SyncMyriadPermissionsFromPermissions(permissions As PermissionsList)
		' A Nothing list returns at once and leaves every area's current values as they are; it
		' does not clear them.
		If permissions Is Nothing Then Return
		For Each area In Areas
			area.SyncFromPermissions(permissions)
		Next
	End Sub

	''' <summary>
	''' Writes every area into the Directory permissions list.
	''' </summary>
	Public Sub SyncMyriadPermissionsToPermissions(permissions As PermissionsList)
		If permissions Is Nothing Then Return
		For Each area In Areas
			area.SyncToPermissions(permissions)
		Next
	End Sub

	''' <summary>
	''' Every permission of every area, as the Directory registers them.
	''' </summary>
	Public Shared Function GetAllPermissionIDs() As List(Of ApplicationPermissionInfo)
		' This works from each area's id constant and id enum, not from Areas or any instance. A
		' new area therefore has to be added here as well as to the properties and the Areas
		' array.
		Dim result As New List(Of ApplicationPermissionInfo)
		' Each call adds one entry per member of the area's enum, so the list's length is the sum
		' of the member counts of all seven enums.
		result.AddRange(MyriadPermissionsBase.GetPermissionInfos(GeneralPermissions.APP_AREA_ID, GetType(GeneralPermissions.PermissionIdsEnum)))
		result.AddRange(MyriadPermissionsBase.GetPermissionInfos(MediaItemsPermissions.APP_AREA_ID, GetType(MediaItemsPermissions.PermissionIdsEnum)))
		result.AddRange(MyriadPermissionsBase.GetPermissionInfos(FavouritesPermissions.APP_AREA_ID, GetType(FavouritesPermissions.PermissionIdsEnum)))
		result.AddRange(MyriadPermissionsBase.GetPermissionInfos(LogPermissions.APP_AREA_ID, GetType(LogPermissions.PermissionIdsEnum)))
		result.AddRange(MyriadPermissionsBase.GetPermissionInfos(ReportsPermissions.APP_AREA_ID, GetType(ReportsPermissions.PermissionIdsEnum)))
		result.AddRange(MyriadPermissionsBase.GetPermissionInfos(StationConnectionsPermissions.APP_AREA_ID, GetType(StationConnectionsPermissions.PermissionIdsEnum)))
		result.AddRange(MyriadPermissionsBase.GetPermissionInfos(NewsPermissions.APP_AREA_ID, GetType(NewsPermissions.PermissionIdsEnum)))
		Return result
	End Function
End Class
