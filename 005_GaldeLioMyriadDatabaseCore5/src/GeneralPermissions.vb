''' <summary>
''' Per-user permission flags for application area 2001. Setters raise a notification only on a
''' real change, and some of them cascade to keep dependent flags consistent.
''' </summary>
Public Class GeneralPermissions
	Inherits MyriadPermissionsBase

#Region "Internal Fields"
	''' <summary>
	''' Every stored value for this class is keyed by this area id plus a PermissionIdsEnum
	''' value, so changing it reads and writes different entries in the store.
	''' </summary>
	Friend Const APP_AREA_ID As Integer = 2001
#End Region
#Region "Private Fields"
	''' <summary>
	''' Field defaults match the defaults used when reading and writing the store, so a fresh
	''' instance matches a user with nothing stored. Keep them in step.
	''' </summary>
	Private _CanEditApplicationSettings As Boolean = True
	Private _CanEditDatabaseSettings As Boolean = True
	Private _CanEditLiveReadScripts As Boolean = True
	Private _CanEditStationAttributes As Boolean = True
	Private _CanEditScheduleClocks As Boolean = True
	Private _CanSetMediaItemsAllowedToSchedule As Boolean = True
	Private _CanChangeStation As Boolean = True
	Private _CanUseMyriadSchedule As Boolean = True
	Private _CanAccessRemotely As Boolean = True
	Private _CanUsePlayoutRemote As Boolean
	Private _CanUseMyriadAnywhereLive As Boolean
	Private _MyriadAnywhereLiveRole As MyriadAnywhereLiveRoleEnum = MyriadAnywhereLiveRoleEnum.Producer
