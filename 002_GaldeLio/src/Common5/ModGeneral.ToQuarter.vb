Namespace Common5
Partial Public Module ModGeneral
    ''' <summary>The quarter of the year as "q1" to "q4" (copyright reports show a year and quarter as "2014q1").</summary>
    Public Function ToQuarter(value As Date) As String
        Return $"q{(value.Month - 1) \ 3 + 1}"
    End Function
End Module
End Namespace
