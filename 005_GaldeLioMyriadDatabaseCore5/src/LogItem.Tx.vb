Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' How the playout's log view (007) reads a log item: the timed item a gap runs to, the items that
''' hold no place of their own among the shown rows, and the content an item transmits.
''' </summary>
Partial Public Class LogItem

    ''' <summary>
    ''' Whether item is a timed item (one with a reference time) later in the log than this one: a
    ''' time this item's gap runs to
    ''' </summary>
    Public Function IsReferenceForItem(item As LogItem) As Boolean
        Return item IsNot Nothing AndAlso item.ItemSequence.IsAfter(ItemSequence) AndAlso item.ReferenceDateTimeUtc > Date.MinValue
    End Function

    ''' <summary>
    ''' A secondary item the chain plays under the item before it (a bed or intro under it), so it
    ''' keeps to that item's place in the log
    ''' </summary>
    Public ReadOnly Property IsSecondaryScopedChainItem_ As Boolean
        Get
            Return ChainType = LogItemChainTypeEnum.Music_Background_Weather_Under_Secondary_Intro
        End Get
    End Property

    ''' <summary>
    ''' The item's part in transmission
    ''' </summary>
    Public ReadOnly Property ItemTx As LogItemTx
        Get
            Return New LogItemTx(Me)
        End Get
    End Property

End Class

''' <summary>
''' A log item's part in transmission: a soft-deleted item stays in the log only; a split group item
''' cues its group's content, which the split manager plays, and names that group.
''' </summary>
Public Class LogItemTx

    Private ReadOnly _Item As LogItem

    Public Sub New(item As LogItem)
        _Item = item
    End Sub

    ''' <summary>Kept in the log but not played (soft deleted)</summary>
    Public ReadOnly Property IsLogOnlyItem_ As Boolean
        Get
            Return (_Item.ItemStatus And LogItemStatusEnum.SoftDeleted) <> 0
        End Get
    End Property

    ''' <summary>The item cues content held elsewhere (a split group's)</summary>
    Public ReadOnly Property IsCueItem As Boolean
        Get
            Return _Item.ItemType = MyriadItemTypes.SplitGroup
        End Get
    End Property

    ''' <summary>The reference of the content a cue item plays (its split group's id), 0 for other items</summary>
    Public ReadOnly Property TxContentReference As Integer
        Get
            Return If(IsCueItem, CInt(_Item.Information(1)), 0)
        End Get
    End Property

End Class
