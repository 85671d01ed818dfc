''' <summary>
''' Five check kinds numbered from 1, so the unset value zero matches no member.
''' </summary>
Public Enum CheckStringTypeEnum
    Numbers = 1
    AlphaNumeric = 2
    UCaseAlphabet = 3
    AlphabetAndSpace = 4
    NumbersAndSpace = 5
End Enum
