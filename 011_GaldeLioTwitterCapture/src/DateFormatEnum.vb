''' <summary>Formats for writing out date/time values.</summary>
Public Enum DateFormatEnum
   ''' <summary>
   ''' The values are set explicitly, so each format keeps the same integer if members are
   ''' reordered.
   ''' </summary>
   dfYYYYMMDD = 0
   dfYYYYMMDDHHMMSS = 1
   dfYYYYMMDDHHMMSSFFF = 2
   dfHHMMSS = 3
End Enum
