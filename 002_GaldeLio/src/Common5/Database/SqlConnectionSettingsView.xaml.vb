Namespace Common5
''' <summary>Edits a SqlConnectionSettings: server, authentication, user name and password.</summary>
Public Class SqlConnectionSettingsView

    Public Sub New()
        InitializeComponent()
        AuthenticationComboBox.ItemsSource = [Enum].GetValues(GetType(SqlConnectionSettings.AuthenticationModeEnum))
    End Sub

    ''' <summary>The settings being edited (the view's data context).</summary>
    Public Property Settings As SqlConnectionSettings
        Get
            Return TryCast(DataContext, SqlConnectionSettings)
        End Get
        Set(value As SqlConnectionSettings)
            DataContext = value
        End Set
    End Property
End Class
End Namespace
