Imports GaldeLio.MyriadMediaEngineCore5

Namespace Media

    ''' <summary>
    ''' An item's place in a category's scheduling deck (table MediaDeck) and how often the
    ''' scheduler tested it before choosing it.
    ''' </summary>
    Public Class MediaDeckItem
        Public Property MediaId As Integer
        Public Property StationId As Integer
        Public Property ItemType As MediaItemTypes
        Public Property CategoryIndex As Integer
        Public Property CategoryNumber As Integer
        Public Property Position As Integer
        ''' <summary>Tests since the item was last chosen.</summary>
        Public Property CurTimesTested As Integer
        Public Property AvgTimesTestedBeforeSchedule As Integer
        Public Property NumTimesInAverage As Integer
        ''' <summary>Set when the item's place or counts changed and must be written back.</summary>
        Public Property SaveNeeded As Boolean

        ''' <summary>The item was tested and not chosen.</summary>
        Public Sub IncrementCurrentTimesTested()
            CurTimesTested += 1
        End Sub

        ''' <summary>The item was chosen: its tests since the last time join the average and start again.</summary>
        Public Sub IncrementAverageTimesTested()
            AvgTimesTestedBeforeSchedule = CInt(Math.Round((CLng(AvgTimesTestedBeforeSchedule) * NumTimesInAverage + CurTimesTested) / (NumTimesInAverage + 1)))
            NumTimesInAverage += 1
            CurTimesTested = 0
        End Sub
    End Class

    ''' <summary>A deck item with the title, subtitle and length shown in the deck editor.</summary>
    Public Class MediaDeckItemExtended
        Inherits MediaDeckItem
        Public Property ItemTitle As String
        Public Property ItemSubTitle As String
        Public Property ExtroStart As TimeSpan
    End Class

End Namespace
