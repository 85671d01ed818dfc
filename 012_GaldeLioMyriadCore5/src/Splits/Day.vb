' MyriadCore5.Splits holds the one SplitBreak and SplitGroup that the database, the playout
' engine and its remote clients share.
Namespace Splits

Public Class SplitBreak
    Sub New()
        ' Minus one second marks each length as unset.
        ShortestLength = TimeSpan.FromSeconds(-1)
        LongestLength = TimeSpan.FromSeconds(-1)
        PriorityLength = TimeSpan.FromSeconds(-1)
    End Sub
    ''' <summary>A break at the given time whose lengths are still unset.</summary>
    Sub New(breakDateTimeUtc As DateTime)
        Me.New()
        Me.BreakDateTimeUtc = breakDateTimeUtc
    End Sub
    ''' <summary>A break of one known length: its shortest and longest lengths are both that length.</summary>
    Sub New(breakDateTimeUtc As DateTime, length As TimeSpan)
        Me.New(breakDateTimeUtc)
        ShortestLength = length
        LongestLength = length
    End Sub
    Property BreakDateTimeUtc As DateTime
    Property ShortestLength As TimeSpan
    Property LongestLength As TimeSpan
    Property PriorityLength As TimeSpan
    Public ReadOnly Property EffectiveLength As TimeSpan
        Get
            ' A zero priority length counts as set and wins; only negative values fall through to
            ' the longest length, which may itself still be minus one second.
            If PriorityLength >= TimeSpan.Zero Then Return (PriorityLength)
            Return (LongestLength)
        End Get
    End Property
End Class
Public Class SplitGroup
    Property GroupId As Integer
    Property GroupTitle As String = ""
    ''' <summary>
    ''' Same unset marker as SplitBreak.
    ''' </summary>
    Property PriorityLength As TimeSpan = TimeSpan.FromSeconds(-1)
    Property ShortestLength As TimeSpan = TimeSpan.FromSeconds(-1)
    Property LongestLength As TimeSpan = TimeSpan.FromSeconds(-1)
    ''' <summary>The media item that plays for the group, or 0; IsSweeper when it is a sweeper.</summary>
    Property MediaId As Integer
    Property IsSweeper As Boolean
    Public ReadOnly Property EffectiveLength As TimeSpan
        Get
            If PriorityLength >= TimeSpan.Zero Then Return (PriorityLength)
            Return (LongestLength)
        End Get
    End Property
    Public Sub New()
    End Sub
    Public Sub New(id As Integer)
        GroupId = id
    End Sub
End Class

End Namespace
