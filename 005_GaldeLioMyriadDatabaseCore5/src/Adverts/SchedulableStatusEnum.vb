' Gives whether an advert will schedule and, if not, why; each Description names the reason.
Imports System.ComponentModel


Namespace Adverts
	''' <summary>
	''' WillSchedule is 0, the default.
	''' </summary>
	Public Enum SchedulableStatusEnum
		<Description("Will Schedule")>
		WillSchedule
		<Description("Will not Schedule (not set as schedulable)")>
		SchedulingNoAdvertLines
		<Description("Will not Schedule (No plays requested)")>
		NoRequestedPlays
		<Description("Will not Schedule (Held)")>
		InHeldCategory
		<Description("Will not Schedule (Not valid for today)")>
		NotValidForToday
	End Enum
End Namespace
