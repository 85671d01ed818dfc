Namespace Stations
	'This is a copy of the other Enabler features enum from the licensing and hardware as it caused a circular reference in the hardware command descriptions
	''' <summary>
	''' Licencing Features available
	''' </summary>
	<Flags>
	Public Enum EnablerCodeFeaturesFlags
		None = 0
		PlayoutRemotePro = 1 << 0
		''' <summary>
		''' AnywherePlayoutRemote and AnywherePro share bit 1, so setting either sets both, and
		''' ToString may show either name.
		''' </summary>
		<Obsolete("Use AnywherePro flag instead")>
		AnywherePlayoutRemote = 1 << 1
		AnywherePro = 1 << 1
		AnywherePlus = 1 << 2
		''' <summary>
		''' Bits 3-7 and 9 are unused here.
		''' </summary>
		SchedulePlus = 1 << 8

		AnywhereNews = 1 << 10
		AnywhereSchedule = 1 << 11

		OCPPro = 1 << 12

		''' <summary>
		''' Script Instances, etc
		''' </summary>
		SplitBreaks = 1 << 13
		SplitGroups = 1 << 14

	End Enum
End Namespace
