''' <summary>
''' The segue editor tile's preferences: whether the segue's items show their waveforms (read from
''' their peak files as a segue is displayed).
''' </summary>
Public Class SegEditTilePreferences
    Inherits TilePreferencesBase

    Private _ShowWaveforms As Boolean = True
    Public Property ShowWaveforms As Boolean
        Get
            Return _ShowWaveforms
        End Get
        Set(value As Boolean)
            If Not _ShowWaveforms.Equals(value) Then
                _ShowWaveforms = value
                NotifyPropertyChanged("ShowWaveforms")
            End If
        End Set
    End Property

    Public Overrides Sub GetPreferenceMetrics(props As Dictionary(Of String, String), metrics As Dictionary(Of String, Double))
        metrics.Add("showWaveforms", CDbl(ShowWaveforms))
    End Sub

End Class
