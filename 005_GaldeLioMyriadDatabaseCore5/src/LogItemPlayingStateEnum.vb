''' <summary>
''' Steps of 10 leave room for states in between. None (0) is the default of an unset field.
''' </summary>
Public Enum LogItemPlayingStateEnum
	None = 0
	Cued = 10
	Playing = 20
End Enum
