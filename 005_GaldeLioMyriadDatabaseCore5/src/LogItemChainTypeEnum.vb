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
End Enum
