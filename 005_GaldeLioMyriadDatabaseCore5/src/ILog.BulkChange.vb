''' <summary>
''' Whether a bulk change is running (between BeginBulkChange and FinishBulkChange): the playout's
''' log view (007) leaves single additions alone until it finishes.
''' </summary>
Partial Public Interface ILog
    ReadOnly Property IsBulkChangeActive As Boolean
End Interface
