' Fixed keys for the built-in news story categories, spaced by hundreds.
Namespace News.Enums
	Public Enum DefaultStoryCategoryKeyEnum
		Local = 100
		Wirefeeds = 200
		Twitter = 400
		RSS = 500
		Archive = 900
	End Enum
End Namespace
