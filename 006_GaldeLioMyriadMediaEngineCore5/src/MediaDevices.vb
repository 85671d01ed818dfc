' Tracks media devices in an observable dictionary keyed by device index. It finds devices that
' are free for a content type, or that hold a given media id or log reference. Every lookup
' compares the numeric value of GetStatus with a status limit, so the numeric order of
' StatusBaseEnum decides which devices qualify. The shorter overloads fill in defaults and all
' lead to the five-argument GetAvailableDeviceIndex.
Imports System.ComponentModel
Imports GaldeLio.Common5

''' <summary>
''' Holds devices keyed by index. The availability search looks up every key from its start
''' index to its last index within keys 1 to the highest key, skipping missing keys.
''' </summary>
Public Class MediaDevices
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private _Devices As New ObservableDictionary(Of Integer, MediaDeviceBase)
    Public Property Devices() As ObservableDictionary(Of Integer, MediaDeviceBase)
        Get
            ' The setter accepts Nothing, so the getter rebuilds an empty dictionary; the add,
            ' remove and search methods go through Devices before they use _Devices.
            If _Devices Is Nothing Then
                _Devices = New ObservableDictionary(Of Integer, MediaDeviceBase)
            End If
            Return _Devices
        End Get
        Set(ByVal value As ObservableDictionary(Of Integer, MediaDeviceBase))
            If _Devices Is Nothing OrElse Not _Devices.Equals(value) Then
                _Devices = value
                NotifyPropertyChanged("Devices")
            End If
        End Set
    End Property
    Public ReadOnly Property NumberDevices As Integer
        Get
            ' Reads the field directly, so it reports 0 without creating a dictionary.
            If IsNothing(_Devices) Then
                Return 0
            Else
                Return _Devices.Count
            End If
        End Get
    End Property

    Public Function AddDevice(ByVal deviceIndex As Integer, device As MediaDeviceBase) As Boolean
        ' An existing key is left unchanged and False is returned, so this method never replaces a
        ' device.
        If Devices.ContainsKey(deviceIndex) Then
            Return False
        End If
        _Devices.Add(deviceIndex, device)
        Return True
    End Function
    Public Function RemoveDevice(ByVal deviceIndex As Integer) As Boolean
        If Not Devices.ContainsKey(deviceIndex) Then
            Return False
        End If
        _Devices.Remove(deviceIndex)
        Return True
    End Function

    Public Function GetAvailableDeviceCount(Optional ByVal minimumStatus As MediaDeviceBase.StatusBaseEnum = MediaDeviceBase.StatusBaseEnum.Closed) As Integer
        ' Counts devices whose status value is at or below minimumStatus. The default, Closed (0),
        ' counts only closed devices, while Cued (32) also counts Closing and Open. Locked is 255,
        ' so a limit of WaitingForLevel or Running includes locked devices.
        Return (From b In Devices.Values Where b.GetStatus <= minimumStatus Select b).Count
    End Function

    'Returns -1 if everything is running and busy.
    Public Function GetAvailableDeviceIndex(ByVal mediaContentType As MediaItem.ContentTypesEnum) As Integer
        ' DefaultIfEmpty.Max yields the highest key, or 0 when there are no devices.
        Return GetAvailableDeviceIndex(mediaContentType, MediaDeviceBase.StatusBaseEnum.Closed, 1, Devices.Keys.DefaultIfEmpty.Max, False)
    End Function
    Public Function GetAvailableDeviceIndex(ByVal mediaContentType As MediaItem.ContentTypesEnum, ByVal minimumStatus As MediaDeviceBase.StatusBaseEnum) As Integer
        Return GetAvailableDeviceIndex(mediaContentType, minimumStatus, 1, Devices.Keys.DefaultIfEmpty.Max, False)
    End Function
    Public Function GetAvailableDeviceIndex(ByVal mediaContentType As MediaItem.ContentTypesEnum, ByVal minimumStatus As MediaDeviceBase.StatusBaseEnum, ByVal startIndex As Integer, ByVal lastIndex As Integer) As Integer
        Return GetAvailableDeviceIndex(mediaContentType, minimumStatus, startIndex, lastIndex, False)
    End Function
    Public Function GetAvailableDeviceIndex(ByVal mediaContentType As MediaItem.ContentTypesEnum, ByVal minimumStatus As MediaDeviceBase.StatusBaseEnum, ByVal startIndex As Integer, ByVal lastIndex As Integer, ByVal skipDevicesWithLogReference As Boolean) As Integer
        ' An empty collection returns -1 before any range is worked out.
        If Devices.Count <= 0 Then
            Return -1
        End If

        Dim maxKey As Integer = _Devices.Keys.DefaultIfEmpty.Max
        ' Both ends pass through ModGeneral.ToRange with bounds 1 and maxKey, but the step
        ' direction uses the raw arguments; for example, startIndex 5 and lastIndex 2 walk keys 5,
        ' 4, 3, 2, and the first match wins.
        For d As Integer = ModGeneral.ToRange(startIndex, 1, maxKey) To ModGeneral.ToRange(lastIndex, 1, maxKey) Step IIf(startIndex > lastIndex, -1, 1)
            If Not _Devices.ContainsKey(d) Then Continue For
            Dim TestDevice As MediaDeviceBase = _Devices.Item(d)
            ' A device matches when its content type equals the request and its status value is at
            ' or below minimumStatus. When skipDevicesWithLogReference is set, its LogReference
            ' must also be 0 or less.
            If TestDevice.DeviceContentType = mediaContentType And TestDevice.GetStatus <= minimumStatus _
                  AndAlso Not (skipDevicesWithLogReference And TestDevice.LogReference > 0) Then
                Return d
            End If
        Next
        Return -1
    End Function

    'Returns nothing if everything is running and busy.
    Public Function GetAvailableDevice(ByVal mediaContentType As MediaItem.ContentTypesEnum) As MediaDeviceBase
        Return GetAvailableDevice(mediaContentType, MediaDeviceBase.StatusBaseEnum.Closed, 1, Devices.Keys.DefaultIfEmpty.Max)
    End Function
    Public Function GetAvailableDevice(ByVal mediaContentType As MediaItem.ContentTypesEnum, ByVal minimumStatus As MediaDeviceBase.StatusBaseEnum, ByVal startIndex As Integer, ByVal lastIndex As Integer) As MediaDeviceBase
        Return GetAvailableDevice(mediaContentType, minimumStatus, startIndex, lastIndex, False)
    End Function
    Public Function GetAvailableDevice(ByVal mediaContentType As MediaItem.ContentTypesEnum, ByVal minimumStatus As MediaDeviceBase.StatusBaseEnum, ByVal startIndex As Integer, ByVal lastIndex As Integer, ByVal skipDevicesWithLogReference As Boolean) As MediaDeviceBase
        Dim iDevice As Integer = GetAvailableDeviceIndex(mediaContentType, minimumStatus, startIndex, lastIndex, skipDevicesWithLogReference)
        ' Any result below 1, including -1 for no match, yields Nothing.
        If iDevice > 0 Then
            Return _Devices.Item(iDevice)
        Else
            Return Nothing
        End If
    End Function

    'Returns 0 if nothing found.
    Public Function GetDeviceIndexByMediaId(ByVal mediaId As Integer, Optional ByVal logReference As Integer = 0, Optional ByVal maximumStatus As MediaDeviceBase.StatusBaseEnum = MediaDeviceBase.StatusBaseEnum.Running) As Short
        ' With both arguments 0 there is nothing to match, so 0 returns at once; otherwise a 0
        ' media id or a 0 log reference acts as a wildcard.
        If mediaId = 0 And logReference.Equals(0) Then
            Return 0
        End If

        ' Returns the key of the first device in the dictionary's enumeration order that passes
        ' every filter, or 0 through FirstOrDefault when none does. The default limit Running
        ' (4096) is the highest listed status, so it admits every listed state.
        Return (From c As KeyValuePair(Of Integer, MediaDeviceBase) In Devices Where (mediaId = 0 OrElse mediaId = c.Value.MediaId) AndAlso (logReference.Equals(0) Or c.Value.LogReference.Equals(logReference)) AndAlso c.Value.GetStatus <= maximumStatus Select c.Key).FirstOrDefault
    End Function
    Public Function GetDeviceByMediaId(ByVal mediaId As Integer, Optional ByVal logReference As Integer = 0, Optional ByVal maximumStatus As MediaDeviceBase.StatusBaseEnum = MediaDeviceBase.StatusBaseEnum.Running) As MediaDeviceBase
        If mediaId = 0 And logReference.Equals(0) Then
            Return Nothing
        End If

        ' Same filter as GetDeviceIndexByMediaId, but returns the device itself, or Nothing when
        ' no device matches.
        Return (From c In Devices.Values Where (mediaId = 0 OrElse mediaId = c.MediaId) AndAlso (logReference.Equals(0) Or c.LogReference.Equals(logReference)) AndAlso c.GetStatus <= maximumStatus Select c).FirstOrDefault
    End Function

End Class
