''' <summary>
''' Holds enumerations that choose a date format, a category of allowed characters for string
''' checks, and which parts of a time value to keep. Only TrimTimeParts is a flags set meant to be
''' combined.
''' </summary>
Public Enum DateFormatEnum
    dfYYYYMMDD
    dfYYYYMMDDHHMMSS
    dfYYYYMMDDHHMMSSFFF
    dfHHMMSS
End Enum

''' <summary>
''' Numbering starts at 1, so the default value 0 is not a named member.
''' </summary>
Public Enum CheckStringTypeEnum
    Numbers = 1
    AlphaNumeric = 2
    UCaseAlphabet = 3
    AlphabetAndSpace = 4
    NumbersAndSpace = 5
End Enum

''' <summary>
''' Each single part has its own bit (1, 2, 4, 8, 16), and LeadingZeroes adds bit 4096. For example,
''' LMinsSecs = 4096 Or 4 Or 2 = 4102.
''' </summary>
<System.Flags()>
Public Enum TrimTimeParts
    ''' <summary>
    ''' Milliseconds takes bit 16, above Hours, so it stays distinct from Hundredths.
    ''' </summary>
    Milliseconds = 16
    Hundredths = 1
    Secs = 2
    Mins = 4
    Hours = 8
    MinsSecs = Mins Or Secs
    MinsSecsHundredths = Mins Or Secs Or Hundredths
    HoursMins = Hours Or Mins
    HoursMinsSecs = Hours Or Mins Or Secs
    HoursMinsSecsHundredths = Hours Or Mins Or Secs Or Hundredths
    HoursMinsSecsMilliseconds = Hours Or Mins Or Secs Or Milliseconds
    LeadingZeroes = 4096
    LHundredths = LeadingZeroes Or Hundredths
    LSecs = LeadingZeroes Or Secs
    LMinsSecs = LeadingZeroes Or MinsSecs
    LMinsSecsHundredths = LeadingZeroes Or MinsSecs Or Hundredths
    LHoursMinsSecs = LeadingZeroes Or HoursMinsSecs
    LHoursMinsSecsHundredths = LeadingZeroes Or HoursMinsSecsHundredths
    LHoursMinsSecsMilliseconds = LeadingZeroes Or HoursMinsSecsMilliseconds
End Enum
