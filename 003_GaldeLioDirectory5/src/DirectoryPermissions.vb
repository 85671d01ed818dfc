' Holds the directory area's five permission switches as bindable Boolean properties and copies
' them from and back to a PermissionsList. Setter cascades keep the switches consistent. Turning
' CanEditDirectorySettings on also turns on contact editing, user editing and user history.
' Turning CanEditContacts off turns CanEditUsers off, and that in turn turns CanEditUsersAnywhere
' off. Each setter assigns and raises PropertyChanged only when the value really changes. A
' cascaded change notifies before the property that caused it does.
Imports System.ComponentModel

Public Class DirectoryPermissions
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Sub New()

    End Sub

    ''' <summary>
    ''' These numbers are the permission ids paired with DirectoryDatabase.DIRECTORY_APPAREA_ID in
    ''' both sync methods, so changing one points its property at a different stored permission.
    ''' </summary>
    Friend Enum PermissionIdsEnum
        'Special permissions
        CanEditDirectorySettings = 1
        CanEditContacts = 2
        CanEditUsers = 3
        CanEditUsersAnywhere = 4
        CanViewUserHistory = 9
    End Enum

    Property CanEditDirectorySettings As Boolean
        Get
            Return _CanEditDirectorySettings
        End Get
        Set(value As Boolean)
            If Not _CanEditDirectorySettings.Equals(value) Then
                _CanEditDirectorySettings = value
                ' The cascade runs only on a change to true. Turning this off leaves the dependent
                ' permissions as they are.
                If _CanEditDirectorySettings Then 'if CanEditDirectorySettings is now true, grant the dependent permissions too
                    CanEditContacts = True
                    CanEditUsers = True
                    CanViewUserHistory = True
                End If
                ' This notification comes after the dependent setters have raised theirs.
                NotifyPropertyChanged("CanEditDirectorySettings")
            End If
        End Set
    End Property
    Dim _CanEditDirectorySettings As Boolean = True

    Property CanEditContacts As Boolean
        Get
            Return _CanEditContacts
        End Get
        Set(value As Boolean)
            If Not _CanEditContacts.Equals(value) Then
                _CanEditContacts = value
                ' Reads the value just stored. False here chains through CanEditUsers, whose
                ' setter also clears CanEditUsersAnywhere.
                If Not CanEditContacts Then CanEditUsers = False
                NotifyPropertyChanged("CanEditContacts")
            End If
        End Set
    End Property
    Dim _CanEditContacts As Boolean = True

    Property CanEditUsers As Boolean
        Get
            Return _CanEditUsers
        End Get
        Set(value As Boolean)
            If Not _CanEditUsers.Equals(value) Then
                _CanEditUsers = value
                ' Clearing this also clears CanEditUsersAnywhere. Setting it to true leaves
                ' CanEditUsersAnywhere unchanged.
                If Not CanEditUsers Then CanEditUsersAnywhere = False
                NotifyPropertyChanged("CanEditUsers")
            End If
        End Set
    End Property
    Dim _CanEditUsers As Boolean = True

    Property CanEditUsersAnywhere As Boolean
        Get
            Return _CanEditUsersAnywhere
        End Get
        Set(value As Boolean)
            If Not _CanEditUsersAnywhere.Equals(value) Then
                _CanEditUsersAnywhere = value
                NotifyPropertyChanged("CanEditUsersAnywhere")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The field defaults match the last arguments passed in SyncFromPermissions and
    ''' SyncToPermissions: every switch is true except CanEditUsersAnywhere.
    ''' </summary>
    Dim _CanEditUsersAnywhere As Boolean = False

    Property CanViewUserHistory As Boolean
        Get
            Return _CanViewUserHistory
        End Get
        Set(value As Boolean)
            If Not _CanViewUserHistory.Equals(value) Then
                _CanViewUserHistory = value
                NotifyPropertyChanged("CanViewUserHistory")
            End If
        End Set
    End Property
    Dim _CanViewUserHistory As Boolean = True

    ''' <summary>
    ''' Each property is assigned after every property that can cascade into it, so the stored
    ''' values win in the end. For example, stored settings true with contacts false first sets
    ''' contacts to true, then back to false on the next line. That also clears CanEditUsers until
    ''' its own line assigns its stored value. A Nothing list leaves every switch unchanged.
    ''' </summary>
    Public Sub SyncFromPermissions(permissions As PermissionsList)
        If permissions IsNot Nothing Then
            CanEditDirectorySettings = permissions.GetPermissionData(Of Boolean)(DirectoryDatabase.DIRECTORY_APPAREA_ID, PermissionIdsEnum.CanEditDirectorySettings, True)
            CanEditContacts = permissions.GetPermissionData(Of Boolean)(DirectoryDatabase.DIRECTORY_APPAREA_ID, PermissionIdsEnum.CanEditContacts, True)
            CanEditUsers = permissions.GetPermissionData(Of Boolean)(DirectoryDatabase.DIRECTORY_APPAREA_ID, PermissionIdsEnum.CanEditUsers, True)
            CanEditUsersAnywhere = permissions.GetPermissionData(Of Boolean)(DirectoryDatabase.DIRECTORY_APPAREA_ID, PermissionIdsEnum.CanEditUsersAnywhere, False)
            CanViewUserHistory = permissions.GetPermissionData(Of Boolean)(DirectoryDatabase.DIRECTORY_APPAREA_ID, PermissionIdsEnum.CanViewUserHistory, True)
        End If
    End Sub

    ''' <summary>
    ''' Each switch is written as its CStr text, "True" or "False". The last argument is the text of
    ''' that switch's field default. A Nothing list writes nothing.
    ''' </summary>
    Public Sub SyncToPermissions(permissions As PermissionsList)
        If permissions IsNot Nothing Then
            permissions.SetPermissionData(DirectoryDatabase.DIRECTORY_APPAREA_ID, DirectoryPermissions.PermissionIdsEnum.CanEditDirectorySettings, CStr(CanEditDirectorySettings), CStr(True))
            permissions.SetPermissionData(DirectoryDatabase.DIRECTORY_APPAREA_ID, DirectoryPermissions.PermissionIdsEnum.CanEditContacts, CStr(CanEditContacts), CStr(True))
            permissions.SetPermissionData(DirectoryDatabase.DIRECTORY_APPAREA_ID, DirectoryPermissions.PermissionIdsEnum.CanEditUsers, CStr(CanEditUsers), CStr(True))
            permissions.SetPermissionData(DirectoryDatabase.DIRECTORY_APPAREA_ID, DirectoryPermissions.PermissionIdsEnum.CanEditUsersAnywhere, CStr(CanEditUsersAnywhere), CStr(False))
            permissions.SetPermissionData(DirectoryDatabase.DIRECTORY_APPAREA_ID, DirectoryPermissions.PermissionIdsEnum.CanViewUserHistory, CStr(CanViewUserHistory), CStr(True))
        End If
    End Sub
End Class
