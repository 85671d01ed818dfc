Namespace Adverts
''' <summary>
''' Debugger views show each value's count and range on one line.
''' </summary>
<DebuggerDisplay("Count: {Count}, Range: {Range}")>
Public Structure PlayCountInfo
    Public Property Count As Integer
    Public Property Range As RangeEnum
End Structure
End Namespace
