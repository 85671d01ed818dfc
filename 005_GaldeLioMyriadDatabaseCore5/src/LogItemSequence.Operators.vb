''' <summary>
''' Comparisons and time of a sequence as the playout's log view (007) writes them: equal sequences
''' (Equals), order by IsBefore/IsAfter, the hour's time and the position in it.
''' </summary>
Partial Public Structure LogItemSequence

    Public Shared Operator =(left As LogItemSequence, right As LogItemSequence) As Boolean
        Return left.Equals(right)
    End Operator

    Public Shared Operator <>(left As LogItemSequence, right As LogItemSequence) As Boolean
        Return Not left.Equals(right)
    End Operator

    Public Shared Operator <(left As LogItemSequence, right As LogItemSequence) As Boolean
        Return left.IsBefore(right)
    End Operator

    Public Shared Operator >(left As LogItemSequence, right As LogItemSequence) As Boolean
        Return left.IsAfter(right)
    End Operator

    ''' <summary>The start of the sequence's hour (UTC)</summary>
    Public ReadOnly Property DateTimeUtc As Date
        Get
            Return GetUtcDateTimeFromSequenceBase(SequenceBase)
        End Get
    End Property

    ''' <summary>The position in the hour: 0 is the hour start</summary>
    Public ReadOnly Property QueueId As Integer
        Get
            Return SequenceIndex
        End Get
    End Property

End Structure
