''' <summary>
''' Bit flags picking which parts of a time appear, combined with Or; LeadingZeroes (&amp;H1000)
''' sits apart from the part bits and adds onto any mix.
''' </summary>
<Flags>
Public Enum TrimTimeParts
	Milliseconds = 16
	Hundredths = 1
	Secs = 2
	Mins = 4
	Hours = 8

	MinsSecs = Mins Or Secs
	MinsSecsHundredths = MinsSecs Or Hundredths

	HoursMins = Hours Or Mins
	HoursMinsSecs = HoursMins Or Secs
	HoursMinsSecsHundredths = HoursMinsSecs Or Hundredths
	''' <summary>
	''' 8 Or 4 Or 2 Or 16 gives 30; Milliseconds takes bit 16, above Hours.
	''' </summary>
	HoursMinsSecsMilliseconds = HoursMinsSecs Or Milliseconds

	LeadingZeroes = &H1000 'Leading zeroes needed to meet the voice
	LHundredths = LeadingZeroes Or Hundredths
	LSecs = LeadingZeroes Or Secs
	LMinsSecs = LeadingZeroes Or MinsSecs
	LMinsSecsHundredths = LeadingZeroes Or MinsSecsHundredths
	LHoursMins = LeadingZeroes Or HoursMins
	LHoursMinsSecs = LeadingZeroes Or HoursMinsSecs
	LHoursMinsSecsHundredths = LeadingZeroes Or HoursMinsSecsHundredths
	LHoursMinsSecsMilliseconds = LeadingZeroes Or HoursMinsSecsMilliseconds
End Enum
