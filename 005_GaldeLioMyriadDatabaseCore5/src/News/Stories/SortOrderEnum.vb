' Orders for listing stories; only title has no descending choice.
Namespace News.Stories
	Public Enum SortOrderEnum
		CreatedAscending = 0
		CreatedDescending = 1
		TitleAscending = 2
		LastModifiedAscending = 3
		LastModifiedDescending = 4
		PriorityThenCreatedDescending = 5
	End Enum
End Namespace
