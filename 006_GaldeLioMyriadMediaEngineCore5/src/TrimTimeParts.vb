''' <summary>
''' Parts of a timing value that can be displayed
''' </summary>
''' <remarks>In Media Engine but not in Core</remarks>
<Flags()>
Public Enum TrimTimeParts
    ''' <summary>
    ''' Parts are single bits, and combinations are their sums. For example, HoursMinsSecs is 2 + 4
    ''' + 8 = 14.
    ''' </summary>
    [Milliseconds] = 16
    [Hundredths] = 1
    [Secs] = 2
    [Mins] = 4
    [Hours] = 8
    [MinsSecs] = 2 + 4
    [MinsSecsHundredths] = 1 + 2 + 4
    [HoursMins] = 4 + 8
    [HoursMinsSecs] = 2 + 4 + 8
    [HoursMinsSecsHundredths] = 1 + 2 + 4 + 8
    [HoursMinsSecsMilliseconds] = 2 + 4 + 8 + 16
    ''' <summary>
    '''     Show leading zeroes
    ''' </summary>
    [LeadingZeroes] = 4096
    ''' <summary>
    ''' L members add the LeadingZeroes bit 4096. For example, LMinsSecs is 4102.
    ''' </summary>
    [LHundredths] = 4096 + 1
    [LSecs] = 4096 + 2
    [LMinsSecs] = 4096 + 2 + 4
    [LMinsSecsHundredths] = 4096 + 1 + 2 + 4
    [LHoursMins] = 4096 + 4 + 8
    [LHoursMinsSecs] = 4096 + 2 + 4 + 8
    [LHoursMinsSecsHundredths] = 4096 + 1 + 2 + 4 + 8
    [LHoursMinsSecsMilliseconds] = 4096 + 2 + 4 + 8 + 16
End Enum
