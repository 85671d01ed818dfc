' Labels A to D as 1 to 4; None (0) has no Description.
Imports System.ComponentModel

Namespace Adverts
	Public Enum RangeEnum
		None = 0
		<Description("A")> A = 1
		<Description("B")> B = 2
		<Description("C")> C = 3
		<Description("D")> D = 4
	End Enum
End Namespace
