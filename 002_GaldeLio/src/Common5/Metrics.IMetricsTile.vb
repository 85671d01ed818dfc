Namespace Common5
Partial Public Class Metrics
    ''' <summary>A view (tile) that reports its use through its own ViewWatcher.</summary>
    Public Interface IMetricsTile
        ReadOnly Property MetricsWatcher As ViewWatcher
    End Interface
End Class
End Namespace
