Public Enum LogItemChainTypeEnum
	''' <summary>
	''' Stop takes the implicit value 0, which is also the default of an unset field.
	''' </summary>
	[Stop]
	Auto = 50
	Sweep = 100
	''' <summary>
	''' Other names for the two plain chain types: an item that breaks the chain (None, Normal,
	''' StopAtEndAllowAutoStop) stops after it plays; StayAtBeginningAutoStop carries on.
	''' </summary>
	None = [Stop]
	Normal = [Stop]
	StopAtEndAllowAutoStop = [Stop]
	StayAtBeginningAutoStop = Auto
	' The names the playout's code (007) gives these values, and the values only it uses.
	Start = 10
	[Continue] = 20
	Chain = Auto
	WeakChain = 55
	CanSeparate = 60
	EndToEnd = 75
	ItemToItemKeepCurve = 80
	Sweeper = Sweep
	CaptionSweep = 110
	SweeperSplit = 120
	Music_Background_Weather_Under_Secondary_Intro = 150
	Story = 200
	EndOfStory = 201
End Enum
