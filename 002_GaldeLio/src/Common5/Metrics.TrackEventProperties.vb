Namespace Common5
Partial Public Class Metrics
    Partial Public Class ObjectWatcher
        ''' <summary>An event with its properties and no metrics (the playout views' usage events).</summary>
        Public Sub TrackEvent(eventName As String, properties As IDictionary(Of String, String))
            TrackEvent(eventName, properties, Nothing)
        End Sub
    End Class
End Class
End Namespace
