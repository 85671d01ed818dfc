' Part of a data-contract settings class that raises change notifications and records when
' settings were last summarised. The time is written as round-trip "o" text through the
' two-argument indexer and parsed back as UTC.
Imports GaldeLio.MyriadDatabaseCore5.Stations.Settings
Imports GaldeLio.Licensing5
Imports System.Runtime.Serialization
Imports System.ComponentModel
Imports System.Collections.ObjectModel

<DataContract>
Partial Public Class StationSettings
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Const MAX_OCP_PORT_NUMBER As Integer = 20
    Private _MyriadItemTypeDetails As ObservableCollection(Of MyriadItemTypeDetailsClass)
    Private _Connections As ObservableCollection(Of GaldeLio.MyriadDatabaseCore5.Stations.Settings.Connections.SettingsBase)
    Private _NowPlaying As NowPlayingSettings
    Private _MainLogs As LogFilesLocation
    Private _AdvertLogs As LogFilesLocation
    Private _StationId As Integer
    Private _SettingsStationId As Integer
    Private _MyriadDatabase As MyriadDatabase
    Private Shared _MaxOcpPortNumber As Integer = 20

    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public ReadOnly Property LastSettingsSummarisedUtc As Date
        Get
            ' Stays Date.MinValue when the stored text is missing, blank or unparseable.
            Dim value = Date.MinValue
            Dim strValue As String = Me("LastSettingsSummarisedUtc", Nothing)
            If String.IsNullOrWhiteSpace(strValue) = False Then
                Dim d As Date
                ' RoundtripKind keeps the kind written by "o" text ending in "Z"; SpecifyKind then
                ' marks text without an offset as UTC without shifting it.
                If Date.TryParse(strValue, Nothing, System.Globalization.DateTimeStyles.RoundtripKind, d) = True Then
                    value = Date.SpecifyKind(d, DateTimeKind.Utc)
                End If
            End If
            Return value
        End Get

    End Property

    Public Sub SetLastSettingsSummarisedDate()
        ' "o" format matches the RoundtripKind parse in LastSettingsSummarisedUtc; no
        ' PropertyChanged is raised here.
        Me("LastSettingsSummarisedUtc", Nothing) = Date.UtcNow.ToString("o")
    End Sub

End Class
