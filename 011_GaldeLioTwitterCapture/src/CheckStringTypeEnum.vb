''' <summary>What type of characters a string is checked against.</summary>
Public Enum CheckStringTypeEnum
   ''' <summary>
   ''' Numbering starts at 1, so an unset value of 0 matches no member.
   ''' </summary>
   Numbers = 1
   AlphaNumeric = 2
   UCaseAlphabet = 3
   AlphabetAndSpace = 4
   NumbersAndSpace = 5
End Enum
