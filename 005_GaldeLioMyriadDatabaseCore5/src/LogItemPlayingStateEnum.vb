''' <summary>
''' Steps of 10 leave room for states in between. None (0) is the default of an unset field.
''' </summary>
Public Enum LogItemPlayingStateEnum
	None = 0
	Cued = 10
	Playing = 20
	' The names the playout's code (007) gives these values, and the values only it uses.
	Normal = None
	NotPlayed = None
	Cueing = 5
	PlayingAutomated = 25
	Stopped = 30
End Enum
