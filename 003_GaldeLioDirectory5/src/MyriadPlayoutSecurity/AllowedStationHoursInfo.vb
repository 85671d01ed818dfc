Option Strict On
Option Explicit On
Option Infer On

Imports System.ComponentModel
Imports Newtonsoft.Json

Namespace MyriadPlayoutSecurity
''' <summary>
''' One allowed hour range, bindable and JSON-serializable; hours are stored unsigned and both ends
''' cover whole hours.
''' </summary>
Public Class AllowedStationHoursInfo
    Implements INotifyPropertyChanged

#Region "Property changed notification code"
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
#End Region

    Public Sub New()
    End Sub

    Public Sub New(ByVal startHour As Integer, ByVal endHour As Integer)
        ' CUInt throws OverflowException for a negative hour, so this constructor rejects
        ' negatives rather than wrapping them.
        Me.StartHour = CUInt(startHour)
        Me.EndHour = CUInt(endHour)
    End Sub

    ''' <summary>
    ''' Short JSON names "st" and "en" are the keys read back when SecurityMethods deserializes the
    ''' allowed-hours string.
    ''' </summary>
    <JsonProperty("st")>
    Public Property StartHour() As UInt32
        Get
            Return _StartHour
        End Get
        Set(ByVal value As UInt32)
            If Not _StartHour.Equals(value) Then
                _StartHour = value
                NotifyPropertyChanged("StartHour")
                ' Summary is built from both hours, so a change to either end refreshes it too.
                NotifyPropertyChanged("Summary")
            End If
        End Set
    End Property
    Private _StartHour As UInt32

    <JsonProperty("en")>
    Public Property EndHour() As UInt32
        Get
            Return _EndHour
        End Get
        Set(ByVal value As UInt32)
            If Not _EndHour.Equals(value) Then
                _EndHour = value
                NotifyPropertyChanged("EndHour")
                NotifyPropertyChanged("Summary")
            End If
        End Set
    End Property
    Private _EndHour As UInt32

    Public ReadOnly Property Summary() As String
        Get
            ' Each end is padded to two digits and the end hour runs to its last minute, e.g. 8
            ' and 17 give "08:00-17:59".
            Return Me.StartHour.ToString("00") & ":00-" & Me.EndHour.ToString("00") & ":59"
        End Get
    End Property

End Class
End Namespace
