' Stand-in for Microsoft.AppCenter.AppCenter (no network service): remembers the app secret,
' the started services and the user id, so Metrics can start it once and tag events.
Namespace Microsoft.AppCenter
    Public NotInheritable Class AppCenter
        Private Shared ReadOnly _Lock As New Object
        Private Shared _AppSecret As String

        ''' <summary>True once Start has been called.</summary>
        Public Shared ReadOnly Property Configured As Boolean
            Get
                SyncLock _Lock
                    Return _AppSecret IsNot Nothing
                End SyncLock
            End Get
        End Property

        ''' <summary>The services (Analytics, Crashes) given to Start.</summary>
        Public Shared ReadOnly Property StartedServices As New List(Of Type)

        ''' <summary>The id set by SetUserId, attached to every recorded event.</summary>
        Public Shared ReadOnly Property UserId As String
            Get
                SyncLock _Lock
                    Return _UserId
                End SyncLock
            End Get
        End Property
        Private Shared _UserId As String

        Public Shared Sub Start(appSecret As String, ParamArray services As Type())
            SyncLock _Lock
                _AppSecret = If(appSecret, "")
                StartedServices.AddRange(services)
            End SyncLock
        End Sub

        Public Shared Sub SetUserId(userId As String)
            SyncLock _Lock
                _UserId = userId
            End SyncLock
        End Sub

        ''' <summary>Whether a service was started, so it records what it is given.</summary>
        Friend Shared Function IsStarted(service As Type) As Boolean
            SyncLock _Lock
                Return StartedServices.Contains(service)
            End SyncLock
        End Function
    End Class
End Namespace
