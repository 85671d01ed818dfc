Imports System.ComponentModel
Imports System.Windows

Namespace Common5
Public Class MetricsSettingsWindow
    Implements INotifyPropertyChanged

    Private ReadOnly _WindowWatcher As New Metrics.WindowWatcher(Me)

    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The enum is converted to Boolean, so Enabled (1) and Assumed (-1) both check the box and
    ''' only Disabled (0) clears it.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        IsMetricsEnabled = Metrics.Settings.IsEnabled
    End Sub

    Private _IsMetricsEnabled As Boolean
    Public Property IsMetricsEnabled As Boolean
        Get
            Return _IsMetricsEnabled
        End Get
        Set(value As Boolean)
            If _IsMetricsEnabled.Equals(value) = False Then
                _IsMetricsEnabled = value
                NotifyPropertyChanged("IsMetricsEnabled")
            End If
        End Set
    End Property

    Public ReadOnly Property IsLocalMachineSetting As Boolean
        Get
            Return Metrics.Settings.IsLocalMachineSetting
        End Get
    End Property
    Public ReadOnly Property IsLocalMachineSettingForced As Boolean
        Get
            Return Metrics.Settings.IsLocalMachineSettingForced
        End Get
    End Property
    Public ReadOnly Property UserLevel As MetricsSettings.UserLevelEnum
        Get
            Return Metrics.Settings.UserLevel
        End Get
    End Property
    Public ReadOnly Property ShowUserLevel As Visibility
        Get
            ' Zero is UserLevelEnum.Default, so the level display is hidden for ordinary users.
            If Metrics.Settings.UserLevel = 0 Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If
        End Get
    End Property

    Public ReadOnly Property IsSettingEditable As Boolean
        Get
            ' Per-user settings are always editable. Settings in HKEY_LOCAL_MACHINE are editable
            ' only from an elevated process, since writing that hive normally needs administrator
            ' rights.
            If Metrics.Settings.IsLocalMachineSetting = False OrElse General.IsElevated Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        Dim tempSettings = Metrics.Settings
        ' Once the user confirms, Assumed is never kept: the result is always explicitly Enabled
        ' or Disabled.
        tempSettings.IsEnabled = If(IsMetricsEnabled, MetricsSettings.IsEnabledEnum.Enabled, MetricsSettings.IsEnabledEnum.Disabled)

        ' Writing to the hive the settings were loaded from keeps the next ReloadSettings
        ' consistent with what was just chosen.
        If tempSettings.IsLocalMachineSetting Then
            BRRegistry.WriteDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, "SOFTWARE\GaldeLio\Metrics", "IsEnabled", tempSettings.IsEnabled, -1)
        Else
            BRRegistry.WriteDWord(BRRegistry.HiveConstants.HKEY_CURRENT_USER, "SOFTWARE\GaldeLio\Metrics", "IsEnabled", tempSettings.IsEnabled, -1)
        End If
        ' This clears only the local reference. The shared Settings object stays as it is.
        tempSettings = Nothing

        ' Setting DialogResult closes the modal window and makes ShowBasicSettings return True.
        DialogResult = True
    End Sub

    Private Sub Hyperlink_RequestNavigate(sender As Object, e As System.Windows.Navigation.RequestNavigateEventArgs)
        Process.Start(New ProcessStartInfo(e.Uri.AbsoluteUri))
        ' Marking the event handled stops the Hyperlink from also trying to navigate by itself.
        e.Handled = True
    End Sub

    Private Sub ShowMoreInformationButton_Click(sender As Object, e As RoutedEventArgs) Handles ShowMoreInformationButton.Click
        ' Explains to the user why a machine-wide setting may be in force.
        Dim tempStr As String = "This application uses multiple different components to operate, and some of these might be running as special 'System' Users." + vbCrLf + vbCrLf + "Because of this, these settings must be applied to all users of the computer so that each of the components can see the same settings."
        MessageBox.Show(tempStr, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

End Class
End Namespace
