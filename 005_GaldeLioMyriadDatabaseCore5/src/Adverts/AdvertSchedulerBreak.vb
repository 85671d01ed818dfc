Imports GaldeLio.MyriadDatabaseCore5.Schedule
Imports GaldeLio.MyriadMediaEngineCore5

Namespace Adverts
''' <summary>
''' An unscheduled break of the log (its placeholder advert) while AdvertScheduler fills it: the
''' adverts placed so far and the adverts it turned away.
''' </summary>
<DebuggerDisplay("{BreakReferenceDateUtc} Adverts:{Adverts.Count} Rejected:{RejectedItems.Count}")>
Friend Class AdvertSchedulerBreak

    Public Sub New(placeholder As LogItem, breakReferenceDateUtc As Date)
        Me.Placeholder = placeholder
        Me.BreakReferenceDateUtc = breakReferenceDateUtc
    End Sub

    ''' <summary>
    ''' Nothing for an hour without breaks, which only carries the adverts it had to turn away.
    ''' </summary>
    Public ReadOnly Property Placeholder As LogItem
    Public ReadOnly Property BreakReferenceDateUtc As Date
    Public ReadOnly Property Adverts As New List(Of AdvertInfo)
    Public ReadOnly Property RejectedItems As New List(Of RejectedItem)

    ''' <summary>
    ''' Log items the break will hold: each advert, plus its tail when it has one.
    ''' </summary>
    Public ReadOnly Property ItemCount As Integer
        Get
            Return Adverts.Count + Adverts.Where(Function(a) a.IsTop).Count
        End Get
    End Property

    Public ReadOnly Property Duration As TimeSpan
        Get
            Return TimeSpan.FromTicks(Adverts.Sum(Function(a) a.TopDuration.Ticks + If(a.IsTop, a.TailDuration.Ticks, 0)))
        End Get
    End Property

    ''' <summary>
    ''' Why the advert may not go into this break, or Nothing when it may: the same advert twice
    ''' (unless both allow it), an advertiser collision its lines forbid, too many items, or too
    ''' long a break. A limit of zero is no limit.
    ''' </summary>
    Friend Function TestAdvert(info As AdvertInfo, maxItems As Integer, maxDuration As TimeSpan) As AdvertFailInfo
        For Each placed In Adverts
            If placed.Advert.MediaId = info.Advert.MediaId Then
                If Not (placed.AdvertLine.AllowAdvertCollisions AndAlso info.AdvertLine.AllowAdvertCollisions) Then
                    Return New AdvertFailInfo With {.FailReason = AdvertRuleNumbers.AdvertCollision, .RelatedId1 = placed.Advert.MediaId}
                End If
            ElseIf info.Collisions.ContainsKey(placed.Advert.MediaId) AndAlso info.Collisions(placed.Advert.MediaId) = CollisionTypeEnum.Hard Then
                Return New AdvertFailInfo With {.FailReason = AdvertRuleNumbers.AdvertContactCollision, .RelatedId1 = placed.Advert.MediaId, .RelatedId2 = placed.Advert.Advertiser?.AdvertiserInfo?.ArtistId}
            End If
        Next
        If maxItems > 0 AndAlso ItemCount + If(info.IsTop, 2, 1) > maxItems Then
            Return New AdvertFailInfo With {.FailReason = AdvertRuleNumbers.AdvertMaxItemsInBreak}
        End If
        If maxDuration > TimeSpan.Zero AndAlso Duration + info.TopDuration + If(info.IsTop, info.TailDuration, TimeSpan.Zero) > maxDuration Then
            Return New AdvertFailInfo With {.FailReason = AdvertRuleNumbers.AdvertMaxBreakDuration}
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' How many adverts already here share the advertiser in a way both lines allow.
    ''' </summary>
    Friend Function CountSoftCollisions(info As AdvertInfo) As Integer
        Return Adverts.Where(Function(a) info.Collisions.ContainsKey(a.Advert.MediaId) AndAlso info.Collisions(a.Advert.MediaId) = CollisionTypeEnum.Soft).Count
    End Function

    Friend Sub Reject(stationId As Integer, info As AdvertInfo, fail As AdvertFailInfo)
        RejectedItems.Add(New RejectedItem(stationId, MyriadItemTypes.Advert, info.Advert.MediaId, fail.FailReason.Value, 0, fail.RelatedId1) With {
            .RelatedItemId2 = fail.RelatedId2,
            .LogReference = If(Placeholder?.Reference, 0)
        })
    End Sub

    ''' <summary>
    ''' The media of the break in playing order: adverts with a tail first, then the others by
    ''' category (in the order they were placed within a category), then the tails, the first
    ''' advert's tail last.
    ''' </summary>
    Friend Function GetMediaInPlayOrder() As List(Of MediaItem)
        Dim tops = Adverts.Where(Function(a) a.IsTop).ToList
        Dim result = tops.Select(Function(a) a.Advert.MediaItem).ToList
        result.AddRange(Adverts.Where(Function(a) Not a.IsTop).OrderBy(Function(a) a.Category).Select(Function(a) a.Advert.MediaItem))
        result.AddRange(tops.AsEnumerable.Reverse.Select(Function(a) a.TailMediaItem))
        Return result
    End Function

End Class
End Namespace
