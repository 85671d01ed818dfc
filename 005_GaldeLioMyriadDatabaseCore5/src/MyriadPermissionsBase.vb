Imports System.ComponentModel
Imports GaldeLio.Directory5

''' <summary>
''' One application area of a user's Myriad permissions. Each area keeps its values in the
''' Directory permissions list under its own area id.
''' </summary>
Public MustInherit Class MyriadPermissionsBase
	Implements INotifyPropertyChanged

	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

	Protected Friend Sub NotifyPropertyChanged(propName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
	End Sub

	''' <summary>
	''' Reads the area's values from the permissions list.
	''' </summary>
	Friend MustOverride Sub SyncFromPermissions(permissions As PermissionsList)

	''' <summary>
	''' Writes the area's values into the permissions list.
	''' </summary>
	Friend MustOverride Sub SyncToPermissions(permissions As PermissionsList)

	''' <summary>
	''' One ApplicationPermissionInfo per member of an area's permission id enum, with the
	''' member's description and the value type its EnumValueType names (Boolean otherwise).
	''' </summary>
	Friend Shared Function GetPermissionInfos(appAreaId As Integer, permissionIdsType As Type) As List(Of ApplicationPermissionInfo)
		Dim result As New List(Of ApplicationPermissionInfo)
		For Each permissionId As [Enum] In [Enum].GetValues(permissionIdsType)
			result.Add(New ApplicationPermissionInfo(appAreaId, Convert.ToInt32(permissionId), EnumFunctions.GetEnumDescription(permissionId),
													 If(EnumFunctions.EnumValueType(permissionId), GetType(Boolean))))
		Next
		Return result
	End Function
End Class
