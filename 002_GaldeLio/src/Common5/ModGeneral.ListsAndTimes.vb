Imports System.Runtime.CompilerServices

Namespace Common5
Partial Public Module ModGeneral

    ''' <summary>
    ''' Moves an item of the list to a new index (the list is shorter by the item while it moves, as
    ''' in ObservableCollection.Move). Nothing happens when the item is not in the list.
    ''' </summary>
    <Extension>
    Public Sub Move(Of T)(items As List(Of T), item As T, newIndex As Integer)
        If items Is Nothing Then Return
        Dim oldIndex = items.IndexOf(item)
        If oldIndex < 0 OrElse oldIndex = newIndex Then Return
        items.RemoveAt(oldIndex)
        items.Insert(Math.Max(0, Math.Min(newIndex, items.Count)), item)
    End Sub

    Private ReadOnly _ListRandom As New Random

    ''' <summary>Puts the items of the list in a random order in place, and returns the list.</summary>
    Public Function RandomizeList(Of T)(items As List(Of T)) As List(Of T)
        If items Is Nothing Then Return Nothing
        Dim shuffled = items
        SyncLock _ListRandom
            For index = shuffled.Count - 1 To 1 Step -1
                Dim other = _ListRandom.Next(index + 1)
                Dim swap = shuffled(index)
                shuffled(index) = shuffled(other)
                shuffled(other) = swap
            Next
        End SyncLock
        Return shuffled
    End Function

    ''' <summary>True when both times fall in the same hour of the same day.</summary>
    Public Function IsSameHour(time1 As Date, time2 As Date) As Boolean
        Return time1.Date = time2.Date AndAlso time1.Hour = time2.Hour
    End Function

    ''' <summary>
    ''' A time shown with only the parts asked for (the bits of the TrimTimeParts enums: 1
    ''' hundredths, 2 seconds, 4 minutes, 8 hours, 16 milliseconds, 4096 a two-digit first part).
    ''' The first part shown carries the whole of the time above it, so 1:15:30 as minutes and
    ''' seconds is "75:30"; a negative time starts with "-".
    ''' </summary>
    Public Function TrimmedTime(time As TimeSpan, parts As Integer) As String
        Dim text As New System.Text.StringBuilder(If(time < TimeSpan.Zero, "-", ""))
        time = time.Duration()
        Dim units = {Tuple.Create(8, TimeSpan.TicksPerHour, 24L), Tuple.Create(4, TimeSpan.TicksPerMinute, 60L), Tuple.Create(2, TimeSpan.TicksPerSecond, 60L)}
        Dim first = True
        For Each unit In units.Where(Function(u) (parts And u.Item1) <> 0)
            Dim value = time.Ticks \ unit.Item2
            If Not first Then value = value Mod unit.Item3
            text.Append(If(first, "", ":")).Append(value.ToString(If(first AndAlso (parts And 4096) = 0, "0", "00")))
            first = False
        Next
        If (parts And 16) <> 0 Then
            text.Append(If(first, "", ".")).Append(time.Milliseconds.ToString("000"))
        ElseIf (parts And 1) <> 0 Then
            text.Append(If(first, "", ".")).Append((time.Milliseconds \ 10).ToString("00"))
        End If
        Return text.ToString()
    End Function

End Module
End Namespace
