''' <summary>
''' Three Integer enums naming string character classes (numbered from 1), soft versus hard
''' collisions, and six date-time layouts (numbered from 0).
''' </summary>
Public Enum CheckStringTypeEnum As Integer
    Numbers = 1
    AlphaNumeric = 2
    UCaseAlphabet = 3
    AlphabetAndSpace = 4
    NumbersAndSpace = 5
End Enum

Public Enum CollisionTypeEnum As Integer
    Soft = 0
    Hard = 1
End Enum

Public Enum DateFormatEnum As Integer
    dfYYYYMMDD = 0
    dfYYYYMMDDHHMMSS = 1
    dfYYYYMMDDHHMMSSFFF = 2
    dfHHMMSS = 3
    dfYYYYMMDDHHMM = 4
    dfHHMM = 5
End Enum
