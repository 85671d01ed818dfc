Namespace Common5
Partial Public Module ModGeneral
    ''' <summary>
    ''' The Monday starting the week the date falls in (weeks run Monday to Sunday), at midnight,
    ''' of the same Kind. Example: Thursday 2024-05-16 14:30 gives Monday 2024-05-13 00:00.
    ''' </summary>
    Public Function StartOfWeek(value As Date) As Date
        Dim daysSinceMonday As Integer = (CInt(value.DayOfWeek) + 6) Mod 7
        Return value.Date.AddDays(-daysSinceMonday)
    End Function
End Module
End Namespace
