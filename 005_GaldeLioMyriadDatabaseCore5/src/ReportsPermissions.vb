' Holds the play-log report permission and copies it to and from a PermissionsList under a fixed
' area ID and permission ID.
Imports GaldeLio.Directory5

Public Class ReportsPermissions
    Inherits MyriadPermissionsBase

    Friend Const APP_AREA_ID As Integer = 2005

    Friend Enum PermissionIdsEnum As Integer
        CanRunPlayLogReports = 5
    End Enum

    Private _CanRunPlayLogReports As Boolean = True
    Public Property CanRunPlayLogReports() As Boolean
        Get
            Return _CanRunPlayLogReports
        End Get
        Set(ByVal value As Boolean)
            If Not _CanRunPlayLogReports.Equals(value) Then
                _CanRunPlayLogReports = value
                NotifyPropertyChanged("CanRunPlayLogReports")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Assigning through the property raises a change notification only when the stored value
    ''' differs from the current one.
    ''' </summary>
    Friend Overrides Sub SyncFromPermissions(ByVal permissions As PermissionsList)
        CanRunPlayLogReports = permissions.GetPermissionData(Of Boolean)(APP_AREA_ID, PermissionIdsEnum.CanRunPlayLogReports, True)
    End Sub

    Friend Overrides Sub SyncToPermissions(ByVal permissions As PermissionsList)
        permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.CanRunPlayLogReports, CanRunPlayLogReports, True)
    End Sub

End Class
