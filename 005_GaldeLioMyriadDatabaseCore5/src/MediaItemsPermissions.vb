Imports GaldeLio.Directory5

''' <summary>
''' Per-user media permissions (application area 2002): the personal media id range, whether
''' personal media may be edited and whether items may be exported to a local folder.
''' </summary>
Public Class MediaItemsPermissions
	Inherits MyriadPermissionsBase

	Friend Const APP_AREA_ID As Integer = 2002

	Private _AllowEditPersonalMedia As Boolean = True
	Public Property AllowEditPersonalMedia As Boolean
		Get
			Return _AllowEditPersonalMedia
		End Get
		Set(value As Boolean)
			If Not _AllowEditPersonalMedia.Equals(value) Then
				_AllowEditPersonalMedia = value
				NotifyPropertyChanged("AllowEditPersonalMedia")
			End If
		End Set
	End Property

	Private _PersonalMediaRangeStartId As Integer
	''' <summary>
	''' First media id of the user's personal range (0 when the user has none).
	''' </summary>
	Public Property PersonalMediaRangeStartId As Integer
		Get
			Return _PersonalMediaRangeStartId
		End Get
		Set(value As Integer)
			If _PersonalMediaRangeStartId <> value Then
				_PersonalMediaRangeStartId = value
				NotifyPropertyChanged("PersonalMediaRangeStartId")
			End If
		End Set
	End Property

	Private _PersonalMediaRangeEndId As Integer
	Public Property PersonalMediaRangeEndId As Integer
		Get
			Return _PersonalMediaRangeEndId
		End Get
		Set(value As Integer)
			If _PersonalMediaRangeEndId <> value Then
				_PersonalMediaRangeEndId = value
				NotifyPropertyChanged("PersonalMediaRangeEndId")
			End If
		End Set
	End Property

	Private _CanExportLocally As Boolean = True
	Public Property CanExportLocally As Boolean
		Get
			Return _CanExportLocally
		End Get
		Set(value As Boolean)
			If Not _CanExportLocally.Equals(value) Then
				_CanExportLocally = value
				NotifyPropertyChanged("CanExportLocally")
			End If
		End Set
	End Property

	Friend Overrides Sub SyncFromPermissions(permissions As PermissionsList)
		AllowEditPersonalMedia = permissions.GetPermissionData(Of Boolean)(APP_AREA_ID, PermissionIdsEnum.AllowEditPersonalMedia, True)
		PersonalMediaRangeStartId = permissions.GetPermissionData(Of Integer)(APP_AREA_ID, PermissionIdsEnum.PersonalMediaRangeStartId, 0)
		PersonalMediaRangeEndId = permissions.GetPermissionData(Of Integer)(APP_AREA_ID, PermissionIdsEnum.PersonalMediaRangeEndId, 0)
		CanExportLocally = permissions.GetPermissionData(Of Boolean)(APP_AREA_ID, PermissionIdsEnum.CanExportLocally, True)
	End Sub

	Friend Overrides Sub SyncToPermissions(permissions As PermissionsList)
		permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.AllowEditPersonalMedia, AllowEditPersonalMedia, True)
		permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.PersonalMediaRangeStartId, PersonalMediaRangeStartId, 0)
		permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.PersonalMediaRangeEndId, PersonalMediaRangeEndId, 0)
		permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.CanExportLocally, CanExportLocally, True)
	End Sub

	Friend Enum PermissionIdsEnum As Integer
		AllowEditPersonalMedia = 1
		<EnumFunctions.EnumValueType(GetType(Integer))> PersonalMediaRangeStartId = 2
		<EnumFunctions.EnumValueType(GetType(Integer))> PersonalMediaRangeEndId = 3
		CanExportLocally = 4
	End Enum
End Class
