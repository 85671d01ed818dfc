' Notification delivery channels; Unknown is 0, so an unset value reads Unknown.
Namespace Notifications
	Public Enum ChannelTypeEnum
		Unknown = &H0
		Email = &H1
		Twitter = &H2
		Pushover = &H3
	End Enum
End Namespace
