' Numbers news item kinds; Advert 4 and Audio 42 match DestinationTypeEnum.
Namespace News.Enums
	Public Enum NewsItemTypeEnum
		Unknown = 0
		Story = 41
		Audio = 42
		Bulletin = 43
		Advert = 4
	End Enum
End Namespace
