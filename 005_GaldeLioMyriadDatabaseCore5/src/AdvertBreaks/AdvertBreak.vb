Namespace AdvertBreaks
''' <summary>
''' One advert break of a station's log as kept in [AdvertBreaks]: its time and the adverts in it
''' (held as JSON in the Settings column), so split players can compare break lengths without
''' reading the log.
''' </summary>
<DebuggerDisplay("{ReferenceDateTimeUtc} Station:{StationId} Items:{Items.Count}")>
Public Class AdvertBreak
    Public Property Reference As Integer
    Public Property StationId As Integer
    Public Property ReferenceDateTimeUtc As Date
    Public Property Items As New List(Of AdvertBreakItem)

    ''' <summary>
    ''' The summed length of the adverts; an empty (unscheduled) break gives zero.
    ''' </summary>
    Public Function GetBreakDuration() As TimeSpan
        Return TimeSpan.FromTicks(Items.Sum(Function(i) Math.Max(i.Duration.Ticks, 0)))
    End Function

    ''' <summary>
    ''' True when both breaks hold the same adverts, in the same order and with the same lengths.
    ''' </summary>
    Friend Function HasSameItems(other As AdvertBreak) As Boolean
        If other Is Nothing OrElse other.Items.Count <> Items.Count Then Return False
        For index = 0 To Items.Count - 1
            If Items(index).MediaId <> other.Items(index).MediaId OrElse Items(index).Duration <> other.Items(index).Duration Then Return False
        Next
        Return True
    End Function
End Class

<DebuggerDisplay("{MediaId} {Title} {Duration}")>
Public Class AdvertBreakItem
    Public Property MediaId As Integer
    Public Property Title As String
    Public Property Duration As TimeSpan
End Class
End Namespace
