Imports System.ComponentModel
Namespace PlayHistory
''' <summary>
''' Records a single playout of a media item. Most setters raise PropertyChanged only when the value
''' actually differs. ExtSchedulerReference and HardwareState raise nothing.
''' </summary>
Public Class PlayLogItem
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#Region "properties"
    Private _Reference As Integer
    ''' <summary>
    ''' Database reference key to log events table 
    ''' </summary>
    Public Property Reference As Integer
        Get
            Return _Reference
        End Get
        Set(ByVal value As Integer)
            If Not _Reference.Equals(value) Then
                _Reference = value
                NotifyPropertyChanged("Reference")
            End If
        End Set
    End Property

    Private _StationId As Integer
    ''' <summary>
    ''' Id of the station played on (defaults to the first station id)
    ''' </summary>
    Public Property StationId As Integer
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

    Private _StartDateTimeUtc As DateTime
    ''' <summary>
    ''' The time the entry was first played (or started)
    ''' </summary>
    Public Property StartDateTimeUtc As DateTime
        Get
            Return _StartDateTimeUtc
        End Get
        Set(ByVal value As DateTime)
            If Not _StartDateTimeUtc.Equals(value) Then
                _StartDateTimeUtc = value
                NotifyPropertyChanged("StartDateTimeUtc")
            End If
        End Set
    End Property
    Private _EndDateTimeUtc As DateTime
    ''' <summary>
    ''' The time the entry was completed or stopped playing
    ''' </summary>
    Public Property EndDateTimeUtc As DateTime
        Get
            Return _EndDateTimeUtc
        End Get
        Set(ByVal value As DateTime)
            If Not _EndDateTimeUtc.Equals(value) Then
                _EndDateTimeUtc = value
                NotifyPropertyChanged("EndDateTimeUtc")
            End If
        End Set
    End Property

    Private _MediaLength As TimeSpan
    ''' <summary>
    ''' The length of the media item when played
    ''' </summary>
    ''' <remarks>
    ''' The length of the media item may change after the play when the length is stored in the media item.  This will capture the length at the time.
    ''' </remarks>
    Public Property MediaLength As TimeSpan
        Get
            Return _MediaLength
        End Get
        Set(ByVal value As TimeSpan)
            If Not _MediaLength.Equals(value) Then
                _MediaLength = value
                NotifyPropertyChanged("MediaLength")
            End If
        End Set
    End Property

    Private _PlayedDuration As TimeSpan
    ''' <summary>
    ''' Records the length of time a media item played for
    ''' </summary>
    ''' <remarks>
    ''' Defaults to 0
    ''' </remarks>
    Public Property PlayedDuration As TimeSpan
        Get
            Return _PlayedDuration
        End Get
        Set(ByVal value As TimeSpan)
            If Not _PlayedDuration.Equals(value) Then
                _PlayedDuration = value
                NotifyPropertyChanged("PlayedDuration")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts at 1 (normal speed) so a new record shows no stretch caption and reports a rate of 1.
    ''' </summary>
    Private _PlayRate As Double = 1
    ''' <summary>
    ''' Gets or sets a rate used to play the associated media item
    ''' </summary>
    ''' <remarks>
    ''' Rates less than 1 slow down the playback.  Rates above 1 speed up the playback.  Default is 1
    ''' </remarks>
    Public Property PlayRate As Double
        Get
            Return _PlayRate
        End Get
        Set(ByVal value As Double)
            If Not _PlayRate.Equals(value) Then
                _PlayRate = value
                NotifyPropertyChanged("PlayRate")
            End If
        End Set
    End Property


    Private _MediaId As Integer
    ''' <summary>
    ''' Stores the media item playback id
    ''' </summary>
    Public Property MediaId As Integer
        Get
            ' Only a stored id of 0 falls back to the media item. For example, a stored 0 with a
            ' MediaItem.MediaId of 42 returns 42, but any non-zero stored id wins.
            If _MediaId = 0 And _MediaItem IsNot Nothing Then
                Return _MediaItem.MediaId
            Else
                Return _MediaId
            End If
        End Get
        Set(ByVal value As Integer)
            If Not _MediaId.Equals(value) Then
                _MediaId = value
                NotifyPropertyChanged("MediaId")
            End If
        End Set
    End Property


    Private _MediaItem As MediaItem
    ''' <summary>
    ''' The associated media item being played
    ''' </summary>
    Public Property MediaItem As MediaItem
        Get
            Return _MediaItem
        End Get
        Friend Set(ByVal value As MediaItem)
            ' Copies the media item's values at assignment time, so the log keeps what was played
            ' even if the media item changes later. Assigning Nothing clears the reference but
            ' leaves the copied fields as they were.
            If _MediaItem Is Nothing OrElse Not _MediaItem.Equals(value) Then
                _MediaItem = value
                If _MediaItem IsNot Nothing Then
                    With _MediaItem
                        ' Once this is stored, the MediaId getter no longer falls back to the
                        ' media item.
                        MediaId = .MediaId
                        ' If the media item has no length object, the previous MediaLength is
                        ' kept, which is zero for a new record.
                        If .MediaLength IsNot Nothing Then
                            MediaLength = .MediaLength.Length
                        End If
                        ItemType = .ItemType
                        ContentType = .ContentType
                        ItemTitleId = .ItemTitleId
                        ' TitleOverride is only written when there is no title id. Otherwise any
                        ' existing override is kept.
                        If .ItemTitleId = 0 Then TitleOverride = .SimpleTitle(False) 'we need to set a title if no title is associated (preferably with a media item that has a metadata service).
                        ' Assigning Nothing to an Integer stores 0, so 0 is the "no artist" value.
                        If .Artists.Count > 0 Then FirstArtistId = .Artists.First.ArtistId Else FirstArtistId = Nothing
                    End With
                End If
                ' Raised after all the copied fields have raised their own notifications.
                NotifyPropertyChanged("MediaItem")
            End If
        End Set
    End Property

    Private _ItemTitleId As Integer
    ''' <summary>
    ''' Stores the title id used at the time the log item was recorded.
    ''' </summary>
    ''' <remarks>
    ''' Defaults to 0 on storage.  When retrieved it copies the associated media item's title id if 0.  
    ''' When setting the associated media item, this property is taken from the media item as well as the entire audit copied into a rights transfer object in the playlog item.
    ''' </remarks>
    Public Property ItemTitleId As Integer
        Get
            Return _ItemTitleId
        End Get
        Set(ByVal value As Integer)
            If Not _ItemTitleId.Equals(value) Then
                _ItemTitleId = value
                NotifyPropertyChanged("ItemTitleId")
            End If
        End Set
    End Property

    Private _FirstArtistId As Integer
    ''' <summary>
    ''' Stores the first artist id from the media item played.
    ''' </summary>
    ''' <remarks>
    ''' This is used for making a clean join to get the Artist from artists.  It will select the associated artist with the first ordinal reference. Nothing indicates no artist.  No artist results in Album level remarks.
    ''' </remarks>
    Public Property FirstArtistId As Integer
        Get
            Return _FirstArtistId
        End Get
        Set(ByVal value As Integer)
            If Not _FirstArtistId.Equals(value) Then
                _FirstArtistId = value
                NotifyPropertyChanged("FirstArtistId")
            End If
        End Set
    End Property

    Private _TitleOverride As String
    ''' <summary>
    ''' Provides an alternate title for the media item used in play history.
    ''' </summary>
    ''' <remarks>
    ''' This is intended to provide recall/remark capabilities when an item is deleted from the database.
    ''' </remarks>
    Public Property TitleOverride As String
        Get
            Return _TitleOverride
        End Get
        Set(ByVal value As String)
            If _TitleOverride Is Nothing OrElse Not _TitleOverride.Equals(value) Then
                _TitleOverride = value
                NotifyPropertyChanged("TitleOverride")
            End If
        End Set

    End Property

    Private _ItemType As MediaItemTypes
    Public Property ItemType As MediaItemTypes
        Get
            Return _ItemType
        End Get
        Set(ByVal value As MediaItemTypes)
            If Not _ItemType.Equals(value) Then
                _ItemType = value
                NotifyPropertyChanged("ItemType")
            End If
        End Set
    End Property

    Private _ContentType As MediaItem.ContentTypesEnum
    Public Property ContentType As MediaItem.ContentTypesEnum
        Get
            Return _ContentType
        End Get
        Set(ByVal value As MediaItem.ContentTypesEnum)
            If Not _ContentType.Equals(value) Then
                _ContentType = value
                NotifyPropertyChanged("ContentType")
            End If
        End Set
    End Property

    Private _PlayedLocationId As Integer
    ''' <summary>
    ''' Stores the sql id of the location this item was played on
    ''' </summary>
    ''' <remarks>
    ''' This entry should be populated by the program sending commands directly to the media item.  For sync sources, this value should be populated on sync.
    ''' </remarks>
    Public Property PlayedLocationId As Integer
        Get
            Return _PlayedLocationId
        End Get
        Set(ByVal value As Integer)
            If Not _PlayedLocationId.Equals(value) Then
                _PlayedLocationId = value
                NotifyPropertyChanged("PlayedLocationId")
            End If
        End Set
    End Property

    Private _LocationName As String
    ''' <summary>
    ''' Returns the name of the location registered to the id in PlayedLoaction Id
    ''' </summary>
    ''' <remarks>
    ''' This property is populated on repopulation via an injected statement.  As a result, troubleshooting or debugging may have issues because this property may not represent changes outside of command changes to the record.  Should be NotifyPropertyChanged with every return of the record.
    ''' Used to determine if played on this computer.
    ''' </remarks>
    Public Property LocationName As String
        Get
            Return _LocationName
        End Get
        Friend Set(value As String)
            If _LocationName Is Nothing OrElse Not _LocationName.Equals(value) Then
                _LocationName = value
                NotifyPropertyChanged("LocationName")
            End If
        End Set
    End Property

    Private _MyriadLoginName As String
    ''' <summary>
    ''' Myriad User who applied the remark
    ''' </summary>
    Public Property MyriadLoginName As String
        Get
            Return _MyriadLoginName
        End Get
        Set(value As String)
            If _MyriadLoginName Is Nothing OrElse Not _MyriadLoginName.Equals(value) Then
                _MyriadLoginName = value
                NotifyPropertyChanged("MyriadLoginName")
            End If
        End Set
    End Property

    ''' <summary>
    ''' These are bit flags. AdvancedOnAir (9 = 1 + 8) and AdvancedOnAirSplit (25 = 9 + 16) both
    ''' include the OnAir bit, so HasFlag(OnAir) is true for all three.
    ''' </summary>
    <Flags>
    Public Enum OnAirModeFlags
        None = 0 'This is a play out that is playback with no intent to audition
        OnAir = 1 'used for looking up an onair record played 
        AdvancedOnAir = 9
        AdvancedOnAirSplit = 25
        NotPlayingOnSpot = None 'a play with no on-air record, as stored rows without a mode read
    End Enum

    Private _OnAirMode As OnAirModeFlags
    Public Property OnAirMode As OnAirModeFlags
        Get
            Return _OnAirMode
        End Get
        Set(ByVal value As OnAirModeFlags)
            If Not _OnAirMode.Equals(value) Then
                _OnAirMode = value
                NotifyPropertyChanged("OnAirMode")
            End If
        End Set
    End Property

    Private _ListMode As Boolean
    Public Property ListMode() As Boolean
        Get
            Return _ListMode
        End Get
        Set(ByVal value As Boolean)
            If Not _ListMode.Equals(value) Then
                _ListMode = value
                NotifyPropertyChanged("ListMode")
            End If
        End Set
    End Property

    Private _PlayMode As MediaPlayerState.PlayModeEnum
    Public Property PlayMode As MediaPlayerState.PlayModeEnum
        Get
            Return _PlayMode
        End Get
        Set(ByVal value As MediaPlayerState.PlayModeEnum)
            If Not _PlayMode.Equals(value) Then
                _PlayMode = value
                NotifyPropertyChanged("PlayMode")
            End If
        End Set
    End Property

    Private _SegmentType As MediaPlayerState.SegmentTypeEnum
    Public Property SegmentType As MediaPlayerState.SegmentTypeEnum
        Get
            Return _SegmentType
        End Get
        Set(ByVal value As MediaPlayerState.SegmentTypeEnum)
            If Not _SegmentType.Equals(value) Then
                _SegmentType = value
                NotifyPropertyChanged("SegmentType")
            End If
        End Set
    End Property

    Private _PreviewMode As Boolean
    Public Property PreviewMode As Boolean
        Get
            Return _PreviewMode
        End Get
        Set(ByVal value As Boolean)
            If Not _PreviewMode.Equals(value) Then
                _PreviewMode = value
                NotifyPropertyChanged("PreviewMode")
            End If
        End Set
    End Property

    Private _PlayerNumber As Integer
    ''' <summary>
    ''' indicates the deck number used to play.  
    ''' </summary>
    ''' <remarks>
    ''' Deck numbers are provided that represent the source as well as processing class counts. i.e. a code that identifies a track player.
    ''' </remarks>
    Public Property PlayerNumber As Integer
        Get
            Return _PlayerNumber
        End Get
        Set(ByVal value As Integer)
            If Not _PlayerNumber.Equals(value) Then
                _PlayerNumber = value
                NotifyPropertyChanged("PlayerNumber")
            End If
        End Set
    End Property

    Private _PositionIndex As Integer
    ''' <summary>
    ''' Stores the ordinal position of the item in the queue or play list on initial start.
    ''' </summary>
    ''' <remarks>
    ''' Does not change if the position shifts.  Positions are zero based to match the index of the class.
    ''' </remarks>
    Public Property PositionIndex As Integer
        Get
            Return _PositionIndex
        End Get
        Set(ByVal value As Integer)
            If Not _PositionIndex.Equals(value) Then
                _PositionIndex = value
                NotifyPropertyChanged("PositionIndex")
            End If
        End Set
    End Property

    Private _LogReference As Integer
    ''' <summary>
    ''' Gives a copy or quick access to the record reference in the log event used to complete events at the completion of particular events
    ''' </summary>
    ''' <remarks>
    ''' We may remove the log reference and embrace or setup an interfacing class for external event listeners.
    ''' </remarks>
    Public Property LogReference As Integer
        Get
            Return _LogReference
        End Get
        Set(ByVal value As Integer)
            If Not _LogReference.Equals(value) Then
                _LogReference = value
                NotifyPropertyChanged("LogReference")
            End If
        End Set
    End Property

    Private _ExtSchedulerReference As String = ""
    ''' <summary>
    ''' An external reference to the source of this playlog item
    ''' </summary>
    ''' <remarks>
    ''' The summary indicates that this is an external reference (so we should not have a myriad sqldb key reference here).
    ''' We try to use something we know.
    ''' </remarks>
    Public Property ExtSchedulerReference As String
        Get
            Return _ExtSchedulerReference
        End Get
        Set(ByVal value As String)
            ' Nothing is normalised to "" so the value is never null. No change notification is
            ' raised.
            If value Is Nothing Then value = ""
            _ExtSchedulerReference = value
        End Set
    End Property

    Private _HardwareState As String = ""
    ''' <summary>
    ''' Storage for the originating state of hardware buttons at the time of play of the item on play.
    ''' </summary>
    ''' <remarks>
    ''' This determines if there are lights on the media player that replicate the current state of the button. Null is not supported by the data storage.  Empty string is the default.  All other strings are treated as button class unique keys that display a colored light on the user interfaces.  Intended use is to display different sources with different colors.
    ''' </remarks>
    Public Property HardwareState As String
        Get
            Return _HardwareState
        End Get
        Set(ByVal value As String)
            ' Normalised the same way as ExtSchedulerReference, and also raises no change
            ' notification.
            If value Is Nothing Then value = ""
            _HardwareState = value
        End Set
    End Property

#End Region


    ''' <summary>
    ''' Initializes a new record
    ''' </summary>
    Public Sub New()
        ' A new record assumes it was played on this machine until its location is repopulated
        ' from storage.
        LocationName = Environment.MachineName
    End Sub

    ''' <summary>
    ''' Initializes a new record associated with a media item to play
    ''' </summary>
    Public Sub New(ByVal mediaItem As MediaItem)
        ' Me.New runs first so LocationName is set before the media item fields are copied.
        Me.New()
        Me.MediaItem = mediaItem
    End Sub

    Public Overrides Function ToString() As String
        If _MediaItem IsNot Nothing Then
            ' Uses the live media item title, not TitleOverride. The start time is shown in local
            ' time.
            Return String.Format("'{0}' started at {1}", _MediaItem.ItemTitle, _StartDateTimeUtc.ToLocalTime.ToString)
        Else
            Return MyBase.ToString
        End If
    End Function

    Public Function GetMetricProps() As IDictionary(Of String, String)
        ' Values are stored as text. Numbers are converted using the current culture.
        Dim myProps As New Dictionary(Of String, String)
        'Adds master properties
        myProps.Add("playedDuration", _PlayedDuration.TotalMilliseconds)
        myProps.Add("PlayRate", PlayRate)
        ' The ratio is only added when IsTimeNear reports the two durations are not near and the
        ' media length is known. For example, 90 s played of 180 s gives 0.5.
        If Not ModGeneral.IsTimeNear(_PlayedDuration, _MediaLength, 0.1) AndAlso _MediaLength.TotalSeconds > 0 Then myProps.Add("playedPercent", _PlayedDuration.TotalSeconds / _MediaLength.TotalSeconds)
        'Adds potential properties
        If _ContentType <> MediaItem.ContentTypesEnum.AudioFile Then myProps.Add("contentType", CInt(_ContentType))
        If _ItemType <> MediaItemTypes.BasicMediaItem Then myProps.Add("itemType", CInt(_ItemType))
        ' Assignment through the indexer stores the text "True" and cannot raise a duplicate-key
        ' error.
        If _MediaItem?.NowPlayingItems IsNot Nothing AndAlso _MediaItem?.NowPlayingItems.Count <> 0 Then myProps("hasNowPlayingItems") = True.ToString
        If _OnAirMode <> OnAirModeFlags.None Then myProps.Add("onAirMode", _OnAirMode)
        If _PreviewMode Then myProps.Add("previewMode", _PreviewMode)
        If _ListMode Then myProps.Add("listMode", _ListMode)
        If _PlayMode <> MediaPlayerState.PlayModeEnum.NotSet Then myProps.Add("playMode", _PlayMode)
        If _SegmentType <> MediaPlayerState.SegmentTypeEnum.None Then myProps.Add("segmentType", _SegmentType)
        ' This is only a marker. The log reference value itself is not sent.
        If _LogReference <> 0 Then myProps.Add("fromLog", True)

        Return myProps
    End Function

    Public Function GetMetricMetrics() As IDictionary(Of String, Double)
        Dim myMetrics As New Dictionary(Of String, Double)
        ' The count is only reported when there is at least one now-playing item, so a missing key
        ' means none.
        If _MediaItem?.NowPlayingItems IsNot Nothing AndAlso _MediaItem?.NowPlayingItems.Count <> 0 Then
            myMetrics("nowPlayingItemsCount") = _MediaItem?.NowPlayingItems.Count
        End If
        Return myMetrics
    End Function
End Class
End Namespace
