' Bit flags giving why a log item failed; None is none.
Imports System.ComponentModel


<Flags>
Public Enum LogItemFailureCodeFlags
	None = 0
	<Description("No available player")>
	NoAvailablePlayer = 1 << 0

End Enum
