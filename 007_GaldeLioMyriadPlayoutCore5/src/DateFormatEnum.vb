''' <summary>
''' Six layout choices numbered 0 to 5; zero is dfYYYYMMDD.
''' </summary>
Public Enum DateFormatEnum
    dfYYYYMMDD = 0
    dfYYYYMMDDHHMMSS = 1
    dfYYYYMMDDHHMMSSFFF = 2
    dfHHMMSS = 3
    dfYYYYMMDDHHMM = 4
    dfHHMM = 5
End Enum