#End Region
#Region "Public Properties"

	''' <summary>
	''' GeneralPermissions - Whether or not application settings can be edited by the user
	''' </summary>
	Public Property CanEditApplicationSettings As Boolean

		Get
			Return _CanEditApplicationSettings
		End Get

		Set
			If Not _CanEditApplicationSettings.Equals(Value) Then
				_CanEditApplicationSettings = Value
				NotifyPropertyChanged("CanEditApplicationSettings")
			End If
		End Set

	End Property

	''' <summary>
	''' GeneralPermissions - Whether or not database (site) settings can be edited by the user
	''' </summary>
	Public Property CanEditDatabaseSettings As Boolean

		Get
			Return _CanEditDatabaseSettings
		End Get

		Set
			If Not _CanEditDatabaseSettings.Equals(Value) Then
				_CanEditDatabaseSettings = Value
				' The field is assigned before the cascade, so nested setters see the new
				' value and cannot loop back here. Enabling this also enables station
				' attributes, which keeps schedule clocks on. Disabling it changes nothing
				' else.
				If _CanEditDatabaseSettings Then
					CanEditScheduleClocks = True
					CanEditStationAttributes = True
				End If
				' Dependent properties have already notified by this point, so listeners get
				' this notification last.
				NotifyPropertyChanged("CanEditDatabaseSettings")
			End If
		End Set

	End Property

	''' <summary>
	''' GeneralPermissions - Whether or not liveread scripts can be edited by the user
	''' </summary>
	Public Property CanEditLiveReadScripts As Boolean

		Get
			Return _CanEditLiveReadScripts
		End Get

		Set
			If Not _CanEditLiveReadScripts.Equals(Value) Then
				_CanEditLiveReadScripts = Value
				NotifyPropertyChanged("CanEditLiveReadScripts")
			End If
		End Set

	End Property

	''' <summary>
	''' GeneralPermissions - Whether or not station attributes can be edited by the user
	''' </summary>
	Public Property CanEditStationAttributes As Boolean

		Get
			Return _CanEditStationAttributes
		End Get

		Set
			If Not _CanEditStationAttributes.Equals(Value) Then
				_CanEditStationAttributes = Value
				' Only enabling cascades. Clearing station attributes leaves schedule clocks
				' and database settings as they are.
				If _CanEditStationAttributes Then
					CanEditScheduleClocks = True
				End If
				NotifyPropertyChanged("CanEditStationAttributes")
			End If
		End Set

	End Property

	''' <summary>
	''' GeneralPermissions - Whether or not schedule clocks for hours and days of the week templates can be edited by the user
	''' </summary>
	Public Property CanEditScheduleClocks As Boolean

		Get
			Return _CanEditScheduleClocks
		End Get

		Set
			If Not _CanEditScheduleClocks.Equals(Value) Then
				_CanEditScheduleClocks = Value
				' Database settings cannot stay on with schedule clocks off. Re-enabling
				' clocks does not turn database settings back on.
				If Not _CanEditScheduleClocks Then
					CanEditDatabaseSettings = False
				End If
				NotifyPropertyChanged("CanEditScheduleClocks")
			End If
		End Set

	End Property

	''' <summary>
	''' GeneralPermissions - Whether or not individual media items can be excluded from automation scheduling by the user
	''' </summary>
	Public Property CanSetMediaItemScheduling As Boolean

		Get
			Return _CanSetMediaItemsAllowedToSchedule
		End Get

		Set
			If Not _CanSetMediaItemsAllowedToSchedule.Equals(Value) Then
				_CanSetMediaItemsAllowedToSchedule = Value
				NotifyPropertyChanged("CanSetMediaItemScheduling")
			End If
		End Set

	End Property

	''' <summary>
	''' GeneralPermissions - Whether or not the user can change stations
	''' </summary>
	Public Property CanChangeStation As Boolean

		Get
			Return _CanChangeStation
		End Get

		Set
			If Not _CanChangeStation.Equals(Value) Then
				_CanChangeStation = Value
				NotifyPropertyChanged("CanChangeStation")
			End If
		End Set

	End Property

	''' <summary>
	''' GeneralPermissions - Whether or not this user can use Myriad Scheduling
	''' </summary>
	Public Property CanUseMyriadSchedule As Boolean

		Get
			Return _CanUseMyriadSchedule
		End Get

		Set
			If Not _CanUseMyriadSchedule.Equals(Value) Then
				_CanUseMyriadSchedule = Value
				NotifyPropertyChanged("CanUseMyriadSchedule")
			End If
		End Set

	End Property

	''' <summary>
	''' GeneralPermissions - Whether or not this user can get remote access
	''' </summary>
	Public Property CanAccessRemotely As Boolean

		Get
			Return _CanAccessRemotely
		End Get

		Set
			If Not _CanAccessRemotely.Equals(Value) Then
				_CanAccessRemotely = Value
				' Clearing remote access clears playout remote. Enabling playout remote does
				' not turn remote access back on.
				If Not _CanAccessRemotely Then
					CanUsePlayoutRemote = False
				End If
				NotifyPropertyChanged("CanAccessRemotely")
			End If
		End Set

	End Property

	''' <summary>
	''' GeneralPermissions - Whether or not this user can use remote playout control from Myriad Remote or RadioDJ
	''' </summary>
	Public Property CanUsePlayoutRemote As Boolean

		Get
			Return _CanUsePlayoutRemote
		End Get

		Set
			If Not _CanUsePlayoutRemote.Equals(Value) Then
				_CanUsePlayoutRemote = Value
				NotifyPropertyChanged("CanUsePlayoutRemote")
			End If
		End Set

	End Property

	''' <summary>
	''' GeneralPermissions - Whether or not this user can use MyriadAnywhere Live
	''' </summary>
	Public Property CanUseMyriadAnywhereLive As Boolean

		Get
			Return _CanUseMyriadAnywhereLive
		End Get

		Set
			If Not _CanUseMyriadAnywhereLive.Equals(Value) Then
				_CanUseMyriadAnywhereLive = Value
				NotifyPropertyChanged("CanUseMyriadAnywhereLive")
			End If
		End Set

	End Property

	''' <summary>
	''' GeneralPermissions - Which hockey stick role in terms of outputs and features because of the service plan
	''' </summary>
	Public Property MyriadAnywhereLiveRole As MyriadAnywhereLiveRoleEnum

		Get
			Return _MyriadAnywhereLiveRole
		End Get

		Set
			If Not _MyriadAnywhereLiveRole.Equals(Value) Then
				_MyriadAnywhereLiveRole = Value
				NotifyPropertyChanged("MyriadAnywhereLiveRole")
			End If
		End Set

	End Property
