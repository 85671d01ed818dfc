Imports GaldeLio.Directory5

''' <summary>
''' A Directory contact as Myriad uses it: its permissions read into MyriadPermissions, its
''' preferences and the station whose favourites it shows.
''' </summary>
Public Class MyriadUser
	Inherits Contact

	Public Property MyriadPermissions As New MyriadPermissions

	Public Property Preferences As New Preferences

	''' <summary>
	''' The station whose favourite sets the user sees (0 for the user's default).
	''' </summary>
	Public Property FavouritesStationId As Integer

	''' <summary>
	''' Fills MyriadPermissions from the contact's Directory permissions.
	''' </summary>
	Public Sub FillMyriadPermissions()
		MyriadPermissions.SyncMyriadPermissionsFromPermissions(PermissionsCollection)
	End Sub

	''' <summary>
	''' Saves the user's preferences (silently: a failure is only traced).
	''' </summary>
	Public Sub UpdatePreferences()
		Preferences?.SavePreferences(True)
	End Sub
End Class
