Public Enum LogItemChainTypeEnum
	''' <summary>
	''' Stop takes the implicit value 0, which is also the default of an unset field.
	''' </summary>
	[Stop]
	Auto = 50
	Sweep = 100
End Enum
