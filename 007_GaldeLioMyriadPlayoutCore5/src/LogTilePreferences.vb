''' <summary>
''' Display and behaviour settings of a log view tile. Each setter notifies only when its value
''' changes.
''' </summary>
Public Class LogTilePreferences
    Inherits TilePreferencesBase

    Private _AutoFollowPlayback As Boolean = True
    Private _AutoFollowPlaybackDelay As Integer = 30
    Private _DoubleHeight As Boolean
    Private _UseItemColor As Boolean = True
    Private _UseCustomColors As Boolean = True
    Private _UseCategoryColors As Boolean = True
    Private _EnableNavigationButtonsDragOver As Boolean = True
    Private _OpenSegEditOnDoubleClick As Boolean
    Private _LibraryViewPreferences As New MediaLibraryTilePreferences

    ''' <summary>
    ''' The view moves on with the item playing
    ''' </summary>
    Public Property AutoFollowPlayback As Boolean
        Get
            Return _AutoFollowPlayback
        End Get
        Set(value As Boolean)
            If _AutoFollowPlayback <> value Then
                _AutoFollowPlayback = value
                NotifyPropertyChanged("AutoFollowPlayback")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Seconds without user activity before the view follows playout again
    ''' </summary>
    Public Property AutoFollowPlaybackDelay As Integer
        Get
            Return _AutoFollowPlaybackDelay
        End Get
        Set(value As Integer)
            If _AutoFollowPlaybackDelay <> value Then
                _AutoFollowPlaybackDelay = value
                NotifyPropertyChanged("AutoFollowPlaybackDelay")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Rows are shown at twice the height
    ''' </summary>
    Public Property DoubleHeight As Boolean
        Get
            Return _DoubleHeight
        End Get
        Set(value As Boolean)
            If _DoubleHeight <> value Then
                _DoubleHeight = value
                NotifyPropertyChanged("DoubleHeight")
            End If
        End Set
    End Property

    Public Property UseItemColor As Boolean
        Get
            Return _UseItemColor
        End Get
        Set(value As Boolean)
            If _UseItemColor <> value Then
                _UseItemColor = value
                NotifyPropertyChanged("UseItemColor")
            End If
        End Set
    End Property

    Public Property UseCustomColors As Boolean
        Get
            Return _UseCustomColors
        End Get
        Set(value As Boolean)
            If _UseCustomColors <> value Then
                _UseCustomColors = value
                NotifyPropertyChanged("UseCustomColors")
            End If
        End Set
    End Property

    Public Property UseCategoryColors As Boolean
        Get
            Return _UseCategoryColors
        End Get
        Set(value As Boolean)
            If _UseCategoryColors <> value Then
                _UseCategoryColors = value
                NotifyPropertyChanged("UseCategoryColors")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Dragging over the navigation buttons scrolls the log
    ''' </summary>
    Public Property EnableNavigationButtonsDragOver As Boolean
        Get
            Return _EnableNavigationButtonsDragOver
        End Get
        Set(value As Boolean)
            If _EnableNavigationButtonsDragOver <> value Then
                _EnableNavigationButtonsDragOver = value
                NotifyPropertyChanged("EnableNavigationButtonsDragOver")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A double click on a media item opens the segue editor instead of the item editor
    ''' </summary>
    Public Property OpenSegEditOnDoubleClick As Boolean
        Get
            Return _OpenSegEditOnDoubleClick
        End Get
        Set(value As Boolean)
            If _OpenSegEditOnDoubleClick <> value Then
                _OpenSegEditOnDoubleClick = value
                NotifyPropertyChanged("OpenSegEditOnDoubleClick")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The settings of the library browser the view opens
    ''' </summary>
    Public Property LibraryViewPreferences As MediaLibraryTilePreferences
        Get
            Return _LibraryViewPreferences
        End Get
        Set(value As MediaLibraryTilePreferences)
            If _LibraryViewPreferences IsNot value Then
                _LibraryViewPreferences = value
                NotifyPropertyChanged("LibraryViewPreferences")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Booleans are reported as -1.0 for True and 0.0 for False
    ''' </summary>
    Public Overrides Sub GetPreferenceMetrics(props As Dictionary(Of String, String), metrics As Dictionary(Of String, Double))
        metrics.Add("autoFollowPlayback", CDbl(AutoFollowPlayback))
        metrics.Add("autoFollowPlaybackDelay", AutoFollowPlaybackDelay)
        metrics.Add("doubleHeight", CDbl(DoubleHeight))
        metrics.Add("useItemColor", CDbl(UseItemColor))
        metrics.Add("useCustomColors", CDbl(UseCustomColors))
        metrics.Add("useCategoryColors", CDbl(UseCategoryColors))
        metrics.Add("openSegEditOnDoubleClick", CDbl(OpenSegEditOnDoubleClick))
    End Sub

End Class
