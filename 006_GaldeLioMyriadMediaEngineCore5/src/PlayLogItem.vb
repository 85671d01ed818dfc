Imports System.ComponentModel

''' <summary>A log of what has played</summary>
Public Class PlayLogItem : Implements INotifyPropertyChanged

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
  Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)

    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))

  End Sub

#Region " AirMode Enums "
  ''' <summary>The On Air Modes available</summary>
  <Flags>
  Public Enum OnAirModeFlags As Integer
    ''' <summary>Not OnAir</summary>
    None = 0
    ''' <summary>Play in Onair Mode</summary>
    OnAir = 1
    ''' <summary>Play in Advanced Onair Mode</summary>
    AdvancedOnAir = 9
    ''' <summary>Play in Advance Onair Mode with a second player</summary>
    AdvancedOnAirSplit = 25
  End Enum
#End Region

#Region " Data Elements "
  ''' <summary>Unique identifier for this log item</summary>
  Private _Reference As Integer

  ''' <summary>Unique identifier for this station</summary>
  Private _StationId As Integer

  ''' <summary>When this media item STARTED playing</summary>
  Private _StartDateTimeUtc As DateTime

  ''' <summary>The length of time that this Media Item is</summary>
  Private _MediaLength As TimeSpan

  ''' <summary>The length of time that this Media Item has played for</summary>
  Private _PlayedDuration As TimeSpan

  ''' <summary>[Media Id] The Unique identifier for this Audio Item</summary>
  Private _MediaId As Integer

  ''' <summary>The media item associated with this Play log</summary>
  Private _MediaItem As MediaItem

  ''' <summary>[TitleId] Unique Identifier for the title of the Item</summary>
  Private _ItemTitleId As Integer

  ''' <summary>The primary artist Id.</summary>
  Private _FirstArtistId As Integer

  ''' <summary>[TitleOverride] An alternative Title for identifying the Item.</summary>
  Private _TitleOverride As String

  ''' <summary>The type of media item this is</summary>
  Private _ItemType As MediaItemTypes

  ''' <summary>What is this media item?</summary>
  Private _ContentType As MediaItem.ContentTypesEnum

  ''' <summary>The Location Id classification for this play entry</summary>
  Private _PlayedLocationId As Integer

  ''' <summary>The name of the location</summary>
  Private _LocationName As String

  ''' <summary>The login name for the myriad user that started this item in the playlog</summary>
  Private _MyriadLoginName As String

  ''' <summary>The onair mode this was played in</summary>
  Private _OnAirMode As OnAirModeFlags

  ''' <summary>Was this playing in List or Session mode?</summary>
  Private _ListMode As Boolean

  ''' <summary>What was the play mode when this was played?</summary>
  Private _PlayMode As MediaPlayerState.PlayModeEnum

  ''' <summary>What was the segment type?</summary>
  Private _SegmentType As MediaPlayerState.SegmentTypeEnum

  ''' <summary>Was this item played in preview mode</summary>
  Private _PreviewMode As Boolean

  ''' <summary>What player number was this played on.  Used for tracking cross fades and multi player usage.</summary>
  Private _PlayerNumber As Integer

  ''' <summary>What position in the queue sequence was this played from</summary>
  Private _PositionIndex As Integer

  ''' <summary>If is Not Zero then this item was played from the log of the indexed value, otherwise we are looking at a play of the log itself.</summary>
  Private _LogReference As Integer

  ''' <summary>An external scheduler reference for what was playing when this log entry started, if present</summary>
  Private _ExtSchedulerReference As String = ""

  ''' <summary>The Hardware State from the Control Processor as a JSON object when the play log item was selected.</summary>
  Private _HardwareState As String = ""

#End Region

#Region " Constructors "

  ''' <summary>Default Constructor for an Empty Log Item</summary>
  Public Sub New()
    ' Every new item starts with this machine's name as its location. The Friend setter means
    ' only this assembly can change it.
    Me.LocationName = Environment.MachineName
  End Sub

  ''' <summary>Create a New Log Entry with the passed Media Item.  Does not finalize it to the Log.</summary>
  ''' <param name="mediaItem">The Media Item to be added to the Log</param>
  Public Sub New(mediaItem As MediaItem)
    ' Runs the default constructor first, so the location name is set before the media item
    ' fields are copied.
    Me.New()
    Me.MediaItem = mediaItem
  End Sub

  ''' <summary>Text useful for debugging</summary>
  Public Overrides Function ToString() As String
    If _MediaItem IsNot Nothing Then
      Return String.Format(" Then '{0}' started at {1}",
                           _MediaItem.ItemTitle,
                           _StartDateTimeUtc.ToLocalTime().ToString())
    Else
      ' Without a media item this returns the type name.
      Return MyBase.ToString()
    End If
  End Function

#End Region

#Region " Properties "
  ''' <summary>Unique identifier for this log item</summary>
  Public Property Reference As Integer
    Get
      Return _Reference
    End Get
    Set(value As Integer)
      ' Each setter in this class raises PropertyChanged only when the value actually changes.
      If Not _Reference.Equals(value) Then
        _Reference = value
        Me.NotifyPropertyChanged("Reference")
      End If
    End Set
  End Property

  ''' <summary>Unique identifier for the station.</summary>
  Public Property StationId As Integer
    Get
      Return _StationId
    End Get
    Set(value As Integer)
      If Not _StationId.Equals(value) Then
        _StationId = value
        Me.NotifyPropertyChanged("StationId")
      End If
    End Set
  End Property

  ''' <summary>What time this media item START playing</summary>
  Public Property StartDateTimeUtc As DateTime
    Get
      Return _StartDateTimeUtc
    End Get
    Set(value As DateTime)
      If Not _StartDateTimeUtc.Equals(value) Then
        _StartDateTimeUtc = value
        Me.NotifyPropertyChanged("StartDateTimeUtc")
      End If
    End Set
  End Property

  ''' <summary>The length of time that this Media Item is</summary>
  Public Property MediaLength As TimeSpan
    Get
      Return _MediaLength
    End Get
    Set(value As TimeSpan)
      If Not _MediaLength.Equals(value) Then
        _MediaLength = value
        Me.NotifyPropertyChanged("MediaLength")
      End If
    End Set
  End Property

  ''' <summary>The length of time that this Media Item played for</summary>
  Public Property PlayedDuration As TimeSpan
    Get
      Return _PlayedDuration
    End Get
    Set(value As TimeSpan)
      If Not _PlayedDuration.Equals(value) Then
        _PlayedDuration = value
        Me.NotifyPropertyChanged("PlayedDuration")
      End If
    End Set
  End Property

  ''' <summary>[Media Id] The Unique identifier for this Audio Item</summary>
  Public Property MediaId As Integer
    Get
      ' A stored non-zero id wins. Only when the stored id is 0 does the getter fall back to the
      ' attached media item.
      If _MediaId = 0 And _MediaItem IsNot Nothing Then
        Return _MediaItem.MediaId
      Else
        Return _MediaId
      End If
    End Get
    Set(value As Integer)
      If Not _MediaId.Equals(value) Then
        _MediaId = value
        Me.NotifyPropertyChanged("MediaId")
      End If
    End Set
  End Property

  ''' <summary>The media item associated with this Play log</summary>
  Public Property MediaItem As MediaItem
    Get
      Return _MediaItem
    End Get
    Friend Set(value As MediaItem)
      ' Assigning Nothing copies nothing. Every field taken from an earlier item keeps its
      ' value, and only the MediaItem notification fires.
      If _MediaItem Is Nothing OrElse Not _MediaItem.Equals(value) Then
        _MediaItem = value
        If _MediaItem IsNot Nothing Then
          With _MediaItem
            ' Copies the item's id into the stored id. If that id is 0, the getter still falls
            ' back to the item.
            Me.MediaId = .MediaId
            'Must be sure to only sync the MediaLength if the MediaLength is zero.  The Play log database
            'structure came from the older Hardware Player structure. That hardware player reported how much time elapsed 
            'when an error occured playing the file and the media length could not be determined.
            'This database field could be populated in old progamming from a live songs list where the hardware timer displayed the length.
            'Since hardware players are no longer used, I want this field to be the Length of the item played, if known, or nothing if it isn;t known.
            If .MediaLength IsNot Nothing Then
              ' When the item has no length object, MediaLength keeps whatever it held before.
              Me.MediaLength = .MediaLength.Length
            End If
            Me.ItemType = .ItemType
            Me.ContentType = .ContentType
            Me.ItemTitleId = .ItemTitleId
            If .ItemTitleId = 0 Then
              ' The override is only written for an item without a title id. For an item with
              ' one, any earlier override is left as it was.
              Me.TitleOverride = .SimpleTitle(False)
            End If
            If .Artists.Count > 0 Then
              ' Reset to 0 when the item has no artists, so an earlier item's artist never
              ' carries over.
              Me.FirstArtistId = .Artists.First().ArtistId
            Else
              Me.FirstArtistId = 0
            End If
          End With
        End If
        ' Raised after all the copied fields, so a listener reading on this notification sees
        ' the finished copy.
        Me.NotifyPropertyChanged("MediaItem")
      End If
    End Set
  End Property

  ''' <summary>[TitleId] Unique Identifier for the title of the Item</summary>
  Public Property ItemTitleId As Integer
    Get
      Return _ItemTitleId
    End Get
    Set(value As Integer)
      If Not _ItemTitleId.Equals(value) Then
        _ItemTitleId = value
        Me.NotifyPropertyChanged("ItemTitleId")
      End If
    End Set
  End Property

  ''' <summary>The primary artist Id.</summary>
  Public Property FirstArtistId As Integer
    Get
      Return _FirstArtistId
    End Get
    Set(value As Integer)
      If Not _FirstArtistId.Equals(value) Then
        _FirstArtistId = value
        Me.NotifyPropertyChanged("FirstArtistId")
      End If
    End Set
  End Property

  ''' <summary>[TitleOverride] An alternative Title for identifying the Item.</summary>
  Public Property TitleOverride As String
    Get
      Return _TitleOverride
    End Get
    Set(value As String)
      If _TitleOverride Is Nothing OrElse Not _TitleOverride.Equals(value) Then
        _TitleOverride = value
        Me.NotifyPropertyChanged("TitleOverride")
      End If
    End Set
  End Property

  ''' <summary>The type of media item this is</summary>
  Public Property ItemType As MediaItemTypes
    Get
      Return _ItemType
    End Get
    Set(value As MediaItemTypes)
      If Not _ItemType.Equals(value) Then
        _ItemType = value
        Me.NotifyPropertyChanged("ItemType")
      End If
    End Set
  End Property

  ''' <summary>What is this media item?</summary>
  Public Property ContentType As MediaItem.ContentTypesEnum
    Get
      Return _ContentType
    End Get
    Set(value As MediaItem.ContentTypesEnum)
      If Not _ContentType.Equals(value) Then
        _ContentType = value
        Me.NotifyPropertyChanged("ContentType")
      End If
    End Set
  End Property

  ''' <summary>The Location Id classification for this play entry</summary>
  Public Property PlayedLocationId As Integer
    Get
      Return _PlayedLocationId
    End Get
    Set(value As Integer)
      If Not _PlayedLocationId.Equals(value) Then
        _PlayedLocationId = value
        Me.NotifyPropertyChanged("PlayedLocationId")
      End If
    End Set
  End Property

  ''' <summary>The original name of the location</summary>
  Public Property LocationName As String
    Get
      Return _LocationName
    End Get
    Friend Set(value As String)
      If _LocationName Is Nothing OrElse Not _LocationName.Equals(value) Then
        _LocationName = value
        Me.NotifyPropertyChanged("LocationName")
      End If
    End Set
  End Property

  ''' <summary>The login name for the myriad user that started this item in the playlog</summary>
  Public Property MyriadLoginName As String
    Get
      Return _MyriadLoginName
    End Get
    Set(value As String)
      If _MyriadLoginName Is Nothing OrElse Not _MyriadLoginName.Equals(value) Then
        _MyriadLoginName = value
        Me.NotifyPropertyChanged("MyriadLoginName")
      End If
    End Set
  End Property

  ''' <summary>The onair mode this was played in</summary>
  Public Property OnAirMode As OnAirModeFlags
    Get
      Return _OnAirMode
    End Get
    Set(value As OnAirModeFlags)
      If Not _OnAirMode.Equals(value) Then
        _OnAirMode = value
        Me.NotifyPropertyChanged("OnAirMode")
      End If
    End Set
  End Property

  ''' <summary>Was this playing in List or Session mode?</summary>
  Public Property ListMode As Boolean
    Get
      Return _ListMode
    End Get
    Set(value As Boolean)
      If Not _ListMode.Equals(value) Then
        _ListMode = value
        Me.NotifyPropertyChanged("ListMode")
      End If
    End Set
  End Property

  ''' <summary>What was the play mode when this was played?</summary>
  Public Property PlayMode As MediaPlayerState.PlayModeEnum
    Get
      Return _PlayMode
    End Get
    Set(value As MediaPlayerState.PlayModeEnum)
      If Not _PlayMode.Equals(value) Then
        _PlayMode = value
        Me.NotifyPropertyChanged("PlayMode")
      End If
    End Set
  End Property

  ''' <summary>What was the segment type?</summary>
  Public Property SegmentType As MediaPlayerState.SegmentTypeEnum
    Get
      Return _SegmentType
    End Get
    Set(value As MediaPlayerState.SegmentTypeEnum)
      If Not _SegmentType.Equals(value) Then
        _SegmentType = value
        Me.NotifyPropertyChanged("SegmentType")
      End If
    End Set
  End Property

  ''' <summary>Was this item played in preview mode</summary>
  Public Property PreviewMode As Boolean
    Get
      Return _PreviewMode
    End Get
    Set(value As Boolean)
      If Not _PreviewMode.Equals(value) Then
        _PreviewMode = value
        Me.NotifyPropertyChanged("PreviewMode")
      End If
    End Set
  End Property

  ''' <summary>What player number was this played on.  Used for tracking cross fades and multi player usage.</summary>
  Public Property PlayerNumber As Integer
    Get
      Return _PlayerNumber
    End Get
    Set(value As Integer)
      If Not _PlayerNumber.Equals(value) Then
        _PlayerNumber = value
        Me.NotifyPropertyChanged("PlayerNumber")
      End If
    End Set
  End Property

  ''' <summary>What position in the queue sequence was this played from</summary>
  Public Property PositionIndex As Integer
    Get
      Return _PositionIndex
    End Get
    Set(value As Integer)
      If Not _PositionIndex.Equals(value) Then
        _PositionIndex = value
        Me.NotifyPropertyChanged("PositionIndex")
      End If
    End Set
  End Property

  ''' <summary>If is Not Zero then this item was played from the log of the indexed value, otherwise we are looking at a play of the log itself.</summary>
  Public Property LogReference As Integer
    Get
      Return _LogReference
    End Get
    Set(value As Integer)
      If Not _LogReference.Equals(value) Then
        _LogReference = value
        Me.NotifyPropertyChanged("LogReference")
      End If
    End Set
  End Property

  ''' <summary>An external scheduler reference for what was playing when this log entry started, if present</summary>
  Public Property ExtSchedulerReference As String
    Get
      Return _ExtSchedulerReference
    End Get
    Set(value As String)
      ' Nothing is stored as an empty string, so readers never get Nothing. This setter raises
      ' no change notification.
      If value Is Nothing Then
        value = ""
      End If
      _ExtSchedulerReference = value
    End Set
  End Property

  ''' <summary>The Hardware State from the Control Processor as a JSON object when the play log item was selected.</summary>
  Public Property HardwareState As String
    Get
      Return _HardwareState
    End Get
    Set(value As String)
      ' Same rule as ExtSchedulerReference: Nothing becomes an empty string, and no notification
      ' is raised.
      If value Is Nothing Then
        value = ""
      End If
      _HardwareState = value
    End Set
  End Property

