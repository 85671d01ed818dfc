' Bit flags for story search fields; All is 0, with no bits.
Namespace News.Stories
	<Flags>
	Public Enum SearchFlagsEnum
		All = &H0
		Title = &H1
		Body = &H2
		Author = &H4
		ApprovedBy = &H8
	End Enum
End Namespace
