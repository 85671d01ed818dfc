' Names the date-range choices for listing adverts, each with display text in its Description
' attribute.
Imports System.ComponentModel


Namespace Adverts
	''' <summary>
	''' Values run from 0 in declared order: Today is 0, All is 11.
	''' </summary>
	Public Enum AdvertLogDateTimeSelectionEnum
		<Description("Today")> Today
		<Description("Tomorrow")> Tomorrow
		<Description("This Week")> ThisWeek
		<Description("Last Week")> LastWeek
		<Description("Next Week")> NextWeek
		<Description("Last 7 days")> Last7Days
		<Description("Next 7 days")> Next7Days
		<Description("Old Adverts")> Old
		<Description("Future Adverts")> Future
		<Description("Custom date range")> Custom
		<Description("Inactive Adverts")> Inactive
		<Description("All Adverts")> All
	End Enum
End Namespace
