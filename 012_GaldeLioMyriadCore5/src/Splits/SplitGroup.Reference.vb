Namespace Splits

''' <summary>
''' The name the playout's log view (007) gives a split group's id: the reference its log items
''' (split group items, Information(1)) hold.
''' </summary>
Partial Public Class SplitGroup

    Public ReadOnly Property Reference As Integer
        Get
            Return GroupId
        End Get
    End Property

End Class

End Namespace
