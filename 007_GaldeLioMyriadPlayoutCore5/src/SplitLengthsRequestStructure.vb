''' <summary>
''' Tracks a request to the split manager for the lengths of the split breaks and groups in the
''' log. The counts are changed with Interlocked, as the answers arrive on other threads.
''' </summary>
Public Structure SplitLengthsRequestStructure
    Public Enum LengthsNeededEnum
        NotNeeded = 0
        Needed = 1
        UrgentlyNeeded = 2
    End Enum

    Public LengthsNeeded As LengthsNeededEnum
    Public NumberBreaksRequested As Integer
    Public NumberBreaksReceived As Integer
    Public NumberGroupsRequested As Integer
    Public NumberGroupsReceived As Integer

    ''' <summary>
    ''' Every break and group asked for has been answered.
    ''' </summary>
    Public ReadOnly Property RecievedMinimum As Boolean
        Get
            Return NumberBreaksReceived >= NumberBreaksRequested AndAlso NumberGroupsReceived >= NumberGroupsRequested
        End Get
    End Property

    ''' <summary>
    ''' Starts a new request: nothing asked for or received yet.
    ''' </summary>
    Public Sub Reset()
        NumberBreaksRequested = 0
        NumberBreaksReceived = 0
        NumberGroupsRequested = 0
        NumberGroupsReceived = 0
    End Sub
End Structure
