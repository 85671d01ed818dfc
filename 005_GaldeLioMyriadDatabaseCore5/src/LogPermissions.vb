''' <summary>
''' Per-user log editing permissions for application area 2004, plus an optional map of the
''' stations and hours the user may access. Setters notify only on a real change.
''' </summary>
Public Class LogPermissions
	Inherits MyriadPermissionsBase

#Region "Internal Fields"
	Friend Const APP_AREA_ID As Integer = 2004
#End Region
#Region "Private Fields"
	''' <summary>
	''' These defaults match those used when reading and writing the store.
	''' </summary>
	Private _CanEditLog As Boolean = True
	Private _CanLockUnlockItems As Boolean = True
	Private _CanMassEditLog As Boolean = True
	Private _CanMassEditLogRemotely As Boolean = True
	Private _CanEditOnAirHourAnywhere As Boolean = False
	Private _CanRecordVoiceLinks As Boolean = True
	Private _RestrictStationAccess As Boolean = False
	Private _AllowedStationHours As New Dictionary(Of String, Dictionary(Of Integer, Dictionary(Of Integer, List(Of GaldeLio.Directory5.MyriadPlayoutSecurity.AllowedStationHoursInfo)))) ' Station Log Date Hour List Of Permissions
#End Region
#Region "Public Properties"

	''' <summary>
	''' LogPermissions - Whether or not the currently open log can be edited by the user
	''' </summary>
	Public Property CanEditLog As Boolean

		Get
			Return _CanEditLog
		End Get

		Set
			If Not _CanEditLog.Equals(Value) Then
				_CanEditLog = Value
				' Clearing log editing clears the flags that depend on it. The mass edit flags
				' are left as they are.
				If Not _CanEditLog Then
					CanEditOnAirHourAnywhere = False
					CanRecordVoiceLinks = False
					CanLockUnlockItems = False
				End If
				NotifyPropertyChanged("CanEditLog")
			End If
		End Set

	End Property

	''' <summary>
	''' LogPermissions - Whether or not items can be locked or unlocked by the user
	''' </summary>
	Public Property CanLockUnlockItems As Boolean

		Get
			Return _CanLockUnlockItems
		End Get

		Set
			If Not _CanLockUnlockItems.Equals(Value) Then
				_CanLockUnlockItems = Value
				NotifyPropertyChanged("CanLockUnlockItems")
			End If
		End Set

	End Property

	''' <summary>
	''' LogPermissions - Whether or not the menu option to mass modify the log can be used by this user
	''' </summary>
	Public Property CanMassEditLog As Boolean

		Get
			Return _CanMassEditLog
		End Get

		Set
			If Not _CanMassEditLog.Equals(Value) Then
				_CanMassEditLog = Value
				' Enabling mass edit forces log editing and item locking on. Disabling it
				' changes nothing else.
				If _CanMassEditLog Then
					CanEditLog = True
					CanLockUnlockItems = True
				End If
				NotifyPropertyChanged("CanMassEditLog")
			End If
		End Set

	End Property

	''' <summary>
	''' LogPermissions - Whether or not this user can mass edit the current log from a remote site
	''' </summary>
	Public Property CanMassEditLogRemotely As Boolean

		Get
			Return _CanMassEditLogRemotely
		End Get

		Set
			If Not _CanMassEditLogRemotely.Equals(Value) Then
				_CanMassEditLogRemotely = Value
				' Same rule as CanMassEditLog.
				If _CanMassEditLogRemotely Then
					CanEditLog = True
					CanLockUnlockItems = True
				End If
				NotifyPropertyChanged("CanMassEditLogRemotely")
			End If
		End Set

	End Property

	''' <summary>
	''' LogPermissions - Whether or not the current delivery hour can be edited by the user
	''' </summary>
	Public Property CanEditOnAirHourAnywhere As Boolean

		Get
			Return _CanEditOnAirHourAnywhere
		End Get

		Set
			If Not _CanEditOnAirHourAnywhere.Equals(Value) Then
				_CanEditOnAirHourAnywhere = Value
				NotifyPropertyChanged("CanEditOnAirHourAnywhere")
			End If
		End Set

	End Property

	''' <summary>
	''' LogPermissions - Whether or not this user can record voicetracks from Myriad, Myriad Anywhere or Myriad Remote.
	''' </summary>
	Public Property CanRecordVoiceLinks As Boolean

		Get
			Return _CanRecordVoiceLinks
		End Get

		Set
			If Not _CanRecordVoiceLinks.Equals(Value) Then
				_CanRecordVoiceLinks = Value
				NotifyPropertyChanged("CanRecordVoiceLinks")
			End If
		End Set

	End Property

	''' <summary>
	''' LogPermissions - Whether or not this user is restricted to certain stations or hours on the stations they have access to.
	''' </summary>
	Public Property RestrictStationAccess As Boolean

		Get
			Return _RestrictStationAccess
		End Get

		Set
			If Not _RestrictStationAccess.Equals(Value) Then
				_RestrictStationAccess = Value
				NotifyPropertyChanged("RestrictStationAccess")
			End If
		End Set

	End Property

	''' <summary>
	''' LogPermissions - The station and hours this user is allowed to access if not allowed all stations or hours.
	''' </summary>
	Public Property AllowedStationHours As Dictionary(Of String, Dictionary(Of Integer, Dictionary(Of Integer, List(Of GaldeLio.Directory5.MyriadPlayoutSecurity.AllowedStationHoursInfo)))) ' Station Log Date Hour List Of Permissions

		Get
			' The dictionary is recreated when Nothing, so callers and the serializer always
			' get a dictionary, empty at minimum.
			If _AllowedStationHours Is Nothing Then
				_AllowedStationHours = New Dictionary(Of String, Dictionary(Of Integer, Dictionary(Of Integer, List(Of GaldeLio.Directory5.MyriadPlayoutSecurity.AllowedStationHoursInfo))))
			End If
			Return _AllowedStationHours
		End Get

		Set
			' Dictionary.Equals compares references, so any new instance notifies even with
			' equal contents. Edits made in place to the returned dictionary raise no
			' notification.
			If _AllowedStationHours Is Nothing OrElse Not _AllowedStationHours.Equals(Value) Then
				_AllowedStationHours = Value
				NotifyPropertyChanged("AllowedStationHours")
			End If
		End Set

	End Property
#End Region
#Region "Internal Methods"

	''' <summary>
	''' Synchronize properties to Myriad Security permissions stored in the Directory
	''' </summary>
	''' <param name="permissions"></param>
	Friend Overrides Sub SyncToPermissions(ByVal permissions As GaldeLio.Directory5.PermissionsList)
		'store the given permission values
		permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.CanLockUnlockItems, CanLockUnlockItems, True)
		permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.CanMassEditLog, CanMassEditLog, True)
		permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.CanMassEditLogRemotely, CanMassEditLogRemotely, True)
		permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.CanEditOnAirHourAnywhere, CanEditOnAirHourAnywhere, False)
		permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.CanRecordVoiceLinks, CanRecordVoiceLinks, True)
		permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.CanEditLog, CanEditLog, True)
		permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.RestrictStationAccess, RestrictStationAccess, False)
		' The flags above are already written before this point. If serializing throws, the
		' station hours entry is not written at all.
		Try
			' IgnoreAndPopulate leaves out members that equal their default values, which
			' keeps the stored JSON smaller.
			Dim json As String = Newtonsoft.Json.JsonConvert.SerializeObject(AllowedStationHours, New Newtonsoft.Json.JsonSerializerSettings() With {.DefaultValueHandling = Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate})
			permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.AllowedStationHours, json, "")
		Catch ex As Exception
			' do nothing here because the old data is good.
		End Try
	End Sub

	''' <summary>
	''' Synchronize properties from Myriad Security permissions stored in the Directory
	''' </summary>
	''' <param name="permissions"></param>
	Friend Overrides Sub SyncFromPermissions(ByVal permissions As GaldeLio.Directory5.PermissionsList)

		'gather data from the incoming permissions list
		CanMassEditLog = permissions.GetPermissionData(Of Boolean)(APP_AREA_ID, PermissionIdsEnum.CanMassEditLog, True)
		CanMassEditLogRemotely = permissions.GetPermissionData(Of Boolean)(APP_AREA_ID, PermissionIdsEnum.CanMassEditLogRemotely, True)
		CanEditLog = permissions.GetPermissionData(Of Boolean)(APP_AREA_ID, PermissionIdsEnum.CanEditLog, True)
		CanEditOnAirHourAnywhere = permissions.GetPermissionData(Of Boolean)(APP_AREA_ID, PermissionIdsEnum.CanEditOnAirHourAnywhere, False)
		CanRecordVoiceLinks = permissions.GetPermissionData(Of Boolean)(APP_AREA_ID, PermissionIdsEnum.CanRecordVoiceLinks, True)
		CanLockUnlockItems = permissions.GetPermissionData(Of Boolean)(APP_AREA_ID, PermissionIdsEnum.CanLockUnlockItems, True)
		RestrictStationAccess = permissions.GetPermissionData(Of Boolean)(APP_AREA_ID, PermissionIdsEnum.RestrictStationAccess, False)
		' On failure the current AllowedStationHours is kept and no notification is raised.
		Try
			AllowedStationHours = GaldeLio.Directory5.MyriadPlayoutSecurity.SecurityMethods.GetAllowedHoursFromPermissions(permissions)
		Catch ex As Exception
			' do nothing here because the old data is good.
		End Try
	End Sub

#End Region

#Region "Security Enums"
	''' <summary>
	''' These numbers are the keys of stored entries within this area. Changing or reusing a
	''' number makes existing values load under another permission.
	''' </summary>
	Friend Enum PermissionIdsEnum As Integer
		CanEditLog = 1
		CanEditOnAirHourAnywhere = 2
		CanMassEditLog = 3
		CanRecordVoiceLinks = 11
		CanLockUnlockItems = 31
		CanMassEditLogRemotely = 101
		RestrictStationAccess = 201
		<EnumFunctions.EnumValueType(GetType(String))> AllowedStationHours = 202
	End Enum
#End Region

End Class
