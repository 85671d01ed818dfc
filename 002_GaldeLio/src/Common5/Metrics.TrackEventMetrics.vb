Namespace Common5
Partial Public Class Metrics
    Partial Public Class ObjectWatcher
        ''' <summary>An event with its metrics and no properties (the pad's mixdowns).</summary>
        Public Sub TrackEvent(eventName As String, propertyMetrics As IDictionary(Of String, Double))
            TrackEvent(eventName, Nothing, propertyMetrics)
        End Sub
    End Class
End Class
End Namespace
