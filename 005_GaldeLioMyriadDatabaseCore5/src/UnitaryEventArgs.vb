''' <summary>
''' Carries a single read-only value of any type as the payload of an event.
''' </summary>
Public Class UnitaryEventArgs(Of T)
    Inherits EventArgs

    Private _Item As T
    Public Sub New(argsItem as T)
        MyBase.New()
        _Item = argsItem
    End Sub

    Public ReadOnly Property Item As T
        Get
            Return _Item
        End Get
    End Property
End Class
