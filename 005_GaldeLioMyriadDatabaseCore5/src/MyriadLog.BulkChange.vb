Partial Public Class MyriadLog

    ''' <summary>
    ''' Exposes _IsBulkChangeActive through ILog, read-only.
    ''' </summary>
    Public ReadOnly Property IsBulkChangeActive As Boolean Implements ILog.IsBulkChangeActive
        Get
            ' Callers can read the flag here but cannot set it.
            Return _IsBulkChangeActive
        End Get
    End Property

End Class