#End Region
#Region "Internal Methods"
	''' <summary>
	''' Synchronize properties from Myriad Security permissions stored in the Directory
	''' </summary>
	''' <param name="permissions"></param>
	Friend Overrides Sub SyncFromPermissions(ByVal permissions As GaldeLio.Directory5.PermissionsList)

		'gather data from the incoming permissions list
		CanEditApplicationSettings = permissions.GetPermissionData(Of Boolean)(APP_AREA_ID, PermissionIdsEnum.CanEditApplicationSettings, True)
		' Order matters because the setters cascade. Database settings is read before schedule
		' clocks, so a stored False for clocks clears it again. For example, stored database
		' True with clocks False loads as both False.
		CanEditDatabaseSettings = permissions.GetPermissionData(Of Boolean)(APP_AREA_ID, PermissionIdsEnum.CanEditDatabaseSettings, True)
		CanEditLiveReadScripts = permissions.GetPermissionData(Of Boolean)(APP_AREA_ID, PermissionIdsEnum.CanEditLiveReadScripts, True)
		CanEditStationAttributes = permissions.GetPermissionData(Of Boolean)(APP_AREA_ID, PermissionIdsEnum.CanEditStationAttributes, True)
		CanEditScheduleClocks = permissions.GetPermissionData(Of Boolean)(APP_AREA_ID, PermissionIdsEnum.CanEditScheduleClocks, True)
		CanSetMediaItemScheduling = permissions.GetPermissionData(Of Boolean)(APP_AREA_ID, PermissionIdsEnum.CanSetMediaItemScheduling, True)
		CanUseMyriadSchedule = permissions.GetPermissionData(Of Boolean)(APP_AREA_ID, PermissionIdsEnum.CanUseMyriadSchedule, True)
		CanChangeStation = permissions.GetPermissionData(Of Boolean)(APP_AREA_ID, PermissionIdsEnum.CanChangeStation, True)
		' Remote access is read before playout remote, so a stored True for playout remote is
		' kept even when remote access is stored False.
		CanAccessRemotely = permissions.GetPermissionData(Of Boolean)(APP_AREA_ID, PermissionIdsEnum.CanAccessRemotely, True)
		CanUsePlayoutRemote = permissions.GetPermissionData(Of Boolean)(APP_AREA_ID, PermissionIdsEnum.CanUsePlayoutRemote, False)
		CanUseMyriadAnywhereLive = permissions.GetPermissionData(Of Boolean)(APP_AREA_ID, PermissionIdsEnum.CanUseMyriadAnywhereLive, False)
		MyriadAnywhereLiveRole = permissions.GetPermissionData(Of MyriadAnywhereLiveRoleEnum)(APP_AREA_ID, PermissionIdsEnum.MyriadAnywhereLiveRole, MyriadAnywhereLiveRoleEnum.Producer)
	End Sub

	''' <summary>
	'''  Synchronize properties to Myriad Security permissions stored in the Directory
	''' </summary>
	''' <param name="permissions"></param>
	Friend Overrides Sub SyncToPermissions(ByVal permissions As GaldeLio.Directory5.PermissionsList)
		'store the given permission values
		permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.CanEditApplicationSettings, CanEditApplicationSettings, True)
		' Each last argument matches the default used when reading the same id in
		' SyncFromPermissions. Keep the two lists in step.
		permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.CanEditDatabaseSettings, CanEditDatabaseSettings, True)
		permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.CanEditLiveReadScripts, CanEditLiveReadScripts, True)
		permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.CanEditStationAttributes, CanEditStationAttributes, True)
		permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.CanEditScheduleClocks, CanEditScheduleClocks, True)
		permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.CanSetMediaItemScheduling, CanSetMediaItemScheduling, True)
		permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.CanUseMyriadSchedule, CanUseMyriadSchedule, True)
		permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.CanChangeStation, CanChangeStation, True)
		permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.CanAccessRemotely, CanAccessRemotely, True)
		permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.CanUsePlayoutRemote, CanUsePlayoutRemote, False)
		permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.CanUseMyriadAnywhereLive, CanUseMyriadAnywhereLive, False)
		permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.MyriadAnywhereLiveRole, MyriadAnywhereLiveRole, MyriadAnywhereLiveRoleEnum.Producer)
	End Sub
#End Region

#Region "Security Enums"
	''' <summary>
	''' These numbers are the keys of stored entries within this area. Gaps are fine, but
	''' changing or reusing a number makes existing values load under another permission.
	''' </summary>
	Friend Enum PermissionIdsEnum As Integer
		CanEditApplicationSettings = 1
		CanEditDatabaseSettings = 2
		CanEditStationAttributes = 3
		CanEditScheduleClocks = 4
		CanEditLiveReadScripts = 11
		CanSetMediaItemScheduling = 21
		CanUseMyriadSchedule = 51
		CanChangeStation = 101
		CanAccessRemotely = 501
		CanUsePlayoutRemote = 502
		CanUseMyriadAnywhereLive = 503
		<EnumFunctions.EnumValueType(GetType(MyriadAnywhereLiveRoleEnum))> MyriadAnywhereLiveRole = 504
	End Enum

	''' <summary>
	''' The role is stored as its integer value, so changing these numbers changes what saved
	''' roles load as. Producer is the default when nothing is stored.
	''' </summary>
	Public Enum MyriadAnywhereLiveRoleEnum As Integer
		Announcer = 0
		Presenter = 256
		Producer = 512
	End Enum
#End Region

End Class
