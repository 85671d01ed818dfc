Namespace Notifications
	''' <summary>
	''' For Sorting/filtering of Notifications via the Notifications Tile
	''' </summary>
	Public Enum NotificationClassEnum
		''' <summary>
		''' Classes are spaced widely so NotificationTypeEnum can offset from them, e.g. Station
		''' 100000 + 5000 gives 105000.
		''' </summary>
		MachineLocal = 10000
		Database = 50000
		Station = 100000
		AutoImporter = 200000
	End Enum
End Namespace
