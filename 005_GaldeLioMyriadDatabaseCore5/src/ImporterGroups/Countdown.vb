Imports System.Threading

Namespace ImporterGroups

    ''' <summary>
    ''' Counts down a duration, checking every few milliseconds: SecondChanged is raised when the
    ''' whole seconds remaining change and CountdownCompleted once when none remain, after which
    ''' the countdown stops. Events come on the synchronisation context it was created on (the UI
    ''' thread for an importer group), or on a pool thread when there is none.
    ''' </summary>
    Public Class Countdown
        Implements IDisposable

        Public Event CountdownCompleted As EventHandler
        Public Event SecondChanged As EventHandler

        Private ReadOnly _Context As SynchronizationContext = SynchronizationContext.Current
        Private ReadOnly _IntervalMilliseconds As Integer
        Private ReadOnly _Lock As New Object
        Private _Timer As Timer
        Private _EndUtc As Date
        Private _LastSeconds As Long = -1

        Public Sub New()
            Me.New(250)
        End Sub

        Public Sub New(intervalMilliseconds As Integer)
            _IntervalMilliseconds = Math.Max(1, intervalMilliseconds)
        End Sub

        Private _CountdownDuration As TimeSpan
        ''' <summary>The time to count down; setting it while running restarts the count from now.</summary>
        Public Property CountdownDuration As TimeSpan
            Get
                Return _CountdownDuration
            End Get
            Set(value As TimeSpan)
                SyncLock _Lock
                    _CountdownDuration = value
                    _EndUtc = Date.UtcNow + value
                End SyncLock
            End Set
        End Property

        Public ReadOnly Property IsRunning As Boolean
            Get
                Return _Timer IsNot Nothing
            End Get
        End Property

        ''' <summary>The time left: all of the duration before it starts, nothing once it is over.</summary>
        Public ReadOnly Property TimeRemaining As TimeSpan
            Get
                SyncLock _Lock
                    If _Timer Is Nothing Then Return If(_EndUtc <= Date.MinValue, _CountdownDuration, Max(_EndUtc - Date.UtcNow, TimeSpan.Zero))
                    Return Max(_EndUtc - Date.UtcNow, TimeSpan.Zero)
                End SyncLock
            End Get
        End Property

        Public Sub Start()
            SyncLock _Lock
                _EndUtc = Date.UtcNow + _CountdownDuration
                _LastSeconds = -1
                If _Timer Is Nothing Then _Timer = New Timer(AddressOf OnTick, Nothing, 0, _IntervalMilliseconds)
            End SyncLock
        End Sub

        Public Sub [Stop]()
            SyncLock _Lock
                _Timer?.Dispose()
                _Timer = Nothing
            End SyncLock
        End Sub

        Private Sub OnTick(state As Object)
            Dim remaining As TimeSpan
            Dim completed As Boolean
            Dim secondChanged As Boolean
            SyncLock _Lock
                If _Timer Is Nothing Then Return
                remaining = Max(_EndUtc - Date.UtcNow, TimeSpan.Zero)
                Dim seconds = CLng(Math.Ceiling(remaining.TotalSeconds))
                secondChanged = seconds <> _LastSeconds
                _LastSeconds = seconds
                If remaining <= TimeSpan.Zero Then
                    completed = True
                    _Timer.Dispose()
                    _Timer = Nothing
                End If
            End SyncLock
            If secondChanged Then Raise(Sub() RaiseEvent SecondChanged(Me, EventArgs.Empty))
            If completed Then Raise(Sub() RaiseEvent CountdownCompleted(Me, EventArgs.Empty))
        End Sub

        Private Sub Raise(raiseAction As Action)
            If _Context Is Nothing Then
                raiseAction()
            Else
                _Context.Post(Sub(s) raiseAction(), Nothing)
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            [Stop]()
        End Sub

    End Class

End Namespace
