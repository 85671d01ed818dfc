' Stores quick-recorder processing preferences: automatic topping and tailing with their dB
' thresholds, plus normalising, companding and automatic extro flags. Each setter notifies through
' the inherited NotifyPropertyChanged only when the value actually changes. GetPreferenceMetrics
' reports the five flags, but not the thresholds, into a caller-supplied dictionary.
#Region "using"
#End Region
Public Class QuickRecorderPreferences
    Inherits PreferencesBase
    ''' <summary>Enable automatic topping of  ... </summary>
    Private _AutoTopRecordings As Boolean = True
    ''' <summary>
    ''' Defaults to True, and the setter's Equals guard avoids redundant notifications when a
    ''' binding writes back the same value.
    ''' </summary>
    Public Property AutoTopRecordings As Boolean
        Get
            Return _AutoTopRecordings
        End Get
        Set(value As Boolean)
            If Not _AutoTopRecordings.Equals(value) Then
                _AutoTopRecordings = value
                NotifyPropertyChanged("AutoTopRecordings")
            End If
        End Set
    End Property

    ''' <summary>Sets the threshold level below which the editor should set the top mark</summary>
    Private _AutoTopRecordingsThresholdDb As Single = -45
    ''' <summary>
    ''' Threshold in dB, defaulting to -45, which is 10 dB above the tail threshold of -55.
    ''' </summary>
    Public Property AutoTopRecordingsThresholdDb As Single
        Get
            Return _AutoTopRecordingsThresholdDb
        End Get
        Set(value As Single)
            ' Single.Equals treats two NaN values as equal, so setting NaN twice notifies only
            ' once.
            If Not _AutoTopRecordingsThresholdDb.Equals(value) Then
                _AutoTopRecordingsThresholdDb = value
                NotifyPropertyChanged("AutoTopRecordingsThresholdDb")
            End If
        End Set
    End Property

    ''' <summary>Enable automatic tailing of  ... </summary>
    Private _AutoTailRecordings As Boolean = True
    Public Property AutoTailRecordings As Boolean
        Get
            Return _AutoTailRecordings
        End Get
        Set(value As Boolean)
            If Not _AutoTailRecordings.Equals(value) Then
                _AutoTailRecordings = value
                NotifyPropertyChanged("AutoTailRecordings")
            End If
        End Set
    End Property

    ''' <summary>Sets the threshold level below which the editor should set the tail mark</summary>
    Private _AutoTailRecordingsThresholdDb As Single = -55
    ''' <summary>
    ''' Defaults to -55 dB. Nothing here checks it against the top threshold.
    ''' </summary>
    Public Property AutoTailRecordingsThresholdDb As Single
        Get
            Return _AutoTailRecordingsThresholdDb
        End Get
        Set(value As Single)
            If Not _AutoTailRecordingsThresholdDb.Equals(value) Then
                _AutoTailRecordingsThresholdDb = value
                NotifyPropertyChanged("AutoTailRecordingsThresholdDb")
            End If
        End Set
    End Property

    Private _NormaliseRecordings As Boolean = True
    Public Property NormaliseRecordings As Boolean
        Get
            Return _NormaliseRecordings
        End Get
        Set(value As Boolean)
            If Not _NormaliseRecordings.Equals(value) Then
                _NormaliseRecordings = value
                NotifyPropertyChanged("NormaliseRecordings")
            End If
        End Set
    End Property

    Private _CompandRecordings As Boolean = True
    Public Property CompandRecordings As Boolean
        Get
            Return _CompandRecordings
        End Get
        Set(value As Boolean)
            If Not _CompandRecordings.Equals(value) Then
                _CompandRecordings = value
                NotifyPropertyChanged("CompandRecordings")
            End If
        End Set
    End Property

    Private _AutoExtroRecordings As Boolean = True
    Public Property AutoExtroRecordings As Boolean
        Get
            Return _AutoExtroRecordings
        End Get
        Set(value As Boolean)
            If Not _AutoExtroRecordings.Equals(value) Then
                _AutoExtroRecordings = value
                NotifyPropertyChanged("AutoExtroRecordings")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Dictionary.Add throws if a key already exists, so the metrics dictionary must not already
    ''' hold these keys. VB's CDbl maps True to -1 and False to 0.
    ''' </summary>
    Public Overrides Sub GetPreferenceMetrics(props As Dictionary(Of String, String), metrics As Dictionary(Of String, Double))
        metrics.Add("autoExtroRecordings", CDbl(AutoExtroRecordings))
        metrics.Add("autoTailRecordings", CDbl(AutoTailRecordings))
        metrics.Add("autoTopRecordings", CDbl(AutoTopRecordings))
        metrics.Add("compandRecordings", CDbl(CompandRecordings))
        metrics.Add("normaliseRecordings", CDbl(NormaliseRecordings))
    End Sub

End Class
