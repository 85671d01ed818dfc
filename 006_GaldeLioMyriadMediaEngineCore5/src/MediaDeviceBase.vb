Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports GaldeLio.Common5

''' <summary>
''' Base for a playback device. Concrete devices supply MediaId and GetStatus, and the reference
''' properties here raise PropertyChanged only when a value actually changes.
''' </summary>
Public MustInherit Class MediaDeviceBase
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public MustOverride ReadOnly Property MediaId As Integer

    ''' <summary>
    ''' Lookups filter these with "&lt;=", so the numeric value, not the declaration order, sets
    ''' the ranking. Locked at 255 sorts above Paused and below WaitingForLevel.
    ''' </summary>
    Public Enum StatusBaseEnum
        Closed = 0
        Closing = 1
        Open = 16
        [Cued] = 32
        [Paused] = 48
        WaitingForLevel = 256
        [Running] = 4096
        [Locked] = 255
    End Enum
    Public MustOverride Function GetStatus() As StatusBaseEnum

    Protected _MetricsWatcher As Common5.Metrics.ObjectWatcher = New Common5.Metrics.ObjectWatcher(Me)

    Protected _Reference As Integer = 0
    <DataMember()>
    Public Property Reference As Integer
        Get
            Return _Reference
        End Get
        'NOTE: Use only if more than one protocol (SignalR vs Configuration) will be setting Reference
        Protected Friend Set(value As Integer)
            If Not _Reference.Equals(value) Then
                _Reference = value
                NotifyPropertyChanged("Reference")
            End If
        End Set
    End Property

    Private _DeviceContentType As MediaItem.ContentTypesEnum
    <DataMember()>
    Public Property DeviceContentType As MediaItem.ContentTypesEnum
        Get
            Return _DeviceContentType
        End Get
        Protected Friend Set(value As MediaItem.ContentTypesEnum)
            If Not _DeviceContentType.Equals(value) Then
                _DeviceContentType = value
                NotifyPropertyChanged("DeviceContentType")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Zero in either argument matches anything, so IsSameMediaId(0, 0) is True for every
    ''' device. Non-zero arguments must equal MediaId and LogReference respectively.
    ''' </summary>
    Public Function IsSameMediaId(ByVal testMediaId As Integer, ByVal testLogReference As Integer) As Boolean
        Dim CurrentMediaId = MediaId
        If testMediaId = 0 Or CurrentMediaId = testMediaId Then
            If testLogReference.Equals(0) OrElse _LogReference.Equals(testLogReference) Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Each setter raises its own PropertyChanged only when its value differs, so a view sees
    ''' between none and four notifications, in this order.
    ''' </summary>
    Protected Sub SetReferences(ByVal newplayMediaSource As MediaEngCoreShared.PlayMediaSourceEnum, ByVal newLogReference As Integer, ByVal newExtSchedulerReference As String, ByVal newPositionIndex As Integer)
        PlayMediaSource = newplayMediaSource
        LogReference = newLogReference
        ExtSchedulerReference = newExtSchedulerReference
        PositionIndex = newPositionIndex
    End Sub

    Protected _PlayMediaSource As MediaEngCoreShared.PlayMediaSourceEnum
    Public Property PlayMediaSource As MediaEngCoreShared.PlayMediaSourceEnum
        Get
            Return _PlayMediaSource
        End Get
        Set(value As MediaEngCoreShared.PlayMediaSourceEnum)
            If Not _PlayMediaSource.Equals(value) Then
                _PlayMediaSource = value
                NotifyPropertyChanged("PlayMediaSource")
            End If
        End Set
    End Property

    'NOTE: This Reference is often used externally to reference a MediaItemLogging record, or playlistItem (to know if it is cued to be played and also which of multiple instances of the same item in a playlist push or logging item specifically), or a ParentLogReference for SportEvents, etc.
    Protected _LogReference As Integer
    <DataMember()>
    Public Property LogReference As Integer
        Get
            Return _LogReference
        End Get
        Set(value As Integer)
            If Not _LogReference.Equals(value) Then
                _LogReference = value
                NotifyPropertyChanged("LogReference")
            End If
        End Set
    End Property

    'NOTE: This Reference is often used externally to reference an ExternalScheduler's PlaylistingLog.ExternalID, VehicleTrafficCode, etc.
    Protected _ExtSchedulerReference As String
    <DataMember()>
    Public Property ExtSchedulerReference As String
        Get
            Return _ExtSchedulerReference
        End Get
        Set(value As String)
            ' While the stored value is Nothing the setter always assigns and notifies, even
            ' when value is also Nothing. Otherwise the compare is ordinal and case-sensitive.
            If _ExtSchedulerReference Is Nothing OrElse Not _ExtSchedulerReference.Equals(value) Then
                _ExtSchedulerReference = value
                NotifyPropertyChanged("ExtSchedulerReference")
            End If
        End Set
    End Property

    'NOTE: Used by ExternalScheduler or UI for positioning on the playlist that the MediaDeviceID's entry is located in
    Protected _PositionIndex As Integer
    <DataMember()>
    Public Property PositionIndex As Integer
        Get
            Return _PositionIndex
        End Get
        Set(value As Integer)
            If Not _PositionIndex.Equals(value) Then
                _PositionIndex = value
                NotifyPropertyChanged("PositionIndex")
            End If
        End Set
    End Property

End Class
