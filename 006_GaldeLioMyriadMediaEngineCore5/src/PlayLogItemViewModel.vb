Imports System.ComponentModel
Imports GaldeLio.Common5

''' <summary>Viewable properties for the Play Log</summary>
Public Class PlayLogItemViewModel : Implements INotifyPropertyChanged

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
  Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)

    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))

  End Sub

#Region " Data Elements "
  Private _PlayLog As PlayLogItem
  Private _ItemTitle As String
  Private _FirstArtistName As String
  Private _LocationName As String
  Private _LocationNetworkName As String
  Private _StationName As String
#End Region

#Region " Constructors "
  ''' <summary>Create an Empty Instance</summary>
  Public Sub New()

  End Sub

  ''' <summary>Create a new instance from a base object</summary>
  ''' <param name="playLog">The Play Log Item</param>
  Public Sub New(playLog As PlayLogItem)
    Me.New()
    ' Only the PlayLog is assigned. ItemTitle, FirstArtistName, LocationName,
    ' LocationNetworkName and StationName stay Nothing until the caller sets them.
    Me.PlayLog = playLog
  End Sub

  ''' <summary>Text for display and debugging purposes</summary>
  Public Overrides Function ToString() As String
    If _PlayLog IsNot Nothing Then
      Return _PlayLog.ToString()
    Else
      ' Without a log item this returns the type name.
      Return MyBase.ToString()
    End If
  End Function

#End Region

#Region " Properties "
  ''' <summary>Access to the underlying Play Log Item for access to any of its properties not represented here</summary>
  Public Property PlayLog As PlayLogItem
    Get
      Return _PlayLog
    End Get
    Set(value As PlayLogItem)
      If _PlayLog Is Nothing OrElse Not _PlayLog.Equals(value) Then
        ' "PlayLog" is announced along with StartDateLocal, OnAirCaption and SegmentCaption, which are
        ' computed from it on each read. Changes inside the item are not relayed, because its
        ' PropertyChanged is not subscribed here.
        _PlayLog = value
        Me.NotifyPropertyChanged("PlayLog")
        Me.NotifyPropertyChanged("StartDateLocal")
        Me.NotifyPropertyChanged("OnAirCaption")
        Me.NotifyPropertyChanged("SegmentCaption")
      End If
    End Set
  End Property
  ''' <summary>Local Time that this item started</summary>
  Public ReadOnly Property StartDateLocal As DateTime
    Get
      If _PlayLog Is Nothing Then
        ' Date.MinValue means there is no log item, not a real start time.
        Return Date.MinValue
      Else
        ' ToLocalTime treats an Unspecified kind as UTC, so the stored value must be UTC to show
        ' the right local time.
        Return _PlayLog.StartDateTimeUtc.ToLocalTime()
      End If
    End Get
  End Property
  ''' <summary>Simplified title for the info button</summary>
  Public Property ItemTitle As String
    Get
      Return _ItemTitle
    End Get
    Set(value As String)
      If _ItemTitle Is Nothing OrElse Not _ItemTitle.Equals(value) Then
        _ItemTitle = value
        Me.NotifyPropertyChanged("ItemTitle")
      End If
    End Set
  End Property
  ''' <summary>The name of the first artist</summary>
  Public Property FirstArtistName As String
    Get
      Return _FirstArtistName
    End Get
    Set(value As String)
      If _FirstArtistName Is Nothing OrElse Not _FirstArtistName.Equals(value) Then
        _FirstArtistName = value
        Me.NotifyPropertyChanged("FirstArtistName")
      End If
    End Set
  End Property
  ''' <summary>The location id friendly name</summary>
  Public Property LocationName As String
    Get
      Return _LocationName
    End Get
    Set(value As String)
      If _LocationName Is Nothing OrElse Not _LocationName.Equals(value) Then
        _LocationName = value
        Me.NotifyPropertyChanged("LocationName")
      End If
    End Set
  End Property
  ''' <summary>The external network name of the location</summary>
  Public Property LocationNetworkName As String
    Get
      Return _LocationNetworkName
    End Get
    Set(value As String)
      If _LocationNetworkName Is Nothing OrElse Not _LocationNetworkName.Equals(value) Then
        _LocationNetworkName = value
        Me.NotifyPropertyChanged("LocationNetworkName")
      End If
    End Set
  End Property
  ''' <summary>The id of the station that this played on</summary>
  Public Property StationName As String
    Get
      Return _StationName
    End Get
    Set(value As String)
      If _StationName Is Nothing OrElse Not _StationName.Equals(value) Then
        _StationName = value
        Me.NotifyPropertyChanged("StationName")
      End If
    End Set
  End Property
  ''' <summary>Friendly Text for the onair mode</summary>
  Public ReadOnly Property OnAirCaption As String
    Get
      If _PlayLog Is Nothing Then
        Return ""
      End If
      ' None shows as blank instead of its enum description.
      If _PlayLog.OnAirMode = PlayLogItem.OnAirModeFlags.None Then
        Return ""
      End If
      Return EnumFunctions.EnumDescription(_PlayLog.OnAirMode)
    End Get
  End Property
  ''' <summary>Friendly text for the segment type</summary>
  Public ReadOnly Property SegmentCaption As String
    Get
      If _PlayLog Is Nothing Then
        Return ""
      End If
      ' The play mode, not the segment type, decides whether a caption shows. With no play mode
      ' the caption is blank whatever the segment type.
      If _PlayLog.PlayMode = MediaPlayerState.PlayModeEnum.None Then
        Return ""
      End If
      Select Case _PlayLog.SegmentType
        ' Other also shows as blank.
        Case MediaPlayerState.SegmentTypeEnum.Other

          Return ""
        Case Else
          Return EnumFunctions.EnumDescription(_PlayLog.SegmentType)
      End Select
    End Get
  End Property
#End Region

End Class
