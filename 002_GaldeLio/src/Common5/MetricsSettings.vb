' Loads the metrics configuration from the registry into one object whose properties raise
' PropertyChanged only when a value actually changes. The constructor fixes whether machine-wide
' settings are forced and then calls ReloadSettings. ReloadSettings picks HKEY_LOCAL_MACHINE or
' HKEY_CURRENT_USER and reads the prefix, user level, user id and enabled state from it. On first
' run it creates a persistent user id. ShowBasicSettings opens the settings dialog, which edits
' the enabled flag on this same object.
Imports System.ComponentModel

Namespace Common5
Public Class MetricsSettings
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Only change-checked setters call this, so bound views refresh only on a real change.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged


    Private _UserLevel As UserLevelEnum
    Public Property UserLevel As UserLevelEnum
        Get
            Return _UserLevel
        End Get
        Private Set(value As UserLevelEnum)
            ' Private setter, so the level can only come from ReloadSettings.
            If _UserLevel.Equals(value) = False Then
                _UserLevel = value
                NotifyPropertyChanged("UserLevel")
            End If
        End Set
    End Property
    Public Enum UserLevelEnum
        [Default] = 0 'Basic Information
        InternalTester = 64
        ExternalTester = 256
        Developer = 8192
    End Enum

    ''' <summary>
    ''' Assigned once in the constructor and never changed afterwards.
    ''' </summary>
    Private _IsLocalMachineSettingForced As Boolean
    Friend ReadOnly Property IsLocalMachineSettingForced As Boolean
        Get
            Return _IsLocalMachineSettingForced
        End Get
    End Property

    Private _IsLocalMachineSetting As Boolean
    Friend Property IsLocalMachineSetting As Boolean
        Get
            Return _IsLocalMachineSetting
        End Get
        Private Set(value As Boolean)
            If _IsLocalMachineSetting.Equals(value) = False Then
                _IsLocalMachineSetting = value
                NotifyPropertyChanged("IsLocalMachineSetting")
            End If
        End Set
    End Property

    Private _UserIdPrefix As String
    ''' <summary>
    ''' An optional User ID prefix that can be used
    ''' </summary>
    Public Property UserIdPrefix As String
        Get
            Return _UserIdPrefix
        End Get
        Set(value As String)
            ' While the field is Nothing, any assignment goes through and notifies, even when the
            ' new value is also Nothing.
            If _UserIdPrefix Is Nothing OrElse _UserIdPrefix.Equals(value) = False Then
                _UserIdPrefix = value
                NotifyPropertyChanged("UserIdPrefix")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A fresh GUID per instance, so unlike UserId it is not kept across runs or reloads.
    ''' </summary>
    Private _SessionId As String = Guid.NewGuid.ToString()
    ReadOnly Property SessionId As String
        Get
            Return _SessionId
        End Get
    End Property


    Private _UserId As String
    ''' <summary>
    ''' The UserId used when using the various Tracking components
    ''' </summary>
    Public Property UserId As String
        Get
            Return _UserId
        End Get
        Private Set(value As String)
            ' Same Nothing rule as UserIdPrefix: the first assignment always notifies.
            If _UserId Is Nothing OrElse _UserId.Equals(value) = False Then
                _UserId = value
                NotifyPropertyChanged("UserId")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts as Assumed (-1) until ReloadSettings reads the registry value.
    ''' </summary>
    Private _IsEnabled As IsEnabledEnum = IsEnabledEnum.Assumed
    Public Property IsEnabled As IsEnabledEnum
        Get
            Return _IsEnabled
        End Get
        Friend Set(value As IsEnabledEnum)
            If _IsEnabled.Equals(value) = False Then
                _IsEnabled = value
                NotifyPropertyChanged("IsEnabled")
            End If
        End Set
    End Property
    Public Enum IsEnabledEnum
        Assumed = -1
        Disabled = 0
        Enabled = 1
    End Enum

    ''' <summary>
    ''' Calling ReloadSettings here means every property is populated before the constructor
    ''' returns.
    ''' </summary>
    Friend Sub New(ByVal forceLocalMachineSettings As Boolean)
        'Setup as a value
        'This value will not be changed for the life of this object
        _IsLocalMachineSettingForced = forceLocalMachineSettings
        ReloadSettings()

    End Sub
    Public Sub ReloadSettings()
        ' Or evaluates both operands, so KeyExists is called even when the machine setting is
        ' forced. The HKLM key merely existing is enough to switch every read to the machine hive.
        If IsLocalMachineSettingForced Or BRRegistry.KeyExists(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, "SOFTWARE\GaldeLio\Metrics") = BRRegistry.KeyExistsReturnCode.Exists Then
            IsLocalMachineSetting = True
        Else
            IsLocalMachineSetting = False
        End If

        Dim registryHive As BRRegistry.HiveConstants
        If IsLocalMachineSetting Then
            registryHive = BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE
        Else
            registryHive = BRRegistry.HiveConstants.HKEY_CURRENT_USER
        End If

        UserIdPrefix = BRRegistry.ReadString(registryHive, "SOFTWARE\GaldeLio\Metrics", "UserIdPrefix", "")

        ' The stored DWord is kept as read, so a number that matches no enum member passes through
        ' unchanged.
        UserLevel = BRRegistry.ReadDWord(registryHive, "SOFTWARE\GaldeLio\Metrics", "UserLevel", UserLevelEnum.Default)

        Dim tempUserId As String
        'Read the UserId
        tempUserId = BRRegistry.ReadString(registryHive, "SOFTWARE\GaldeLio\Metrics", "UserId", "")
        ' The generated id is written back to the chosen hive, so later reloads and runs reuse it
        ' instead of minting a new one each time.
        If String.IsNullOrEmpty(tempUserId) Then
            tempUserId = Guid.NewGuid.ToString
            BRRegistry.WriteString(registryHive, "SOFTWARE\GaldeLio\Metrics", "UserId", tempUserId, "")
        End If

        'Need to get the UserName, but has to be tested for the Prefix first
        'This will allow a UserNamePrefix to be set in the Defaults to keep multiple people from tracking together
        Dim tempUserNamePrefix As String
        ' The prefix is applied only to the in-memory UserId and is never stored, so the registry
        ' keeps the bare GUID and reloading does not stack prefixes.
        tempUserNamePrefix = UserIdPrefix
        'Replace magic strings
        tempUserNamePrefix = tempUserNamePrefix.Replace("{USERNAME}", Environment.UserName)
        tempUserNamePrefix = tempUserNamePrefix.Replace("{USERDOMAINNAME}", Environment.UserDomainName)
        tempUserNamePrefix = tempUserNamePrefix.Replace("{MACHINENAME}", Environment.MachineName)

        ' Example: a prefix of "{MACHINENAME}" on a machine named PC01 gives a UserId of
        ' "PC01.<guid>". An empty prefix leaves the GUID bare.
        If tempUserNamePrefix > "" Then
            'Means the Prefix was set, so prefix the UserId with it and the dot separator
            tempUserId = tempUserNamePrefix & "." & tempUserId
        End If

        ' Finally, make sure everyone using the settings is using the same UserId
        UserId = tempUserId

        ' A missing value falls back to the Assumed default (-1).
        IsEnabled = BRRegistry.ReadDWord(registryHive, "SOFTWARE\GaldeLio\Metrics", "IsEnabled", CInt(IsEnabledEnum.Assumed))
    End Sub

    Public ReadOnly Property ShowBasicSettingsCommand As Prism.Commands.DelegateCommand = New Prism.Commands.DelegateCommand(AddressOf ShowBasicSettings)
    Public Function ShowBasicSettings() As Boolean
        Dim tempWin As New MetricsSettingsWindow
        ' ShowDialog returns a nullable Boolean, so a Nothing result is reported as False.
        Return If(tempWin.ShowDialog, False)
    End Function
End Class
End Namespace
