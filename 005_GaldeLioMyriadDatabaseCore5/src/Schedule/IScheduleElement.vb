' Gives schedule elements a shared shape: a reference, station, name and default flag, with
' HasDateRange and HasIsDefault telling which optional parts apply; IScheduleElementDateLimited
' adds a UTC start and end.
Namespace Schedule
	Public Interface IScheduleElement
		ReadOnly Property ElementReference As Integer
		Property StationId As Integer
		ReadOnly Property ElementName As String
		ReadOnly Property HasDateRange As Boolean
		ReadOnly Property HasIsDefault As Boolean
		Property IsDefault As Boolean

		''' <summary>
		''' I.e. Entries/Series/Rules (not set by default)
		''' </summary>
		''' <returns></returns>
		ReadOnly Property SecondaryInformation As String

	End Interface

	Public Interface IScheduleElementDateLimited
		Inherits IScheduleElement

		Property StartDateTimeUtc As Date
		Property EndDateTimeUtc As Date
	End Interface
End Namespace
