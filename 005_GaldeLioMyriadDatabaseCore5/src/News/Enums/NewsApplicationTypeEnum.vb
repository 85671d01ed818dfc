' Hex codes for news applications; not Flags, and &H150 overlaps other values' bits.
Namespace News.Enums
	Public Enum NewsApplicationTypeEnum
		None = &H0
		Capture = &H10
		ResAnywhere = &H50
		Edit = &H100
		Tool = &H150
	End Enum
End Namespace
