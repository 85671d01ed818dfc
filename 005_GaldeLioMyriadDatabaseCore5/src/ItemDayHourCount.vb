' Represents one date as a row of 24 hourly play-count cells, plus date captions for display.
' HourCount holds one HourCountClass per hour of the day, indexed 0 to 23. HourCount0 through
' HourCount23 expose each slot as its own named property. Each cell turns its item and artist
' counts into a short caption, and both date captions go blank while ScheduledDate holds the
' default Date value.
Imports System.Globalization

Public Class ItemDayHourCount

    Public Property ScheduledDate As Date

    ''' <summary>
    ''' Chooses the format by comparing the year with the current clock year. A date in the current
    ''' year omits the year, so the same stored date can get a different caption once the calendar
    ''' year changes.
    ''' </summary>
    Public ReadOnly Property ScheduledDateCaption As String
        Get
            If ScheduledDate = Nothing Then
                Return ""
            Else
                ' The culture's month-day pattern is shortened by turning the full month name into
                ' the abbreviated one. For example, en-US "MMMM d" becomes "MMM d", giving a
                ' caption like "Tue Mar 5". Dates from other years fall back to the culture's
                ' short date pattern.
                If ScheduledDate.Year = Date.Now.Year Then
                    Return ScheduledDate.ToString("ddd") & " " & ScheduledDate.ToString(CultureInfo.CurrentCulture.DateTimeFormat.MonthDayPattern.Replace("MMMM", "MMM"))
                Else
                    Return ScheduledDate.ToString("d")
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property ScheduledWeekDayCaption As String
        Get
            ' Taking .Date drops the time of day, which does not change the weekday name.
            If ScheduledDate = Nothing Then
                Return ""
            Else
                Return (ScheduledDate.Date).ToString("ddd")
            End If
        End Get
    End Property

    ''' <summary>
    ''' Holds the counts for one hour of one day.
    ''' </summary>
    Public Class HourCountClass
        Public Property IsHighlit As Boolean
        Public Property ItemPlayCount As Integer
        Public Property ArtistPlayCount As Integer

        Public ReadOnly Property Caption As String
            Get
                ' An item count takes precedence over the artist count. For example, (2, 5) shows
                ' "2", (0, 3) shows "+" and (0, 0) shows an empty string. Non-positive counts are
                ' treated as nothing to show.
                If ItemPlayCount > 0 Then
                    Return ItemPlayCount.ToString
                ElseIf ArtistPlayCount > 0 Then
                    Return "+"
                Else
                    Return ""
                End If
            End Get
        End Property

        ''' <summary>
        ''' Returning Caption means anything that displays the object as text shows the same short
        ''' marker.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Caption
        End Function

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Sets both counts. IsHighlit stays False until it is set separately.
        ''' </summary>
        Public Sub New(itemPlayCount As Integer, artistPlayCount As Integer)
            Me.ItemPlayCount = itemPlayCount
            Me.ArtistPlayCount = artistPlayCount
        End Sub

    End Class


    ''' <summary>
    ''' "New HourCountClass(23) {}" creates 24 slots, indices 0 to 23, and every slot starts as
    ''' Nothing. Callers must fill a slot before reading counts through it.
    ''' </summary>
    Public Property HourCount() As HourCountClass() = New HourCountClass(23) {}
    ''' <summary>
    ''' Each numbered property returns the array slot at the same index. It returns Nothing if that
    ''' hour was never filled, and it reflects any later replacement of the HourCount array.
    ''' </summary>
    Public ReadOnly Property HourCount0 As HourCountClass
        Get
            Return HourCount(0)
        End Get
    End Property
    Public ReadOnly Property HourCount1 As HourCountClass
        Get
            Return HourCount(1)
        End Get
    End Property
    Public ReadOnly Property HourCount2 As HourCountClass
        Get
            Return HourCount(2)
        End Get
    End Property
    Public ReadOnly Property HourCount3 As HourCountClass
        Get
            Return HourCount(3)
        End Get
    End Property
    Public ReadOnly Property HourCount4 As HourCountClass
        Get
            Return HourCount(4)
        End Get
    End Property
    Public ReadOnly Property HourCount5 As HourCountClass
        Get
            Return HourCount(5)
        End Get
    End Property
    Public ReadOnly Property HourCount6 As HourCountClass
        Get
            Return HourCount(6)
        End Get
    End Property
    Public ReadOnly Property HourCount7 As HourCountClass
        Get
            Return HourCount(7)
        End Get
    End Property
    Public ReadOnly Property HourCount8 As HourCountClass
        Get
            Return HourCount(8)
        End Get
    End Property
    Public ReadOnly Property HourCount9 As HourCountClass
        Get
            Return HourCount(9)
        End Get
    End Property
    Public ReadOnly Property HourCount10 As HourCountClass
        Get
            Return HourCount(10)
        End Get
    End Property
    Public ReadOnly Property HourCount11 As HourCountClass
        Get
            Return HourCount(11)
        End Get
    End Property
    Public ReadOnly Property HourCount12 As HourCountClass
        Get
            Return HourCount(12)
        End Get
    End Property
    Public ReadOnly Property HourCount13 As HourCountClass
        Get
            Return HourCount(13)
        End Get
    End Property
    Public ReadOnly Property HourCount14 As HourCountClass
        Get
            Return HourCount(14)
        End Get
    End Property
    Public ReadOnly Property HourCount15 As HourCountClass
        Get
            Return HourCount(15)
        End Get
    End Property
    Public ReadOnly Property HourCount16 As HourCountClass
        Get
            Return HourCount(16)
        End Get
    End Property
    Public ReadOnly Property HourCount17 As HourCountClass
        Get
            Return HourCount(17)
        End Get
    End Property
    Public ReadOnly Property HourCount18 As HourCountClass
        Get
            Return HourCount(18)
        End Get
    End Property
    Public ReadOnly Property HourCount19 As HourCountClass
        Get
            Return HourCount(19)
        End Get
    End Property
    Public ReadOnly Property HourCount20 As HourCountClass
        Get
            Return HourCount(20)
        End Get
    End Property
    Public ReadOnly Property HourCount21 As HourCountClass
        Get
            Return HourCount(21)
        End Get
    End Property
    Public ReadOnly Property HourCount22 As HourCountClass
        Get
            Return HourCount(22)
        End Get
    End Property
    Public ReadOnly Property HourCount23 As HourCountClass
        Get
            Return HourCount(23)
        End Get
    End Property

End Class
