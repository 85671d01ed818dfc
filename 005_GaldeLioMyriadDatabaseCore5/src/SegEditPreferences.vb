' Stores segment-editor preferences: level trigger and percentage, automatic playback start,
' preview time and view margin. Setters raise the inherited change notification only when the
' value differs. GetPreferenceMetrics copies all five into a metrics dictionary.
#Region "using"
#End Region

Public Class SegEditPreferences
    Inherits PreferencesBase
    Private _UseLevelTrigger As Boolean = True
    Public Property UseLevelTrigger As Boolean
        Get
            Return _UseLevelTrigger
        End Get
        Set(value As Boolean)
            If Not _UseLevelTrigger.Equals(value) Then
                _UseLevelTrigger = value
                NotifyPropertyChanged("UseLevelTrigger")
            End If
        End Set
    End Property
    Private _LevelTriggerPercent As Single = 10
    Public Property LevelTriggerPercent As Single
        Get
            Return _LevelTriggerPercent
        End Get
        Set(value As Single)
            If Not _LevelTriggerPercent.Equals(value) Then
                _LevelTriggerPercent = value
                NotifyPropertyChanged("LevelTriggerPercent")
            End If
        End Set
    End Property

    Private _AutoStartPlayback As Boolean = True
    Public Property AutoStartPlayback As Boolean
        Get
            Return _AutoStartPlayback
        End Get
        Set(value As Boolean)
            If Not _AutoStartPlayback.Equals(value) Then
                _AutoStartPlayback = value
                NotifyPropertyChanged("AutoStartPlayback")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Integer, default 10. Nothing here restricts it to positive values.
    ''' </summary>
    Private _PreviewTime As Integer = 10
    Public Property PreviewTime As Integer
        Get
            Return _PreviewTime
        End Get
        Set(value As Integer)
            If Not _PreviewTime.Equals(value) Then
                _PreviewTime = value
                NotifyPropertyChanged("PreviewTime")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Integer, default 10 seconds as the name states, and likewise unrestricted in range.
    ''' </summary>
    Private _ViewMarginSeconds As Integer = 10
    Public Property ViewMarginSeconds As Integer
        Get
            Return _ViewMarginSeconds
        End Get
        Set(value As Integer)
            If Not _ViewMarginSeconds.Equals(value) Then
                _ViewMarginSeconds = value
                NotifyPropertyChanged("ViewMarginSeconds")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Booleans pass through CDbl, so True becomes -1 and False 0. Numeric settings are added as
    ''' they are, and any key already present makes Add throw.
    ''' </summary>
    Public Overrides Sub GetPreferenceMetrics(props As Dictionary(Of String, String), metrics As Dictionary(Of String, Double))
        metrics.Add("useLevelTrigger", CDbl(UseLevelTrigger))
        metrics.Add("levelTriggerPercent", LevelTriggerPercent)
        metrics.Add("autoStartPlayback", CDbl(AutoStartPlayback))
        ' The Integer widens implicitly to Double, so the default preview time is reported as
        ' 10.0.
        metrics.Add("previewTime", PreviewTime)
        metrics.Add("viewMarginSeconds", ViewMarginSeconds)

    End Sub
End Class
