' Stand-in for Microsoft.AppCenter.Crashes.Crashes: handled errors are kept in memory (no upload).
Namespace Microsoft.AppCenter.Crashes
    Public NotInheritable Class Crashes
        Private Shared ReadOnly _Errors As New List(Of KeyValuePair(Of Exception, IDictionary(Of String, String)))

        ''' <summary>A copy of the errors recorded since Crashes was started, with their properties.</summary>
        Public Shared ReadOnly Property Errors As List(Of KeyValuePair(Of Exception, IDictionary(Of String, String)))
            Get
                SyncLock _Errors
                    Return New List(Of KeyValuePair(Of Exception, IDictionary(Of String, String)))(_Errors)
                End SyncLock
            End Get
        End Property

        Public Shared Sub TrackError(exception As Exception, Optional properties As IDictionary(Of String, String) = Nothing)
            If exception Is Nothing Then Throw New ArgumentNullException(NameOf(exception))
            If Not AppCenter.IsStarted(GetType(Crashes)) Then Return
            SyncLock _Errors
                _Errors.Add(New KeyValuePair(Of Exception, IDictionary(Of String, String))(exception,
                    If(properties Is Nothing, New Dictionary(Of String, String), New Dictionary(Of String, String)(properties))))
            End SyncLock
        End Sub
    End Class
End Namespace
