' Holds the news-area permission flags and keeps them consistent through cascading setters. It
' also copies them between this object and a PermissionsList under one fixed area ID. Turning off
' CanUseMyriadNews clears the other three flags, turning off CanEditStories clears
' CanApproveStories, and granting CanApproveStories grants CanEditStories. Each setter raises its
' change notification only when the value really changes, and only after any cascaded setters have
' raised their own.
Imports GaldeLio.Directory5

Public Class NewsPermissions
    Inherits MyriadPermissionsBase

    ''' <summary>
    ''' Area ID passed to every PermissionsList read and write in this class; the enum values below
    ''' are the permission IDs within that area.
    ''' </summary>
    Friend Const APP_AREA_ID As Integer = 2008

    Friend Enum PermissionIdsEnum As Integer
        CanUseMyriadNews = 1
        CanEditStories = 2
        CanApproveStories = 9
        CanEditSettings = 99
    End Enum

    ''' <summary>
    ''' Starts True, like CanEditStories, while CanApproveStories and CanEditSettings start False.
    ''' </summary>
    Private _CanUseMyriadNews As Boolean = True
    Public Property CanUseMyriadNews() As Boolean
        Get
            Return _CanUseMyriadNews
        End Get
        Set(ByVal value As Boolean)
            If Not _CanUseMyriadNews.Equals(value) Then
                _CanUseMyriadNews = value
                ' Revoking access clears the dependent flags through their setters, so each of
                ' them raises its own notification; the equality guard in every setter stops the
                ' chain from looping.
                If Not _CanUseMyriadNews Then
                    CanApproveStories = False
                    CanEditStories = False
                    CanEditSettings = False
                End If
                NotifyPropertyChanged("CanUseMyriadNews")
            End If
        End Set
    End Property

    Private _CanEditStories As Boolean = True
    Public Property CanEditStories() As Boolean
        Get
            Return _CanEditStories
        End Get
        Set(ByVal value As Boolean)
            If Not _CanEditStories.Equals(value) Then
                _CanEditStories = value
                If Not _CanEditStories Then
                    CanApproveStories = False
                End If
                NotifyPropertyChanged("CanEditStories")
            End If
        End Set
    End Property

    Private _CanApproveStories As Boolean
    Public Property CanApproveStories() As Boolean
        Get
            Return _CanApproveStories
        End Get
        Set(ByVal value As Boolean)
            If Not _CanApproveStories.Equals(value) Then
                _CanApproveStories = value
                ' Approving implies editing. The rule in CanEditStories acts only on False, so the
                ' two setters never call each other back and forth.
                If _CanApproveStories Then
                    CanEditStories = True
                End If
                NotifyPropertyChanged("CanApproveStories")
            End If
        End Set
    End Property

    Private _CanEditSettings As Boolean
    Public Property CanEditSettings() As Boolean
        Get
            Return _CanEditSettings
        End Get
        Set(ByVal value As Boolean)
            If Not _CanEditSettings.Equals(value) Then
                _CanEditSettings = value
                NotifyPropertyChanged("CanEditSettings")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Assigns in declaration order through the setters, so cascades run on the way in. Example:
    ''' stored CanEditStories False and CanApproveStories True first sets CanEditStories False, then
    ''' sets CanApproveStories True, which sets CanEditStories back to True.
    ''' </summary>
    Friend Overrides Sub SyncFromPermissions(ByVal permissions As PermissionsList)
        CanUseMyriadNews = permissions.GetPermissionData(Of Boolean)(APP_AREA_ID, PermissionIdsEnum.CanUseMyriadNews, True)
        CanEditStories = permissions.GetPermissionData(Of Boolean)(APP_AREA_ID, PermissionIdsEnum.CanEditStories, True)
        CanApproveStories = permissions.GetPermissionData(Of Boolean)(APP_AREA_ID, PermissionIdsEnum.CanApproveStories, True)
        CanEditSettings = permissions.GetPermissionData(Of Boolean)(APP_AREA_ID, PermissionIdsEnum.CanEditSettings, True)
    End Sub

    Friend Overrides Sub SyncToPermissions(ByVal permissions As PermissionsList)
        permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.CanUseMyriadNews, CanUseMyriadNews, True)
        permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.CanEditStories, CanEditStories, True)
        permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.CanApproveStories, CanApproveStories, True)
        permissions.SetPermissionData(APP_AREA_ID, PermissionIdsEnum.CanEditSettings, CanEditSettings, True)
    End Sub

End Class
