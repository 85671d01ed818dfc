Imports System.ComponentModel


Namespace Notifications
	''' <summary>
	''' Each group is a base plus a small offset. New members must stay inside their group's range
	''' to avoid colliding with another group.
	''' </summary>
	Public Enum NotificationTypeEnum
		Unknown = 0

		<Description("Licensing Notifications")>
		LicensingBase = NotificationClassEnum.MachineLocal + 1000
		<Description("License will expire imminently")>
		LicenseExpiryImminent = LicensingBase + 101

		<Description("MediaWall")>
		MediaWallPlaybackBase = NotificationClassEnum.Database + 1000

		'Custom notifications triggered on the LogTemplate return true
		<Description("Custom Notifications triggered from Commands")>
		CustomCommandsBase = NotificationClassEnum.Station - 1000
		<Description("Custom 1")> CustomCommandNotification1 = CustomCommandsBase + 101
		<Description("Custom 2")> CustomCommandNotification2 = CustomCommandsBase + 102
		<Description("Custom 3")> CustomCommandNotification3 = CustomCommandsBase + 103
		<Description("Custom 4")> CustomCommandNotification4 = CustomCommandsBase + 104
		<Description("Custom 5")> CustomCommandNotification5 = CustomCommandsBase + 105
		<Description("Custom 6")> CustomCommandNotification6 = CustomCommandsBase + 106
		<Description("Custom 7")> CustomCommandNotification7 = CustomCommandsBase + 107
		<Description("Custom 8")> CustomCommandNotification8 = CustomCommandsBase + 108
		<Description("Custom 9")> CustomCommandNotification9 = CustomCommandsBase + 109
		<Description("Custom 10")> CustomCommandNotification10 = CustomCommandsBase + 110

		<Description("Log Editing")>
		LogEditingBase = NotificationClassEnum.Station + 1000
		<Description("Log Editing: Advert deleted")> LogEditingAdvertDeleted = LogEditingBase + 55

		<Description("Log Playback")>
		LogPlaybackBase = NotificationClassEnum.Station + 5000
		<Description("Log Playback: Auto-Restart")> LogPlaybackAutoRestart = LogPlaybackBase + 91
		<Description("Log Playback: Stopped, ran out of Log")> LogPlaybackLogEndReached = LogPlaybackBase + 99
		<Description("Log Playback: Autofill items added")> LogAutoFilled = LogPlaybackBase + 101
		''' <summary>
		''' 105991 and 105999 stay below 106000, inside the playback group.
		''' </summary>
		<Description("Log Playback: Database Connection faulted")> LogPlaybackDBConnectionFault = LogPlaybackBase + 991
		<Description("Log Playback: Database Connection restored")> LogPlaybackDbConnectionRestored = LogPlaybackBase + 999

		<Description("Scheduling")>
		SchedulingBase = NotificationClassEnum.Station + 9000
		<Description("Myriad Schedule: User scheduled hours")> ScheduleUserScheduled = SchedulingBase + 101
		<Description("Myriad Schedule: Myriad auto-scheduled hours")> ScheduleAutoScheduled = SchedulingBase + 111
		<Description("Myriad Schedule: Myriad emergency scheduled hours")> ScheduleEmergencyScheduled = SchedulingBase + 121
		<Description("Myriad Schedule: Myriad removed old hours")> ScheduleAutoRemovedOldEntries = SchedulingBase + 141
		<Description("Myriad Schedule: Myriad removed old hours to be replaced")> ScheduleOverwritingHours = SchedulingBase + 145
		<Description("Myriad Schedule: User removed scheduled hours")> ScheduleUserRemovedHours = SchedulingBase + 149
		<Description("Myriad Schedule: User scheduled Adverts")> ScheduleUserScheduledAdverts = SchedulingBase + 151
		<Description("Myriad Schedule: Myriad auto-scheduled/imported Adverts")> ScheduleAutoScheduledAdverts = SchedulingBase + 161
		<Description("Myriad Schedule: Myriad emergency scheduled Adverts")> ScheduleEmergencyScheduledAdverts = SchedulingBase + 171
		<Description("Myriad Schedule: User removed scheduled Adverts")> ScheduleUserRemovedHoursAdverts = SchedulingBase + 199

		<Description("AutoImporter")>
		AutoImporterBase = NotificationClassEnum.AutoImporter
		<Description("Myriad AutoImporter: Imported Successfully")> AutoImporterImportSuccess = AutoImporterBase + 101
		<Description("Myriad AutoImporter: Import Failed (will retry)")> AutoImporterImportRetryable = AutoImporterBase + 111
		<Description("Myriad AutoImporter: Import Failed (won't retry)")> AutoImporterImportFailed = AutoImporterBase + 121

		''' <summary>
		''' Names the log and the playout engine give to types above; each has the same value and
		''' description as the type it names.
		''' </summary>
		<Description("Log Editing: Advert deleted")> DatabaseLogAdvertsDeleted = LogEditingAdvertDeleted
		<Description("Log Playback: Stopped, ran out of Log")> AutomationEnded = LogPlaybackLogEndReached
		<Description("Log Playback: Stopped, ran out of Log")> AutomationStopped = LogPlaybackLogEndReached
		<Description("Log Playback: Autofill items added")> AutoFillStopRestored = LogAutoFilled
	End Enum
End Namespace
