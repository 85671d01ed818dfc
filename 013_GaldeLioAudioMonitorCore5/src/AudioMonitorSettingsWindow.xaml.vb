''' <summary>
''' Edits an AudioMonitorSettings in place; the caller keeps it only when the dialog returns True.
''' </summary>
Partial Friend Class AudioMonitorSettingsWindow

    Public ReadOnly Property Settings As AudioMonitorSettings
    Public ReadOnly Property AllowSourceChange As Boolean
    ''' <summary>
    ''' Every SourceTypeEnum value, ordered by number: LineIn, RemoteTCP, ExternalMixer.
    ''' </summary>
    Public ReadOnly Property SourceTypes As Array = [Enum].GetValues(GetType(AudioMonitorSource.SourceTypeEnum))

    Public Property SilenceSeconds As Double
        Get
            Return Settings.SilenceDuration.TotalSeconds
        End Get
        Set(value As Double)
            ' Negative input is clamped to zero, so -5 stores a zero duration and reads back as 0.
            Settings.SilenceDuration = TimeSpan.FromSeconds(Math.Max(0, value))
        End Set
    End Property

    Public Sub New(settings As AudioMonitorSettings, allowSourceChange As Boolean)
        Me.Settings = settings
        Me.AllowSourceChange = allowSourceChange
        InitializeComponent()
    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        ' Setting DialogResult closes the window and makes ShowDialog return True, the only case
        ' in which ShowSettings returns the edited XML.
        DialogResult = True
    End Sub

End Class
