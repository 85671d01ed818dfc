''' <summary>
''' Stores view preferences for the editor: whether descriptions and timings are shown, whether full
''' edit opens on load, and whether focus moves to the media content. Setters notify through the
''' inherited NotifyPropertyChanged only on change. GetPreferenceMetrics reports all four flags.
''' </summary>
Public Class SmoothEditPreferences : Inherits PreferencesBase
    Private _ShowDescriptions As Boolean = True
    Public Property ShowDescriptions As Boolean
        Get
            Return _ShowDescriptions
        End Get
        Set(value As Boolean)
            If Not _ShowDescriptions.Equals(value) Then
                _ShowDescriptions = value
                NotifyPropertyChanged("ShowDescriptions")
            End If
        End Set
    End Property
    Private _ShowTimings As Boolean = True
    Public Property ShowTimings As Boolean
        Get
            Return _ShowTimings
        End Get
        Set(value As Boolean)
            If Not _ShowTimings.Equals(value) Then
                _ShowTimings = value
                NotifyPropertyChanged("ShowTimings")
            End If
        End Set
    End Property
    Private _OpenFullEditOnLoad As Boolean = True
    Public Property OpenFullEditOnLoad As Boolean
        Get
            Return _OpenFullEditOnLoad
        End Get
        Set(value As Boolean)
            If Not _OpenFullEditOnLoad.Equals(value) Then
                _OpenFullEditOnLoad = value
                NotifyPropertyChanged("OpenFullEditOnLoad")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Has no initializer, so it starts False, while the other three flags start True.
    ''' </summary>
    Private _SetFocusToMediaContentOnLoad As Boolean
    Public Property SetFocusToMediaContentOnLoad As Boolean
        Get
            Return _SetFocusToMediaContentOnLoad
        End Get
        Set(value As Boolean)
            If Not _SetFocusToMediaContentOnLoad.Equals(value) Then
                _SetFocusToMediaContentOnLoad = value
                NotifyPropertyChanged("SetFocusToMediaContentOnLoad")
            End If
        End Set
    End Property

    ''' <summary>
    ''' CDbl turns True into -1 and False into 0. Add throws if one of these keys is already in the
    ''' dictionary, so each call needs a dictionary without them.
    ''' </summary>
    Public Overrides Sub GetPreferenceMetrics(props As Dictionary(Of String, String), metrics As Dictionary(Of String, Double))
        metrics.Add("openFullEditOnLoad", CDbl(OpenFullEditOnLoad))
        metrics.Add("setFocusToMediaContentOnLoad", CDbl(SetFocusToMediaContentOnLoad))
        metrics.Add("showDescriptions", CDbl(ShowDescriptions))
        metrics.Add("showTimings", CDbl(ShowTimings))
    End Sub

End Class
