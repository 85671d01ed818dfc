' Holds the station and requested date range for an advert scheduling run, and raises
' PropertyChanged when a notifying setter changes a value. Setting RequestedStartTimeUtc or
' RequestedEndTimeUtc also recomputes the privately set first and last hours. These are widened to
' local midnight at the start and to one second before the next local midnight at the end, then
' converted back to UTC. The Local properties are derived from those UTC values and left out of
' JSON. AdvertsLockedBeforeDateTimeUtc has no change notification.
Imports System.ComponentModel
Namespace Adverts
Public Class AdvertScheduleParams
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Each notifying setter passes its own property name here, so listeners can tell which value
    ''' changed.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private _StationId As Integer
    Public Property StationId As Integer
        Get
            Return _StationId
        End Get
        Set(value As Integer)
            ' The equality check stops PropertyChanged from firing when the assigned value is
            ' unchanged.
            If Not _StationId.Equals(value) Then
                _StationId = value
                Me.NotifyPropertyChanged("StationId")
            End If
        End Set
    End Property
    Private _RequestedStartTimeUtc As DateTime
    Public Property RequestedStartTimeUtc As DateTime
        Get
            Return _RequestedStartTimeUtc
        End Get
        Set(value As DateTime)
            If Not _RequestedStartTimeUtc.Equals(value) Then
                _RequestedStartTimeUtc = value
                ' With local time one hour ahead of UTC, a start of 23:30 UTC is 00:30 local on
                ' the next day. The first hour becomes that local midnight, which is 23:00 UTC on
                ' the requested day.
                FirstHourToScheduleUtc = value.ToLocalTime.Date.ToUniversalTime
                Me.NotifyPropertyChanged("RequestedStartTimeUtc")
            End If
        End Set
    End Property
    Private _FirstHourToScheduleUtc As DateTime
    Public Property FirstHourToScheduleUtc As DateTime
        Get
            Return _FirstHourToScheduleUtc
        End Get
        Private Set(value As DateTime)
            If Not _FirstHourToScheduleUtc.Equals(value) Then
                _FirstHourToScheduleUtc = value
                ' FirstHourToScheduleLocal is derived from this value, so its listeners are
                ' notified here too.
                Me.NotifyPropertyChanged("FirstHourToScheduleUtc")
                Me.NotifyPropertyChanged("FirstHourToScheduleLocal")
            End If
        End Set
    End Property
    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property FirstHourToScheduleLocal As DateTime
        Get
            Return FirstHourToScheduleUtc.ToLocalTime
        End Get
    End Property

    Private _RequestedEndTimeUtc As DateTime
    Public Property RequestedEndTimeUtc As DateTime
        Get
            Return _RequestedEndTimeUtc
        End Get
        Set(value As DateTime)
            If Not _RequestedEndTimeUtc.Equals(value) Then
                _RequestedEndTimeUtc = value
                ' With local time one hour ahead of UTC, an end of 10:00 UTC is 11:00 local. The
                ' last hour becomes 23:59:59 local that day, which is 22:59:59 UTC.
                LastHourToScheduleUtc = value.ToLocalTime.Date.AddDays(1).AddSeconds(-1).ToUniversalTime
                Me.NotifyPropertyChanged("RequestedEndTimeUtc")
            End If
        End Set
    End Property
    Private _LastHourToScheduleUtc As DateTime
    Public Property LastHourToScheduleUtc As DateTime
        Get
            Return _LastHourToScheduleUtc
        End Get
        Private Set(value As DateTime)
            If Not _LastHourToScheduleUtc.Equals(value) Then
                _LastHourToScheduleUtc = value
                ' LastHourToScheduleLocal depends on this value, so both names are raised.
                Me.NotifyPropertyChanged("LastHourToScheduleUtc")
                Me.NotifyPropertyChanged("LastHourToScheduleLocal")
            End If
        End Set
    End Property
    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property LastHourToScheduleLocal As DateTime
        Get
            Return LastHourToScheduleUtc.ToLocalTime
        End Get
    End Property
    Public Property AdvertsLockedBeforeDateTimeUtc As DateTime
    ''' <summary>
    ''' Log creation and merging default to on unless a caller turns them off.
    ''' </summary>
    Private _CreateLogFiles As Boolean = True
    Public Property CreateLogFiles As Boolean
        Get
            Return _CreateLogFiles
        End Get
        Set(value As Boolean)
            If Not _CreateLogFiles.Equals(value) Then
                _CreateLogFiles = value
                Me.NotifyPropertyChanged("CreateLogFiles")
            End If
        End Set
    End Property
    Private _MergeIntoScheduleLog As Boolean = True
    Public Property MergeIntoScheduleLog As Boolean
        Get
            Return _MergeIntoScheduleLog
        End Get
        Set(value As Boolean)
            If Not _MergeIntoScheduleLog.Equals(value) Then
                _MergeIntoScheduleLog = value
                Me.NotifyPropertyChanged("MergeIntoScheduleLog")
            End If
        End Set
    End Property
    Sub New()
        MyBase.New
        ' This defaults to the last second of the current UTC hour: at 14:20 UTC it gives Date
        ' plus 14 hours plus 3599 seconds, which is 14:59:59 UTC.
        Me.AdvertsLockedBeforeDateTimeUtc = DateTime.UtcNow.Date.AddHours(DateTime.UtcNow.Hour).AddSeconds(3599)
    End Sub
    Sub New(startDateUtc As DateTime, endDateUtc As DateTime, stationId As Integer)
        MyBase.New
        Me.AdvertsLockedBeforeDateTimeUtc = DateTime.UtcNow.Date.AddHours(DateTime.UtcNow.Hour).AddSeconds(3599)
        ' Assigning through the setters fills in the derived first and last hours. A value equal
        ' to the default DateTime leaves the derived hour at its default, because the setter
        ' ignores unchanged values.
        Me.RequestedStartTimeUtc = startDateUtc
        Me.RequestedEndTimeUtc = endDateUtc
        Me.StationId = stationId
    End Sub
End Class
End Namespace
