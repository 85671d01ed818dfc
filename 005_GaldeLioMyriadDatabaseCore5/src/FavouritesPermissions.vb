Imports GaldeLio.Directory5

''' <summary>
''' Per-user favourites permissions (application area 2003): whether the user's own and the
''' shared favourite sets may be edited.
''' </summary>
Public Class FavouritesPermissions
	Inherits MyriadPermissionsBase

	''' <summary>
	''' Both flags are read and written under this area, with ids from PermissionIdsEnum.
	''' </summary>
	Friend Const APP_AREA_ID As Integer = 2003

	''' <summary>
	''' Both flags start as True, so editing is allowed until the permissions list says otherwise.
	''' </summary>
	Private _CanEditPersonal As Boolean = True
	Public Property CanEditPersonal As Boolean
		Get
			Return _CanEditPersonal
		End Get
		Set(value As Boolean)
			' The change is raised only when the value really differs, so syncing equal data
			' raises no event.
			If Not _CanEditPersonal.Equals(value) Then
				_CanEditPersonal = value
				NotifyPropertyChanged("CanEditPersonal")
			End If
		End Set
	End Property

	Private _CanEditShared As Boolean = True
	Public Property CanEditShared As Boolean
		Get
			Return _CanEditShared
		End Get
		Set(value As Boolean)
			If Not _CanEditShared.Equals(value) Then
				_CanEditShared = value
				NotifyPropertyChanged("CanEditShared")
			End If
		End Set
	End Property

	Friend Overrides Sub SyncFromPermissions(permissions As PermissionsList)
		' Each flag is assigned through its property, so a value that changes raises
		' PropertyChanged.
		CanEditPersonal = permissions.GetPermissionData(Of Boolean)(APP_AREA_ID, PermissionIdsEnum.CanEditPersonal, True)
		CanEditShared = permissions.GetPermissionData(Of Boolean)(APP_AREA_ID, PermissionIdsEnum.CanEditShared, True)
	End Sub

	Friend Overrides Sub SyncToPermissions(permissions As PermissionsList)
		permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.CanEditPersonal, CanEditPersonal, True)
		permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.CanEditShared, CanEditShared, True)
	End Sub

	''' <summary>
	''' These numbers are the stored permission ids within the area; changing one would read and
	''' write other entries.
	''' </summary>
	Friend Enum PermissionIdsEnum As Integer
		CanEditPersonal = 1
		CanEditShared = 2
	End Enum
End Class
