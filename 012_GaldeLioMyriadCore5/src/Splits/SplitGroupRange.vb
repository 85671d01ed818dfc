Imports System.ComponentModel

Namespace Splits

    ''' <summary>
    ''' One of the ranges of twenty split groups (range 1 holds groups 1 to 20), with the title the
    ''' database stores for it.
    ''' </summary>
    Public Class SplitGroupRange
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public Property RangeNumber As Integer

        Private _RangeTitle As String = ""
        Public Property RangeTitle As String
            Get
                Return _RangeTitle
            End Get
            Set(value As String)
                If _RangeTitle <> value Then
                    _RangeTitle = value
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(RangeTitle)))
                End If
            End Set
        End Property

    End Class

End Namespace
