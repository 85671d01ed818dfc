' Two shift modes for media: Kick (0) and Shuffle (1).
Namespace Media
	Public Enum ShiftTypeEnum
		Kick
		Shuffle
	End Enum
End Namespace
