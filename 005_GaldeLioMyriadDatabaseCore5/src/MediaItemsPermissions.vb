Imports GaldeLio.Directory5

''' <summary>
''' Per-user media permissions (application area 2002): the personal media id range, whether
''' personal media may be edited and whether items may be exported to a local folder.
''' </summary>
Public Class MediaItemsPermissions
	Inherits MyriadPermissionsBase

	''' <summary>
	''' Every permission of this class is read and written under this one area id. The numbers in
	''' PermissionIdsEnum only have meaning together with it, so changing it points every property
	''' at different stored data.
	''' </summary>
	Friend Const APP_AREA_ID As Integer = 2002

	''' <summary>
	''' Defaults to True. SyncFromPermissions also reads with True as its default, so a user with no
	''' stored value can still edit personal media.
	''' </summary>
	Private _AllowEditPersonalMedia As Boolean = True
	Public Property AllowEditPersonalMedia As Boolean
		Get
			Return _AllowEditPersonalMedia
		End Get
		Set(value As Boolean)
			' Notifies only on a real change. Reloading through SyncFromPermissions therefore
			' raises PropertyChanged only for values that differ from the current ones.
			If Not _AllowEditPersonalMedia.Equals(value) Then
				_AllowEditPersonalMedia = value
				NotifyPropertyChanged("AllowEditPersonalMedia")
			End If
		End Set
	End Property

	''' <summary>
	''' Both range ends start at 0, the same default SyncFromPermissions uses. A user with nothing
	''' stored has start and end both 0.
	''' </summary>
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

	''' <summary>
	''' Read and written under its own id (3), independently of the start id. This class does not
	''' compare the two ends.
	''' </summary>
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

	''' <summary>
	''' Like the other Boolean permissions here, it is allowed unless stored as False. Field and
	''' sync default are both True.
	''' </summary>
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

	''' <summary>
	''' The three jump permissions (local, personal, shared) are kept apart so each kind of jump can
	''' be allowed on its own.
	''' </summary>
	Private _CanEditLocalJumps As Boolean = True
	''' <summary>Allows jumps (instant-play pads) kept on this computer.</summary>
	Public Property CanEditLocalJumps As Boolean
		Get
			Return _CanEditLocalJumps
		End Get
		Set(value As Boolean)
			If Not _CanEditLocalJumps.Equals(value) Then
				_CanEditLocalJumps = value
				NotifyPropertyChanged("CanEditLocalJumps")
			End If
		End Set
	End Property

	Private _CanEditPersonalJumps As Boolean = True
	''' <summary>Allows the users own jumps.</summary>
	Public Property CanEditPersonalJumps As Boolean
		Get
			Return _CanEditPersonalJumps
		End Get
		Set(value As Boolean)
			If Not _CanEditPersonalJumps.Equals(value) Then
				_CanEditPersonalJumps = value
				NotifyPropertyChanged("CanEditPersonalJumps")
			End If
		End Set
	End Property

	Private _CanEditSharedJumps As Boolean = True
	''' <summary>Allows jumps shared by every user.</summary>
	Public Property CanEditSharedJumps As Boolean
		Get
			Return _CanEditSharedJumps
		End Get
		Set(value As Boolean)
			If Not _CanEditSharedJumps.Equals(value) Then
				_CanEditSharedJumps = value
				NotifyPropertyChanged("CanEditSharedJumps")
			End If
		End Set
	End Property

	Private _CanExportRemotely As Boolean = True
	''' <summary>Allows exporting items over a remote connection.</summary>
	Public Property CanExportRemotely As Boolean
		Get
			Return _CanExportRemotely
		End Get
		Set(value As Boolean)
			If Not _CanExportRemotely.Equals(value) Then
				_CanExportRemotely = value
				NotifyPropertyChanged("CanExportRemotely")
			End If
		End Set
	End Property

	''' <summary>
	''' Stands beside CanExportRemotely. Remote export of personal-range items has its own switch,
	''' read and written under its own id.
	''' </summary>
	Private _CanExportPersonalMediaRemotely As Boolean = True
	''' <summary>Allows exporting items of the personal range over a remote connection.</summary>
	Public Property CanExportPersonalMediaRemotely As Boolean
		Get
			Return _CanExportPersonalMediaRemotely
		End Get
		Set(value As Boolean)
			If Not _CanExportPersonalMediaRemotely.Equals(value) Then
				_CanExportPersonalMediaRemotely = value
				NotifyPropertyChanged("CanExportPersonalMediaRemotely")
			End If
		End Set
	End Property

	''' <summary>
	''' Import and export permissions are independent flags. Allowing one does not imply the other.
	''' </summary>
	Private _CanImportRemotely As Boolean = True
	''' <summary>Allows importing items over a remote connection.</summary>
	Public Property CanImportRemotely As Boolean
		Get
			Return _CanImportRemotely
		End Get
		Set(value As Boolean)
			If Not _CanImportRemotely.Equals(value) Then
				_CanImportRemotely = value
				NotifyPropertyChanged("CanImportRemotely")
			End If
		End Set
	End Property

	Private _CanImportMediaPacks As Boolean = True
	''' <summary>Allows importing media packs (transport files).</summary>
	Public Property CanImportMediaPacks As Boolean
		Get
			Return _CanImportMediaPacks
		End Get
		Set(value As Boolean)
			If Not _CanImportMediaPacks.Equals(value) Then
				_CanImportMediaPacks = value
				NotifyPropertyChanged("CanImportMediaPacks")
			End If
		End Set
	End Property

	Private _CanPublishItems As Boolean = True
	''' <summary>Allows publishing items to other databases.</summary>
	Public Property CanPublishItems As Boolean
		Get
			Return _CanPublishItems
		End Get
		Set(value As Boolean)
			If Not _CanPublishItems.Equals(value) Then
				_CanPublishItems = value
				NotifyPropertyChanged("CanPublishItems")
			End If
		End Set
	End Property

	''' <summary>
	''' The media id ranges (first, last) the user may write to, besides the personal range. Kept
	''' as "first-last" pairs separated by ";".
	''' </summary>
	Public ReadOnly Property WriteRanges As New List(Of Tuple(Of Integer, Integer))

	''' <summary>
	''' Formats each range as first-last and joins them with ";". For example, (100,199) and
	''' (500,599) give "100-199;500-599". An empty list gives "", the same default SyncToPermissions
	''' passes for this id.
	''' </summary>
	Private Shared Function WriteRangesText(ranges As IEnumerable(Of Tuple(Of Integer, Integer))) As String
		Return String.Join(";", ranges.Select(Function(r) $"{r.Item1}-{r.Item2}"))
	End Function

	''' <summary>
	''' Parses the text WriteRangesText writes. Nothing gives an empty list, and empty entries
	''' between ";" are dropped. An entry that does not split into exactly two integer parts is
	''' skipped without error. For example, "100-199;;abc;500-599" yields (100,199) and (500,599).
	''' An entry with a negative end, such as "-5-10", splits into three parts and is dropped.
	''' </summary>
	Private Shared Function ParseWriteRanges(text As String) As List(Of Tuple(Of Integer, Integer))
		Dim result As New List(Of Tuple(Of Integer, Integer))
		For Each pair In If(text, "").Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
			Dim ends = pair.Split("-"c)
			Dim first, last As Integer
			' Integer.TryParse with default styles accepts surrounding spaces, so "100 - 199" also
			' parses to (100,199). The order of first and last is kept as given.
			If ends.Length = 2 AndAlso Integer.TryParse(ends(0), first) AndAlso Integer.TryParse(ends(1), last) Then result.Add(Tuple.Create(first, last))
		Next
		Return result
	End Function

	''' <summary>
	''' Loads every property from the permissions list, using a default for each id that has no
	''' stored value. Assignments go through the setters, so bindings hear about changed values.
	''' </summary>
	Friend Overrides Sub SyncFromPermissions(permissions As PermissionsList)
		AllowEditPersonalMedia = permissions.GetPermissionData(Of Boolean)(APP_AREA_ID, PermissionIdsEnum.AllowEditPersonalMedia, True)
		PersonalMediaRangeStartId = permissions.GetPermissionData(Of Integer)(APP_AREA_ID, PermissionIdsEnum.PersonalMediaRangeStartId, 0)
		PersonalMediaRangeEndId = permissions.GetPermissionData(Of Integer)(APP_AREA_ID, PermissionIdsEnum.PersonalMediaRangeEndId, 0)
		CanExportLocally = permissions.GetPermissionData(Of Boolean)(APP_AREA_ID, PermissionIdsEnum.CanExportLocally, True)
		CanEditLocalJumps = permissions.GetPermissionData(Of Boolean)(APP_AREA_ID, PermissionIdsEnum.CanEditLocalJumps, True)
		CanEditPersonalJumps = permissions.GetPermissionData(Of Boolean)(APP_AREA_ID, PermissionIdsEnum.CanEditPersonalJumps, True)
		CanEditSharedJumps = permissions.GetPermissionData(Of Boolean)(APP_AREA_ID, PermissionIdsEnum.CanEditSharedJumps, True)
		CanExportRemotely = permissions.GetPermissionData(Of Boolean)(APP_AREA_ID, PermissionIdsEnum.CanExportRemotely, True)
		CanExportPersonalMediaRemotely = permissions.GetPermissionData(Of Boolean)(APP_AREA_ID, PermissionIdsEnum.CanExportPersonalMediaRemotely, True)
		CanImportRemotely = permissions.GetPermissionData(Of Boolean)(APP_AREA_ID, PermissionIdsEnum.CanImportRemotely, True)
		CanImportMediaPacks = permissions.GetPermissionData(Of Boolean)(APP_AREA_ID, PermissionIdsEnum.CanImportMediaPacks, True)
		CanPublishItems = permissions.GetPermissionData(Of Boolean)(APP_AREA_ID, PermissionIdsEnum.CanPublishItems, True)
		' WriteRanges is read-only, so it is cleared and refilled in place. Anyone holding the
		' list sees the new ranges, and ranges from an earlier sync do not pile up. No change
		' notification is raised for this list.
		WriteRanges.Clear()
		WriteRanges.AddRange(ParseWriteRanges(permissions.GetPermissionData(Of String)(APP_AREA_ID, PermissionIdsEnum.WriteRanges, "")))
	End Sub

	''' <summary>
	''' Writes the same ids with the same defaults that SyncFromPermissions reads with. A new
	''' permission must be added to both methods with a matching id, type and default, or it will
	''' not round-trip.
	''' </summary>
	Friend Overrides Sub SyncToPermissions(permissions As PermissionsList)
		permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.AllowEditPersonalMedia, AllowEditPersonalMedia, True)
		permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.PersonalMediaRangeStartId, PersonalMediaRangeStartId, 0)
		permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.PersonalMediaRangeEndId, PersonalMediaRangeEndId, 0)
		permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.CanExportLocally, CanExportLocally, True)
		permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.CanEditLocalJumps, CanEditLocalJumps, True)
		permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.CanEditPersonalJumps, CanEditPersonalJumps, True)
		permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.CanEditSharedJumps, CanEditSharedJumps, True)
		permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.CanExportRemotely, CanExportRemotely, True)
		permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.CanExportPersonalMediaRemotely, CanExportPersonalMediaRemotely, True)
		permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.CanImportRemotely, CanImportRemotely, True)
		permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.CanImportMediaPacks, CanImportMediaPacks, True)
		permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.CanPublishItems, CanPublishItems, True)
		' The ranges are stored as text. Reading it back with ParseWriteRanges gives the same
		' pairs whenever both ends are non-negative.
		permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.WriteRanges, WriteRangesText(WriteRanges), "")
	End Sub

	''' <summary>
	''' These values are the permission ids stored under area 2002, so existing members must keep
	''' their numbers. Members 2 and 3 are tagged Integer and member 13 String, matching the types
	''' SyncFromPermissions reads them as. The untagged members are read as Boolean.
	''' </summary>
	Friend Enum PermissionIdsEnum As Integer
		AllowEditPersonalMedia = 1
		<EnumFunctions.EnumValueType(GetType(Integer))> PersonalMediaRangeStartId = 2
		<EnumFunctions.EnumValueType(GetType(Integer))> PersonalMediaRangeEndId = 3
		CanExportLocally = 4
		CanEditLocalJumps = 5
		CanEditPersonalJumps = 6
		CanEditSharedJumps = 7
		CanExportRemotely = 8
		CanExportPersonalMediaRemotely = 9
		CanImportRemotely = 10
		CanImportMediaPacks = 11
		CanPublishItems = 12
		<EnumFunctions.EnumValueType(GetType(String))> WriteRanges = 13
	End Enum
End Class
