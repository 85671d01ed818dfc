''' <summary>
''' Stores recorder view preferences: VU bars, waveform, detailed view and the level trigger with
''' its percentage. Setters notify through the inherited NotifyPropertyChanged only on a real
''' change. GetPreferenceMetrics copies all five values into a metrics dictionary.
''' </summary>
Public Class RecorderPreferences : Inherits PreferencesBase
    Private _ShowVuBars As Boolean = True
    Public Property ShowVuBars As Boolean
        Get
            Return _ShowVuBars
        End Get
        Set(value As Boolean)
            If Not _ShowVuBars.Equals(value) Then
                _ShowVuBars = value
                NotifyPropertyChanged("ShowVuBars")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The only setting here that defaults to False.
    ''' </summary>
    Private _DetailedView As Boolean = False
    Public Property DetailedView As Boolean
        Get
            Return _DetailedView
        End Get
        Set(value As Boolean)
            If Not _DetailedView.Equals(value) Then
                _DetailedView = value
                NotifyPropertyChanged("DetailedView")
            End If
        End Set
    End Property
    Private _ShowWaveForm As Boolean = True
    Public Property ShowWaveForm As Boolean
        Get
            Return _ShowWaveForm
        End Get
        Set(value As Boolean)
            If Not _ShowWaveForm.Equals(value) Then
                _ShowWaveForm = value
                NotifyPropertyChanged("ShowWaveForm")
            End If
        End Set
    End Property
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
    ''' <summary>
    ''' Percentage, default 10, stored as Single. Nothing in this class limits its range.
    ''' </summary>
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

    ''' <summary>
    ''' Each Boolean goes through CDbl, which yields -1 for True and 0 for False. Duplicate keys
    ''' already in the dictionary make Add throw.
    ''' </summary>
    Public Overrides Sub GetPreferenceMetrics(props As Dictionary(Of String, String), metrics As Dictionary(Of String, Double))
        metrics.Add("showVuBars", CDbl(ShowVuBars))
        metrics.Add("DetailedView", CDbl(DetailedView))
        metrics.Add("showWaveForm", CDbl(ShowWaveForm))
        metrics.Add("useLevelTrigger", CDbl(UseLevelTrigger))
        ' The percentage is stored under the key "levelTriggerThreshold" and widens from Single to
        ' Double unchanged, so the default appears as 10.0.
        metrics.Add("levelTriggerThreshold", LevelTriggerPercent)
    End Sub

End Class
