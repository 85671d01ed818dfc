Imports System.ComponentModel

Namespace PlayHistory
''' <summary>
''' Wraps one PlayLogItem for display. Title, artist, location and station captions are held here
''' and set by callers; they are not read from PlayLog.
''' </summary>
Public Class PlayLogItemViewModel
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private _PlayLog As PlayLogItem
    ''' <summary>
    ''' The PlayLog item that details the playback of a media item
    ''' </summary>
    Public Property PlayLog() As PlayLogItem
        Get
            Return _PlayLog
        End Get
        Set(ByVal value As PlayLogItem)
            ' While PlayLog is unset, every assignment raises PropertyChanged, including an
            ' assignment of Nothing.
            If _PlayLog Is Nothing OrElse Not _PlayLog.Equals(value) Then
                _PlayLog = value
                NotifyPropertyChanged("PlayLog")
            End If
        End Set
    End Property

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Creates a new playhistory entry record that represents a playable object
    ''' </summary>
    ''' <param name="playLog">The playable object</param>
    Public Sub New(playLog As PlayLogItem)
        Me.New
        Me.PlayLog = playLog
    End Sub

    Public Overrides Function ToString() As String
        If _PlayLog IsNot Nothing Then
            Return _PlayLog.ToString
        Else
            Return MyBase.ToString
        End If
    End Function

    ''' <summary>
    ''' Retrieves the time of the play history entry in times local to this machine
    ''' </summary>
    Public ReadOnly Property StartDateLocal As DateTime
        Get
            ' Nothing converts to DateTime.MinValue here, so a row without a log shows the minimum
            ' date rather than an empty value.
            If _PlayLog Is Nothing Then Return Nothing
            ' ToLocalTime treats an Unspecified Kind as UTC, so stored times must be UTC for this
            ' to be correct.
            Return _PlayLog.StartDateTimeUtc.ToLocalTime
        End Get
    End Property
    Public ReadOnly Property EndDateLocal As DateTime
        Get
            If _PlayLog Is Nothing Then Return Nothing
            Return _PlayLog.EndDateTimeUtc.ToLocalTime
        End Get
    End Property

    ''' <summary>
    ''' Returns the Item title of the associated media item
    ''' </summary>
    ''' <remarks>
    ''' For displaying purposes only
    ''' </remarks>
    Private _ItemTitle As String
    Public Property ItemTitle As String
        Get
            Return _ItemTitle
        End Get
        Set(value As String)
            ' Like the other string captions, an unset value raises PropertyChanged on every
            ' assignment, even an assignment of Nothing.
            If _ItemTitle Is Nothing OrElse Not _ItemTitle.Equals(value) Then
                _ItemTitle = value
                NotifyPropertyChanged("ItemTitle")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gives the first artist name
    ''' </summary>
    Private _FirstArtistName As String
    Public Property FirstArtistName As String
        Get
            Return _FirstArtistName
        End Get
        Set(value As String)
            If _FirstArtistName Is Nothing OrElse Not _FirstArtistName.Equals(value) Then
                _FirstArtistName = value
                NotifyPropertyChanged("FirstArtistName")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the name of the machine used to play out this entry
    ''' </summary>
    Private _LocationName As String
    Public Property LocationName As String
        Get
            Return _LocationName
        End Get
        Set(value As String)
            If _LocationName Is Nothing OrElse Not _LocationName.Equals(value) Then
                _LocationName = value
                NotifyPropertyChanged("LocationName")
            End If
        End Set
    End Property

    Private _LocationNetworkName As String
    Public Property LocationNetworkName As String
        Get
            Return _LocationNetworkName
        End Get
        Set(value As String)
            If _LocationNetworkName Is Nothing OrElse Not _LocationNetworkName.Equals(value) Then
                _LocationNetworkName = value
                NotifyPropertyChanged("LocationNetworkName")
            End If
        End Set
    End Property


    Private _StationName As String
    ''' <summary>
    ''' Retrieves the name of the station as it was reported at the time of play out in the log item.
    ''' </summary>
    ''' <remarks>
    ''' This will not follow changed rights entries from the media item.  It is better to query using the playlog item if a station entry is preferred for a log entry.
    ''' This is also set in the UI thread either in the sync source or in the product class. 
    ''' </remarks>
    Public Property StationName As String
        Get
            Return _StationName
        End Get
        Set(value As String)
            If _StationName Is Nothing OrElse Not _StationName.Equals(value) Then
                _StationName = value
                NotifyPropertyChanged("StationName")
            End If
        End Set
    End Property


    Public ReadOnly Property OnAirCaption() As String
        Get
            If _PlayLog Is Nothing Then Return ""
            ' None has no caption, so an ordinary playout shows a blank rather than the enum
            ' description.
            If _PlayLog.OnAirMode = PlayLogItem.OnAirModeFlags.None Then Return ""
            Return _PlayLog.OnAirMode.EnumDescription()
        End Get
    End Property

    Public ReadOnly Property SegmentCaption As String
        Get
            If _PlayLog Is Nothing Then Return ""
            ' Stopped entries and the Other segment type both show a blank, so only meaningful
            ' segments are labelled.
            If _PlayLog.PlayMode = MediaPlayerState.PlayModeEnum.Stopped Then Return ""
            Select Case _PlayLog.SegmentType
                Case MediaPlayerState.SegmentTypeEnum.Other
                    Return ""
                Case Else
                    Return _PlayLog.SegmentType.EnumDescription()
            End Select
        End Get
    End Property

    Public ReadOnly Property StretchCaption As String
        Get
            If _PlayLog Is Nothing Then Return ""
            ' The sign shows the change in running time, not speed. A rate of 1.05 gives "-5%" and
            ' 0.9 gives "+10%". P0 rounds, so 1.004 gives "-0%". Rate 0 shows nothing, and a
            ' negative rate such as -0.5 gives "+150%".
            Select Case _PlayLog.PlayRate
                Case 0, 1
                    Return ""
                Case Is > 1
                    Return "-" & (_PlayLog.PlayRate - 1).ToString("P0")
                Case Else
                    Return "+" & (1 - _PlayLog.PlayRate).ToString("P0")
            End Select
        End Get
    End Property
End Class
End Namespace
