''' <summary>
''' This enum carries descriptions for parts of time. They are also flag enums in case we 
''' want to compile formats
''' </summary>
<Flags()> Public Enum TrimTimeParts
    ''' <summary>
    ''' Milliseconds is declared first but is bit 16. Hundredths is bit 1, so the two never
    ''' share a bit.
    ''' </summary>
    Milliseconds = 16
    Hundredths = 1
    Secs = 2
    Mins = 4
    Hours = 8
    ''' <summary>
    ''' Combined values are sums of single bits. For example, MinsSecs is 2 + 4 = 6.
    ''' </summary>
    MinsSecs = Secs + Mins
    MinsSecsHundredths = Secs + Mins + Hundredths
    HoursMins = Hours + Mins
    HoursMinsSecs = Secs + Mins + Hours
    HoursMinsSecsHundredths = Secs + Mins + Hours + Hundredths
    HoursMinsSecsMilliseconds = Milliseconds + Secs + Mins + Hours
    ''' <summary>
    ''' LeadingZeroes at 4096 lies well above the time-part bits and can be ORed onto any
    ''' combination. For example, LMinsSecs is 4096 + 2 + 4 = 4102.
    ''' </summary>
    LeadingZeroes = 4096
    LHundredths = LeadingZeroes + Hundredths
    LSecs = LeadingZeroes + Secs
    LMinsSecs = LeadingZeroes + Secs + Mins
    LMinsSecsHundredths = LeadingZeroes + Secs + Mins + Hundredths
    LHoursMins = LeadingZeroes + Hours + Mins
    LHoursMinsSecs = LeadingZeroes + Secs + Mins + Hours
    LHoursMinsSecsHundredths = LeadingZeroes + Secs + Mins + Hours + Hundredths
    LHoursMinsSecsMilliseconds = LeadingZeroes + Secs + Mins + Hours + Milliseconds
End Enum