#End Region

#Region " Methods "
  ''' <summary>Get the metrics for this play log item for the Advantage Database entry</summary>
  Public Function GetMetrics() As IDictionary(Of String, Double)
    ' Most keys are added only when their value differs from its default, so a missing key
    ' stands for zero, None or False. Each key is added at most once, since Dictionary.Add would
    ' throw on a repeat.
    Dim result As New Dictionary(Of String, Double)
    ' Milliseconds, for example a 3 minute play gives 180000.
    result.Add("playedDuration", _PlayedDuration.TotalMilliseconds)
    'Just get the completed percentage that the item played
    If Not ModGeneral.IsTimeNear(Me.PlayedDuration, Me.MediaLength, 0.1) AndAlso Me.MediaLength.TotalSeconds > 0 Then
      ' A fraction, not a percentage: 90 seconds played of a 180 second item gives 0.5. Only
      ' written when IsTimeNear returns False for the two lengths and the media length is known.
      result.Add("playedPercent", Me.PlayedDuration.TotalSeconds / Me.MediaLength.TotalSeconds)
    End If
    If Me.ContentType <> MediaItem.ContentTypesEnum.AudioFile Then
      ' Enum values are stored as their integer codes widened to Double.
      result.Add("contentType", Me.ContentType)
    End If
    If Me.ItemType <> MediaItemTypes.BasicMediaItem Then
      result.Add("itemType", Me.ItemType)
    End If
    'Just get the preview mode and the OnAir mode
    If Me.OnAirMode <> OnAirModeFlags.None Then
      ' Stored as the flag integer, for example 9 for AdvancedOnAir (8 plus the OnAir bit 1) and
      ' 25 for AdvancedOnAirSplit (16 + 8 + 1). Every advanced mode also carries the OnAir bit.
      result.Add("onAirMode", Me.OnAirMode)
    End If
    If Me.PreviewMode Then
      ' CInt(True) is -1 in Visual Basic, so previewMode and listMode record -1, the same marker
      ' used for fromLog.
      result.Add("previewMode", CInt(Me.PreviewMode))
    End If
    If Me.ListMode Then
      result.Add("listMode", CInt(Me.ListMode))
    End If
    If Me.PlayMode <> MediaPlayerState.PlayModeEnum.None Then
      result.Add("playMode", Me.PlayMode)
    End If
    If Me.SegmentType <> MediaPlayerState.SegmentTypeEnum.None Then
      result.Add("segmentType", Me.SegmentType)
    End If
    If Me.LogReference <> 0 Then
      ' Only marks that the play came from a log. The referenced log's number itself is not
      ' recorded.
      result.Add("fromLog", -1)
    End If

    Return result
  End Function

#End Region

End Class
