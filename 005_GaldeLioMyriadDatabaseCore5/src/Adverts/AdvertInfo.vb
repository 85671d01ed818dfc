' Holds one advert's scheduling state in dictionaries keyed 0 to 23: required play counts, plays
' scheduled and already-scheduled counts. It also tracks collisions and rejections per key. The
' constructor seeds the three count dictionaries, so ClearPlayCounts can index them without a
' missing-key error. FrictionWeighting turns the collisions into a single score.
Namespace Adverts
<DebuggerDisplay("{Advert.MediaId} {Advert.MediaItem.ItemTitle} {Advert.Advertiser.AdvertiserInfo?.ArtistName}")>
Friend Class AdvertInfo
    Public Advert As Advert
    Public AdvertLine As AdvertLine
    Public AlreadyScheduledInfo As New Dictionary(Of Integer, Integer)
    Public RequiredPlayCountInfo As New Dictionary(Of Integer, PlayCountInfo)
    Public NumberPlaysScheduled As New Dictionary(Of Integer, Integer)
    Public Sub ClearPlayCounts()
        For index As Integer = 0 To 23
            ' The value is read, changed and written back at the end, so the reset sticks even if
            ' PlayCountInfo is a value type.
            Dim info As PlayCountInfo = RequiredPlayCountInfo(index)
            With info
                .Count = 0
                .Range = RangeEnum.None
            End With
            RequiredPlayCountInfo(index) = info
            NumberPlaysScheduled(index) = 0
        Next
    End Sub

    ''' <summary>
    ''' The duration of the top or tail.
    ''' </summary>
    Public ReadOnly Property TopDuration As TimeSpan
        Get
            If Advert?.MediaItem Is Nothing Then
                Return TimeSpan.Zero
            Else
                ' Max clamps a negative length to zero, so a length of minus two seconds gives
                ' zero.
                Return Max(Advert.MediaItem.TotalLength, TimeSpan.Zero)
            End If
        End Get
    End Property
    Public ReadOnly Property TailDuration As TimeSpan
        Get
            If TailMediaItem Is Nothing Then
                Return TimeSpan.Zero
            Else
                Return Max(TailMediaItem.MediaLength.Length, TimeSpan.Zero)
            End If
        End Get
    End Property
    Public Collisions As New Dictionary(Of Integer, CollisionTypeEnum)
    Public RejectedForHour As New Dictionary(Of Integer, Boolean)
    Public IsTop As Boolean
    Public IsTail As Boolean
    Public Category As Integer
    Public TailMediaItem As GaldeLio.MyriadMediaEngineCore5.MediaItem
    Public ReadOnly Property FrictionWeighting As Integer
        Get
            ' Hard collisions count double: two hard and one soft give 2*2+1 = 5.
            Return (Collisions.Where(Function(c) c.Value = CollisionTypeEnum.Hard).Count * 2) +
                Collisions.Where(Function(c) c.Value = CollisionTypeEnum.Soft).Count
        End Get
    End Property
    Sub New()
        MyBase.New()
        For index As Integer = 0 To 23
            ' Nothing gives each slot its type's default, which is 0 for the integer dictionaries.
            RequiredPlayCountInfo.Add(index, Nothing)
            NumberPlaysScheduled.Add(index, Nothing)
            AlreadyScheduledInfo.Add(index, Nothing)
        Next
    End Sub

End Class
End Namespace
