Option Strict On
Option Explicit On
Option Infer On

Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports Microsoft.VisualBasic
Imports System

Namespace MyriadPlayoutSecurity
''' <summary>
''' Bindable row describing access for one station and day: database, station, day number and the
''' allowed hour ranges, with display text derived from the day and hours.
''' </summary>
Public Class AllowedStationDisplayInfo
    Implements INotifyPropertyChanged

#Region "Property changed notification code"
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
#End Region

    Public Property DatabaseName() As String
        Get
            Return _DatabaseName
        End Get
        Set(ByVal value As String)
            ' String.Equals is case-sensitive; while the field is Nothing any assignment counts as
            ' a change and notifies.
            If _DatabaseName Is Nothing OrElse Not _DatabaseName.Equals(value) Then
                _DatabaseName = value
                NotifyPropertyChanged("DatabaseName")
            End If
        End Set
    End Property
    Private _DatabaseName As String
    Public Property StationId() As Integer
        Get
            Return _StationId
        End Get
        Set(ByVal value As Integer)
            If Not _StationId.Equals(value) Then
                _StationId = value
                NotifyPropertyChanged("StationId")
            End If
        End Set
    End Property
    Private _StationId As Integer
    Public Property StationName() As String
        Get
            Return _StationName
        End Get
        Set(ByVal value As String)
            If _StationName Is Nothing OrElse Not _StationName.Equals(value) Then
                _StationName = value
                NotifyPropertyChanged("StationName")
            End If
        End Set
    End Property
    Private _StationName As String
    Public Property DayNumber() As Integer
        Get
            Return _DayNumber
        End Get
        Set(ByVal value As Integer)
            If Not _DayNumber.Equals(value) Then
                _DayNumber = value
                NotifyPropertyChanged("DayNumber")
                ' DayName is derived from DayNumber, so its binding is refreshed here too.
                NotifyPropertyChanged("DayName")
            End If
        End Set
    End Property
    Private _DayNumber As Integer
    Public ReadOnly Property DayName() As String
        Get
            ' Zero or negative days read as "View only"; otherwise the number goes through ToRange
            ' with bounds 1 and 7, and WeekdayName counts from Monday, so 1 gives Monday and 7
            ' Sunday, named in the current culture.
            If Me.DayNumber <= 0 Then
                Return "View only"
            Else
                Return WeekdayName(ToRange(Me.DayNumber, 1, 7), False, FirstDayOfWeek.Monday)

            End If
        End Get
    End Property
    Public Property AllowedDayHours() As ObservableCollection(Of AllowedStationHoursInfo)
        Get
            ' Created lazily, so the getter never returns Nothing even after the setter stored
            ' Nothing.
            If _AllowedDayHours Is Nothing Then
                _AllowedDayHours = New ObservableCollection(Of AllowedStationHoursInfo)()
            End If
            Return _AllowedDayHours
        End Get
        Set(ByVal value As ObservableCollection(Of AllowedStationHoursInfo))
            ' Collections compare by reference here, so assigning a different instance with the
            ' same items still replaces and notifies.
            If _AllowedDayHours Is Nothing OrElse Not _AllowedDayHours.Equals(value) Then
                _AllowedDayHours = value
                NotifyPropertyChanged("AllowedDayHours")
            End If
        End Set
    End Property
    Private _AllowedDayHours As New ObservableCollection(Of AllowedStationHoursInfo)
    Public ReadOnly Property AllowedHoursSummary() As String
        Get
            ' No hours also read as "View only"; otherwise each range's Summary is joined with
            ' single spaces, e.g. 8 to 12 and 14 to 17 give "08:00-12:59 14:00-17:59".
            If Me.AllowedDayHours Is Nothing Or Me.AllowedDayHours.Count = 0 Then
                Return "View only"
            Else
                Dim returnStr As String = ""
                For Each hourInfo As AllowedStationHoursInfo In Me.AllowedDayHours
                    returnStr = returnStr & hourInfo.Summary & " "
                Next
                Return returnStr.Trim
            End If
        End Get
    End Property

End Class
End Namespace
