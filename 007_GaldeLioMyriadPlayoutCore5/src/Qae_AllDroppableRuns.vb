Imports GaldeLio.MyriadDatabaseCore5

''' <summary>
''' An item AutoFade may drop to bring the log back to its next time point
''' </summary>
Public Class QAE_DroppableRunItem
    Public LogReference As Integer
    Public Flags As LogItemFlagsEnum
    ''' <summary>Seconds from the media start to the untrimmed extro</summary>
    Public MainLength As Single
    ''' <summary>Higher values are dropped first</summary>
    Public UnImportance As Integer
    Public PlayRate As Single = 1.0F

    ''' <summary>The seconds of log time the item takes at its play rate</summary>
    Public ReadOnly Property PlayedLength As Single
        Get
            If PlayRate <= 0 Then Return MainLength
            Return MainLength / PlayRate
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return $"Ref:{LogReference}, Length:{MainLength:0.00}s, Rate:{PlayRate:0.000}, UnImportance:{UnImportance}, Flags:{Flags}"
    End Function
End Class

''' <summary>
''' Droppable items that follow one another in the log, with the item that leads into the run
''' </summary>
Public Class QAE_DroppableRun
    Public ReadOnly Items As New List(Of QAE_DroppableRunItem)
    ''' <summary>The item before the run, which links into its first item</summary>
    Public LinkPreRollItem As LogItemTiming
    ''' <summary>Seconds of the pre-roll item's impact on the run's first item</summary>
    Public LinkPreRollLength As Single

    ''' <summary>
    ''' The seconds dropping the item gains, or 0 when it is not in the run
    ''' </summary>
    Public Function GetItemImpactLength(logReference As Integer) As Single
        Dim item = Items.FirstOrDefault(Function(i) i.LogReference = logReference)
        If item Is Nothing Then Return 0
        Return Math.Max(0, item.PlayedLength)
    End Function

    Public Overrides Function ToString() As String
        Return $"{Items.Count} items, pre-roll {If(LinkPreRollItem Is Nothing, "none", $"{LinkPreRollLength:0.00}s")}"
    End Function
End Class

''' <summary>
''' All the runs of droppable items up to the next time point
''' </summary>
Public Class Qae_AllDroppableRuns
    Public ReadOnly Runs As New List(Of QAE_DroppableRun)

    Public Function GetTotalItemCount() As Integer
        SyncLock Me
            Return Runs.Sum(Function(r) r.Items.Count)
        End SyncLock
    End Function

    ''' <summary>The largest UnImportance of any item, 0 without items</summary>
    Public Function GetHighestUnImportanceValue() As Integer
        SyncLock Me
            Return Runs.SelectMany(Function(r) r.Items).Select(Function(i) i.UnImportance).DefaultIfEmpty(0).Max()
        End SyncLock
    End Function

    ''' <summary>The runs holding at least one item of that UnImportance</summary>
    Public Function GetAllRunsWithUnImportance(unImportance As Integer) As List(Of QAE_DroppableRun)
        SyncLock Me
            Return Runs.Where(Function(r) r.Items.Any(Function(i) i.UnImportance = unImportance)).ToList()
        End SyncLock
    End Function
End Class
