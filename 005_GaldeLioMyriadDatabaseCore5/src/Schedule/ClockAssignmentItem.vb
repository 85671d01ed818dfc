Imports System.ComponentModel

Namespace Schedule

    ''' <summary>
    ''' The clock assigned to one hour of a clock assignment set (table ClockAssignmentSetItems).
    ''' The hour is stored in the base week, see Storage.ConvertHourDateTimeToDefaultBaseHourDateTime;
    ''' a ClockReference of 0 leaves the hour unassigned.
    ''' </summary>
    Public Class ClockAssignmentItem
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        Public Sub New()
        End Sub

        Public Sub New(setReference As Integer, hourDateTimeUtc As Date, clockInfo As ClockInfo)
            Me.SetReference = setReference
            Me.HourDateTimeUtc = hourDateTimeUtc
            Me.ClockInfo = clockInfo
        End Sub

        Public Property SetReference As Integer
        Public Property HourDateTimeUtc As Date

        Private _ClockReference As Integer
        Public Property ClockReference As Integer
            Get
                Return _ClockReference
            End Get
            Set(value As Integer)
                If Not _ClockReference.Equals(value) Then
                    _ClockReference = value
                    NotifyPropertyChanged("ClockReference")
                End If
            End Set
        End Property

        Private _ClockInfo As ClockInfo
        ''' <summary>Assigning a clock also assigns its reference.</summary>
        Public Property ClockInfo As ClockInfo
            Get
                Return _ClockInfo
            End Get
            Set(value As ClockInfo)
                _ClockInfo = value
                If value IsNot Nothing Then ClockReference = value.ClockReference
                NotifyPropertyChanged("ClockInfo")
            End Set
        End Property

    End Class

End Namespace
