' Report kinds for advert management, with Description attributes giving display text; log report
' kinds are numbered separately.
Imports System.ComponentModel

Namespace Adverts.Management

Public Enum ViewTypeEnum
    <Description("Advert Report")>
    Adverts = 0
    <Description("Log Report")>
    Log = 1
End Enum

''' <summary>
''' Values start at 101, so they never overlap ViewTypeEnum's 0 and 1.
''' </summary>
Public Enum LogViewTypeEnum
    <Description("Number of Advert Breaks in Log")>
    BreaksInLog = 101
    <Description("Number of Adverts in Log")>
    AdvertsInLog = 102
    <Description("Advert Scheduling Achievement")>
    AdvertSchedulingAchieved = 103
End Enum

End Namespace
