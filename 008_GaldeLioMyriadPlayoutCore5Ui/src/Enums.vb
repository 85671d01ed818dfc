''' <summary>
''' Option sets for date formats, string character checks, and combinable time-part flags.
''' </summary>
Public Enum DateFormatEnum
    dfYYYYMMDD
    dfYYYYMMDDHHMMSS
    dfYYYYMMDDHHMMSSFFF
    dfHHMMSS
    dfYYYYMMDDHHMM
    dfHHMM
End Enum

Public Enum CheckStringTypeEnum
    Numbers = 1
    AlphaNumeric = 2
    UCaseAlphabet = 3
    AlphabetAndSpace = 4
    NumbersAndSpace = 5
End Enum

<Flags>
Public Enum TrimTimeParts As Integer

    ''' <summary>
    ''' Milliseconds is 16, so HoursMinsSecsMilliseconds is 2+4+8+16 = 30, leaving out Hundredths.
    ''' </summary>
    Milliseconds = 16
    Hundredths = 1
    Secs = 2
    Mins = 4
    Hours = 8

    MinsSecs = 6
    MinsSecsHundredths = 7
    HoursMins = 12
    HoursMinsSecs = 14
    HoursMinsSecsHundredths = 15
    HoursMinsSecsMilliseconds = 30

    ''' <summary>
    ''' Each L value adds this 4096 bit, for example LHoursMinsSecs = 4096 + 14 = 4110.
    ''' </summary>
    LeadingZeroes = 4096

    LHundredths = 4097
    LSecs = 4098
    LMinsSecs = 4102
    LMinsSecsHundredths = 4103
    LHoursMins = 4108
    LHoursMinsSecs = 4110
    LHoursMinsSecsHundredths = 4111
    LHoursMinsSecsMilliseconds = 4126

End Enum
