''' <summary>Enumerator for options when trimming times to strings</summary>
<Flags()>
Public Enum TrimTimeParts
   ''' <summary>
   ''' Milliseconds has its own bit (16), apart from Hundredths (1). Either one can be combined with
   ''' the other parts.
   ''' </summary>
   Milliseconds = &H10 ' 16
   Hundredths = &H1 ' 1
   Secs = &H2 ' 2
   Mins = &H4 ' 4
   Hours = &H8 ' 8
   MinsSecs = &H6 'Mins + Secs      ' 4 + 2 = 6
   MinsSecsHundredths = &H7 'Mins + Secs + Hundredths 	 ' 4 + 2 + 1 = 7 
   HoursMins = &HC ' Hours + Mins
   HoursMinsSecs = &HE 'Hours + Mins + Secs 	   ' 8 + 4 + 2 = e
   HoursMinsSecsHundredths = &HF 'Hours + Mins + Secs + Hundredths      ' 8 + 4 + 2 + 1 = f
   ''' <summary>
   ''' 16 + 8 + 4 + 2 = 30 (&amp;H1E), so Hundredths is not included.
   ''' </summary>
   HoursMinsSecsMilliseconds = &H1E ' 16 + 8 + 4 + 2 = 1e

   ''' <summary>
   ''' The &amp;H1000 bit sits above every part bit, so OR-ing it leaves the parts intact.
   ''' </summary>
   LeadingZeroes = &H1000 ' Bitwise-OR this with how you want it formatted, for example HoursMins + LeadingZeroes to get 02:47 instead of 2:47
   ''' <summary>
   ''' Each L member is its plain member plus &amp;H1000, for example LHoursMins = &amp;H1000 +
   ''' &amp;HC = &amp;H100C.
   ''' </summary>
   LHundredths = &H1001
   LSecs = &H1002
   LMinsSecs = &H1006
   LMinsSecsHundredths = &H1007
   LHoursMins = &H100C
   LHoursMinsSecs = &H100E
   LHoursMinsSecsHundredths = &H100F
   LHoursMinsSecsMilliseconds = &H101E
End Enum
