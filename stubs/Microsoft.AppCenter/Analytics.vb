' Stand-in for Microsoft.AppCenter.Analytics.Analytics: events are kept in memory (no upload).
Namespace Microsoft.AppCenter.Analytics
    Public NotInheritable Class Analytics
        ''' <summary>One tracked event: its name, properties and the user id at the time.</summary>
        Public Class TrackedEvent
            Public Property Name As String
            Public Property Properties As IDictionary(Of String, String)
            Public Property UserId As String
        End Class

        Private Shared ReadOnly _Events As New List(Of TrackedEvent)

        ''' <summary>A copy of the events recorded since Analytics was started.</summary>
        Public Shared ReadOnly Property Events As List(Of TrackedEvent)
            Get
                SyncLock _Events
                    Return New List(Of TrackedEvent)(_Events)
                End SyncLock
            End Get
        End Property

        Public Shared Sub TrackEvent(name As String, Optional properties As IDictionary(Of String, String) = Nothing)
            ' Like the real service, nothing is recorded before AppCenter.Start named Analytics.
            If Not AppCenter.IsStarted(GetType(Analytics)) Then Return
            SyncLock _Events
                _Events.Add(New TrackedEvent With {
                    .Name = name,
                    .Properties = If(properties Is Nothing, New Dictionary(Of String, String), New Dictionary(Of String, String)(properties)),
                    .UserId = AppCenter.UserId})
            End SyncLock
        End Sub
    End Class
End Namespace
