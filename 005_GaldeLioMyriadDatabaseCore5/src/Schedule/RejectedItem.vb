Imports GaldeLio.MyriadMediaEngineCore5

Namespace Schedule

    ''' <summary>
    ''' An item the scheduler turned down, and the rule that did it (table ScheduledRejectedItems).
    ''' RelatedItemId1/2 and RelatedDateUtc say what it clashed with, e.g. the artist and the time
    ''' that artist plays.
    ''' </summary>
    Public Class RejectedItem

        Public Sub New()
        End Sub

        Public Sub New(stationId As Integer, itemType As MyriadItemTypes, mediaId As Integer, ruleNumber As Rules.RuleBase.RuleNumberEnum, passNumber As Integer)
            Me.StationId = stationId
            Me.ItemType = itemType
            Me.MediaId = mediaId
            Me.RuleNumber = ruleNumber
            Me.PassNumber = passNumber
        End Sub

        Public Sub New(stationId As Integer, itemType As MyriadItemTypes, mediaId As Integer, ruleNumber As Rules.RuleBase.RuleNumberEnum, passNumber As Integer, relatedItemId1 As Integer?)
            Me.New(stationId, itemType, mediaId, ruleNumber, passNumber)
            Me.RelatedItemId1 = relatedItemId1
        End Sub

        Public Sub New(stationId As Integer, itemType As MyriadItemTypes, mediaId As Integer, ruleNumber As Rules.RuleBase.RuleNumberEnum, passNumber As Integer, relatedItemId1 As Integer?, relatedDateUtc As Date?)
            Me.New(stationId, itemType, mediaId, ruleNumber, passNumber, relatedItemId1)
            Me.RelatedDateUtc = relatedDateUtc
        End Sub

        Public Sub New(stationId As Integer, itemType As MyriadItemTypes, mediaId As Integer, ruleNumber As Rules.RuleBase.RuleNumberEnum, passNumber As Integer, relatedItemId1 As Integer?, relatedItemId2 As Integer?, relatedDateUtc As Date?)
            Me.New(stationId, itemType, mediaId, ruleNumber, passNumber, relatedItemId1, relatedDateUtc)
            Me.RelatedItemId2 = relatedItemId2
        End Sub

        Public Property StationId As Integer
        Public Property LogReference As Integer
        Public Property LogSequenceBase As Integer
        Public Property ReferenceDateUtc As Date?
        Public Property RuleNumber As Rules.RuleBase.RuleNumberEnum
        ''' <summary>Why the rule failed: 1 below its minimum in a row, 2 over its maximum, 4 too close, 8 not allowed.</summary>
        Public Property RuleReason As Integer?
        Public Property PassNumber As Integer
        Public Property MediaId As Integer
        Public Property ItemType As MyriadItemTypes
        Public Property RelatedItemId1 As Integer?
        Public Property RelatedItemId2 As Integer?
        Public Property RelatedDateUtc As Date?

    End Class

End Namespace
