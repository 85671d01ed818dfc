' Holds two independent station-connection flags, both True until synced, and copies them to and
' from a PermissionsList under one fixed area ID. Unlike the news permissions, neither setter
' touches the other flag, so the order of assignments in the sync methods does not affect the
' result.
Imports GaldeLio.Directory5

Public Class StationConnectionsPermissions
    Inherits MyriadPermissionsBase

    Friend Const APP_AREA_ID As Integer = 2007

    ''' <summary>
    ''' Permission IDs within APP_AREA_ID; each property reads and writes under the same ID, which
    ''' keeps the two sync methods symmetric.
    ''' </summary>
    Friend Enum PermissionIdsEnum As Integer
        CanStartStopEncoders = 1001
        CanUpdateNowPlayingInformation = 2001
    End Enum

    Private _CanStartStopEncoders As Boolean = True
    Public Property CanStartStopEncoders() As Boolean
        Get
            Return _CanStartStopEncoders
        End Get
        Set(ByVal value As Boolean)
            If Not _CanStartStopEncoders.Equals(value) Then
                _CanStartStopEncoders = value
                NotifyPropertyChanged("CanStartStopEncoders")
            End If
        End Set
    End Property

    Private _CanUpdateNowPlayingInformation As Boolean = True
    Public Property CanUpdateNowPlayingInformation() As Boolean
        Get
            Return _CanUpdateNowPlayingInformation
        End Get
        Set(ByVal value As Boolean)
            If Not _CanUpdateNowPlayingInformation.Equals(value) Then
                _CanUpdateNowPlayingInformation = value
                NotifyPropertyChanged("CanUpdateNowPlayingInformation")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Each assignment goes through its setter, so observers are notified only of flags whose value
    ''' actually changed.
    ''' </summary>
    Friend Overrides Sub SyncFromPermissions(ByVal permissions As PermissionsList)
        CanStartStopEncoders = permissions.GetPermissionData(Of Boolean)(APP_AREA_ID, PermissionIdsEnum.CanStartStopEncoders, True)
        CanUpdateNowPlayingInformation = permissions.GetPermissionData(Of Boolean)(APP_AREA_ID, PermissionIdsEnum.CanUpdateNowPlayingInformation, True)
    End Sub

    ''' <summary>
    ''' Writes the current values back under the same IDs that SyncFromPermissions reads.
    ''' </summary>
    Friend Overrides Sub SyncToPermissions(ByVal permissions As PermissionsList)
        permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.CanStartStopEncoders, CanStartStopEncoders, True)
        permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.CanUpdateNowPlayingInformation, CanUpdateNowPlayingInformation, True)
    End Sub

End Class
