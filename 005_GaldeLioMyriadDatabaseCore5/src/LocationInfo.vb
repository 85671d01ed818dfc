' Holds one networked location's identity, software kind, address details, transfer and visibility
' flags and live-room keys, raising PropertyChanged whenever a setter stores a different value so
' bound views stay in step. Each flag property is backed by a single enum field, with Boolean
' views that set or clear one bit through the enum setter, so every change goes through one
' notification path. JSON and data-contract serialization skip the Boolean views, the address list
' and the live-room keys, keeping the other stored fields. HasLiveRoom is a stored value that
' callers refresh with UpdateHasLiveRoom after changing the room id or studio key.
Imports System.ComponentModel
Imports System.Net
Imports System.Runtime.Serialization
Imports Newtonsoft.Json

Public Class LocationInfo
  Implements INotifyPropertyChanged

#Region " Property Changed Infrastructure "
  Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

  ''' <summary>
  ''' Protected Friend lets subclasses and same-assembly code raise notifications, for instance
  ''' after writing a backing field directly. Setters here call it only after storing the new value,
  ''' so handlers read the updated state.
  ''' </summary>
  Protected Friend Sub NotifyPropertyChanged(propName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
  End Sub
#End Region

  ''' <summary>
  ''' Values are explicit and non-contiguous, so persisted integers map back to the same member; a
  ''' new member needs an unused number.
  ''' </summary>
  Public Enum SoftwareTypeEnum As Integer
    <Description("Myriad Playout")> Playout = 0
    <Description("Myriad Playout Engine")> PlayoutEngine = 1
    <Description("Myriad Schedule")> Schedule = 21
    <Description("Myriad AutoPlayer")> AutoPlayer = 50
    <Description("Myriad Remote Edit Server")> RES = 111
    <Description("Myriad Media AutoImporter")> AutoImporter = 121
    <Description("Myriad OCP")> Ocp = 131
    <Description("Myriad Playout LocalSync")> LocalSync = 201
      ' The names the playout's code (007) gives these values, and the values only it uses.
      RADPPLAYOUT5 = PlayoutEngine
      NO_HARDWARE = 2
      ''' <summary>
      ''' Aliases share a number with a described member, so converting that number back to a name
      ''' may yield either spelling.
      ''' </summary>
      RADPSCHEDULER5 = Schedule
      ASSETMANAGER = 22
      RADPRECORDER5 = 60
  End Enum

  <Flags>
  Public Enum SmartTransferModeFlags
    None = 0
    Qae = 1
  End Enum

  <Flags>
  Public Enum LocationVisibilityFlags
    Normal = 0
    Hidden = 1
    ShowInRemote = 2
  End Enum

  Private _LocationId As Integer
  Public Property LocationId As Integer
    Get
      Return _LocationId
    End Get
    Set(value As Integer)
      If Not _LocationId.Equals(value) Then
        _LocationId = value
        NotifyPropertyChanged("LocationId")
      End If
    End Set
  End Property

  Private _LocationName As String = ""
  Public Property LocationName As String
    Get
      Return _LocationName
    End Get
    Set(value As String)
      ' String.Equals here is ordinal and case-sensitive, so changing only letter case raises a
      ' notification; a Nothing current value always counts as a change, even when Nothing is
      ' assigned again.
      If _LocationName Is Nothing OrElse Not _LocationName.Equals(value) Then
        _LocationName = value
        NotifyPropertyChanged("LocationName")
      End If
    End Set
  End Property

  Private _NetworkName As String
  Public Property NetworkName As String
    Get
      Return _NetworkName
    End Get
    Set(value As String)
      If _NetworkName Is Nothing OrElse Not _NetworkName.Equals(value) Then
        _NetworkName = value
        NotifyPropertyChanged("NetworkName")
      End If
    End Set
  End Property

  Private _ConnectionAddressOverride As String
  Public Property ConnectionAddressOverride As String
    Get
      Return _ConnectionAddressOverride
    End Get
    Set(value As String)
      If _ConnectionAddressOverride Is Nothing OrElse Not _ConnectionAddressOverride.Equals(value) Then
        _ConnectionAddressOverride = value
        NotifyPropertyChanged("ConnectionAddressOverride")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Picks a connection address in priority order: a non-blank override, trimmed so " host1 " gives
  ''' "host1", then the sole entry of IPAddresses, then NetworkName. With zero or two or more
  ''' addresses the list is ignored and NetworkName is returned, which may be Nothing.
  ''' </summary>
  Public Function GetSuggestedNetworkConnectionAddress() As String
    If Not String.IsNullOrWhiteSpace(ConnectionAddressOverride) Then
      Return ConnectionAddressOverride.Trim
    End If

    If IPAddresses.Count = 1 Then
      Return IPAddresses(0).ToString
    End If

    Return NetworkName
  End Function

  Private _SoftwareType As SoftwareTypeEnum
  Public Property SoftwareType As SoftwareTypeEnum
    Get
      Return _SoftwareType
    End Get
    Set(value As SoftwareTypeEnum)
      If Not _SoftwareType.Equals(value) Then
        _SoftwareType = value
        NotifyPropertyChanged("SoftwareType")
      End If
    End Set
  End Property

  Private _SmartTransferMode As SmartTransferModeFlags
  Public Property SmartTransferMode As SmartTransferModeFlags
    Get
      Return _SmartTransferMode
    End Get
    Set(value As SmartTransferModeFlags)
      If Not _SmartTransferMode.Equals(value) Then
        _SmartTransferMode = value
        NotifyPropertyChanged("SmartTransferMode")
        ' HasQaeSmartTransferMode is computed from this field, so bound views are told it may have
        ' changed too.
        NotifyPropertyChanged("HasQaeSmartTransferMode")
      End If
    End Set
  End Property

  <JsonIgnore, IgnoreDataMember>
  Public Property HasQaeSmartTransferMode As Boolean
    Get
      Return (_SmartTransferMode And SmartTransferModeFlags.Qae) <> 0
    End Get
    Set(value As Boolean)
      ' Going through the SmartTransferMode setter keeps both notifications firing. Example: None
      ' (0) set True becomes Qae (1); set False masks bit 1 off again, leaving any other bits
      ' intact.
      If value Then
        SmartTransferMode = SmartTransferMode Or SmartTransferModeFlags.Qae
      Else
        SmartTransferMode = SmartTransferMode And Not SmartTransferModeFlags.Qae
      End If
    End Set
  End Property

  Private _LegacyComputerId As Integer
  Public Property LegacyComputerId As Integer
    Get
      Return _LegacyComputerId
    End Get
    Set(value As Integer)
      If Not _LegacyComputerId.Equals(value) Then
        _LegacyComputerId = value
        NotifyPropertyChanged("LegacyComputerId")
      End If
    End Set
  End Property

  Private _LastUsedUtc As Date
  Public Property LastUsedUtc As Date
    Get
      Return _LastUsedUtc
    End Get
    Set(value As Date)
      If Not _LastUsedUtc.Equals(value) Then
        _LastUsedUtc = value
        NotifyPropertyChanged("LastUsedUtc")
      End If
    End Set
  End Property

  Private _IPAddresses As New List(Of IPAddress)
  <JsonIgnore, IgnoreDataMember>
  Public Property IPAddresses As List(Of IPAddress)
    Get
      ' A Nothing assigned through the setter is replaced here, so readers never get Nothing; the
      ' replacement is created without a notification.
      If _IPAddresses Is Nothing Then
        _IPAddresses = New List(Of IPAddress)
      End If

      Return _IPAddresses
    End Get
    Set(value As List(Of IPAddress))
      ' List.Equals compares references, so adding or removing items in the existing list raises
      ' nothing, while assigning a different list with identical contents does.
      If _IPAddresses Is Nothing OrElse Not _IPAddresses.Equals(value) Then
        _IPAddresses = value
        NotifyPropertyChanged("IPAddresses")
      End If
    End Set
  End Property

  Private _VisibilityFlags As LocationVisibilityFlags
  Public Property VisibilityFlags As LocationVisibilityFlags
    Get
      Return _VisibilityFlags
    End Get
    Set(value As LocationVisibilityFlags)
      If Not _VisibilityFlags.Equals(value) Then
        _VisibilityFlags = value
        ' IsHidden and ShowInRemote read this field, so their notifications are raised alongside
        ' it.
        NotifyPropertyChanged(NameOf(VisibilityFlags))
        NotifyPropertyChanged(NameOf(IsHidden))
        NotifyPropertyChanged(NameOf(ShowInRemote))
      End If
    End Set
  End Property

  <JsonIgnore, IgnoreDataMember>
  Public Property IsHidden As Boolean
    Get
      Return (_VisibilityFlags And LocationVisibilityFlags.Hidden) <> 0
    End Get
    Set(value As Boolean)
      If value Then
        ' Example: flags ShowInRemote (2) with IsHidden set True become 3; setting it False masks
        ' bit 1 off, returning 2.
        VisibilityFlags = VisibilityFlags Or LocationVisibilityFlags.Hidden
      Else
        VisibilityFlags = _VisibilityFlags And Not LocationVisibilityFlags.Hidden
      End If
    End Set
  End Property

  <JsonIgnore, IgnoreDataMember>
  Public Property ShowInRemote As Boolean
    Get
      Return (_VisibilityFlags And LocationVisibilityFlags.ShowInRemote) <> 0
    End Get
    Set(value As Boolean)
      If value Then
        VisibilityFlags = VisibilityFlags Or LocationVisibilityFlags.ShowInRemote
      Else
        VisibilityFlags = _VisibilityFlags And Not LocationVisibilityFlags.ShowInRemote
      End If
    End Set
  End Property

  Private _LiveRoomId As String
  <JsonIgnore, IgnoreDataMember>
  Public Property LiveRoomId As String
    Get
      Return _LiveRoomId
    End Get
    Set(value As String)
      ' Changing the id does not recompute HasLiveRoom; the extra notification only prompts
      ' bindings to re-read it, so UpdateHasLiveRoom must follow for the stored flag to reflect
      ' the new id.
      If _LiveRoomId Is Nothing OrElse Not _LiveRoomId.Equals(value) Then
        _LiveRoomId = value
        NotifyPropertyChanged("LiveRoomId")
        NotifyPropertyChanged("HasLiveRoom")
      End If
    End Set
  End Property

  Private _LiveStudioKey As String
  <JsonIgnore, IgnoreDataMember>
  Public Property LiveStudioKey As String
    Get
      Return _LiveStudioKey
    End Get
    Set(value As String)
      ' Like the room id, the key is excluded from serialization, so a deserialized instance
      ' carries HasLiveRoom without either value.
      If _LiveStudioKey Is Nothing OrElse Not _LiveStudioKey.Equals(value) Then
        _LiveStudioKey = value
        NotifyPropertyChanged("LiveStudioKey")
        NotifyPropertyChanged("HasLiveRoom")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Stored rather than computed, and serialized, so it can be True on an instance whose room id
  ''' and key are not populated.
  ''' </summary>
  Private _HasLiveRoom As Boolean
  Public Property HasLiveRoom As Boolean
    Get
      Return _HasLiveRoom
    End Get
    Set(value As Boolean)
      If Not _HasLiveRoom.Equals(value) Then
        _HasLiveRoom = value
        NotifyPropertyChanged("HasLiveRoom")
      End If
    End Set
  End Property

  Private _ApplicationVersion As String
  Public Property ApplicationVersion As String
    Get
      Return _ApplicationVersion
    End Get
    Set(value As String)
      If _ApplicationVersion Is Nothing OrElse Not _ApplicationVersion.Equals(value) Then
        _ApplicationVersion = value
        NotifyPropertyChanged("ApplicationVersion")
      End If
    End Set
  End Property

  Public Sub UpdateHasLiveRoom()
    ' True only when both values are non-blank: id "A" with key "  " gives False. Assignment goes
    ' through the property, so a notification is raised only when the result differs.
    HasLiveRoom = Not String.IsNullOrWhiteSpace(_LiveRoomId) And Not String.IsNullOrWhiteSpace(_LiveStudioKey)
  End Sub

End Class
