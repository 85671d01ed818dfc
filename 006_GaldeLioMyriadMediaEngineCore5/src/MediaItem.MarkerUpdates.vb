' Keeps the item's Markers collection in step with its Loops and NowPlayingItems lists. Each
' function pairs list entry n with the marker of its type whose MarkerTypeIndex is n, creating
' that marker when absent and copying start, length and title onto it. It then deletes markers of
' that type whose index lies past the list's end. Markers of other types are untouched, so the two
' functions can run in either order.
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.SmoothStream5
Imports Newtonsoft.Json
Imports System.ComponentModel


Imports GaldeLio.Common5.ClockFiles
Imports GaldeLio.Common5.Common
Imports GaldeLio.Common5.MyriadClocks
Imports GaldeLio.Common5.MyriadDates
Imports GaldeLio.Common5.MyriadScheduleSegment
Imports GaldeLio.Common5.SerializeObject
Imports GaldeLio.MyriadCore5.CutSettings
Imports Newtonsoft.Json.Linq


Partial Public Class MediaItem
    Implements INotifyPropertyChanged


    Public Function UpdateLoopMarkers() As Object


        For count As Integer = 0 To Loops.Count - 1


            Dim theLoop As MediaLoopTiming = _Loops(count)
            Dim NewMarker As Boolean = False
            Dim TheIndex As Integer = count
            ' Markers are matched to loops by position alone, so reordering Loops retimes existing
            ' markers rather than replacing them.
            Dim ExistingMark As MediaItemMark = (From m In Markers Where m.MarkerType = MediaItemMark.MarkType.LoopInfo And m.MarkerTypeIndex = TheIndex Select m).FirstOrDefault
            If ExistingMark Is Nothing Then
                ExistingMark = New MediaItemMark(MediaItemMark.MarkType.LoopInfo, count) With {.MarkerColor = MyriadTimingColors.LoopInfoWpf}
                NewMarker = True
            End If
            ExistingMark.StartTime = theLoop.Start
            ExistingMark.Length = theLoop.Length
            ' VB string comparison treats Nothing as empty, so a null or empty caption gets the
            ' default title.
            ExistingMark.Title = If(theLoop.Caption > "", theLoop.Caption, "Loop ")
            If NewMarker Then
                Markers.Add(ExistingMark)
            End If
        Next


        ' ToList copies the matches before removal, since the query reads Markers itself. With
        ' loop markers at indexes 0 to 2 and two loops, index 2 goes; with no loops, Count - 1 is
        ' -1 and every loop marker goes.
        Dim LoopMarkers = (From m In Markers Where m.MarkerType = MediaItemMark.MarkType.LoopInfo And m.MarkerTypeIndex > Loops.Count - 1 Select m).ToList
        For Each m In LoopMarkers
            Markers.Remove(m)
        Next
        Return True
    End Function

    ''' <summary>
    ''' Same pattern for now-playing entries, with their own marker type, colour and fallback title.
    ''' </summary>
    Public Function UpdateNowPlayingItemMarkers() As Object
        For count As Integer = 0 To NowPlayingItems.Count - 1

            Dim theLoop As MediaNowPlayingItem = _NowPlayingItems(count)
            Dim NewMarker As Boolean = False
            Dim TheIndex As Integer = count
            Dim ExistingMark As MediaItemMark = (From m In Markers Where m.MarkerType = MediaItemMark.MarkType.NowPlayingItem And m.MarkerTypeIndex = TheIndex Select m).FirstOrDefault
            If ExistingMark Is Nothing Then
                ExistingMark = New MediaItemMark(MediaItemMark.MarkType.NowPlayingItem, count) With {.MarkerColor = MyriadTimingColors.NowPlayingInfoWpf}
                NewMarker = True
            End If
            ExistingMark.StartTime = theLoop.Start
            ExistingMark.Length = theLoop.Length
            ExistingMark.Title = If(theLoop.ItemTitle > "", theLoop.ItemTitle, "Now Playing item")
            If NewMarker Then
                Markers.Add(ExistingMark)
            End If
        Next


        Dim LoopMarkers = (From m In Markers Where m.MarkerType = MediaItemMark.MarkType.NowPlayingItem And m.MarkerTypeIndex > NowPlayingItems.Count - 1 Select m).ToList
        For Each m In LoopMarkers
            Markers.Remove(m)
        Next
        Return True
    End Function


End Class
