Imports System.Windows

''' <summary>
''' Edits the Directory settings and its Security Groups; the changes are written by
''' DirectoryDatabase.ShowSettingsAsync when the window closes with OK.
''' </summary>
Public Class DirectorySettingsWindow

    ''' <summary>
    ''' Edits the permissions of a Security Group in place; returns True when they were changed.
    ''' </summary>
    Public Delegate Function EditPermissionDelegate(owner As Window, securityGroup As SecurityGroupViewModel) As Boolean

    ''' <summary>
    ''' This delegate is optional. When it is Nothing, the Loaded handler disables the Edit
    ''' Permissions button and the click handler returns at once.
    ''' </summary>
    Public Property EditPermissionsDelegate As EditPermissionDelegate

    Private _ViewModel As DirectorySettingsViewModel
    Public Property ViewModel As DirectorySettingsViewModel
        Get
            Return _ViewModel
        End Get
        Set(value As DirectorySettingsViewModel)
            _ViewModel = value
            DataContext = value
        End Set
    End Property

    Private ReadOnly Property SelectedGroup As SecurityGroupViewModel
        Get
            ' Nothing when no item is selected, or when the selection is not a
            ' SecurityGroupViewModel; each handler returns early on that.
            Return TryCast(SecurityGroupsListBox.SelectedItem, SecurityGroupViewModel)
        End Get
    End Property

    Private Sub AddGroupButton_Click(sender As Object, e As RoutedEventArgs) Handles AddGroupButton.Click
        Dim name As String = "New Security Group"
        ' A cancelled box or a blank name adds nothing. The name is trimmed, and the new group is
        ' marked IsNew with an empty permissions list.
        If GoodInputbox.Show(Me, "What do you want to call the new Security Group?", name, name, "Add Security Group", Nothing) AndAlso Not String.IsNullOrWhiteSpace(name) Then
            ViewModel.SecurityGroups.Add(New SecurityGroupViewModel(New SecurityGroup With {.Description = name.Trim}) With {.IsNew = True, .GroupPermissions = New PermissionsList})
        End If
    End Sub

    Private Sub RenameGroupButton_Click(sender As Object, e As RoutedEventArgs) Handles RenameGroupButton.Click
        Dim group = SelectedGroup
        If group Is Nothing Then Return
        Dim name As String = group.Model.Description
        If GoodInputbox.Show(Me, "What do you want to rename the Security Group to?", name, name, "Rename Security Group", Nothing) AndAlso Not String.IsNullOrWhiteSpace(name) Then
            group.Model.Description = name.Trim
            ' IsEdited marks the group for saving. Items.Refresh redraws the list so that the
            ' changed Description shows.
            group.IsEdited = True
            SecurityGroupsListBox.Items.Refresh()
        End If
    End Sub

    Private Sub DeleteGroupButton_Click(sender As Object, e As RoutedEventArgs) Handles DeleteGroupButton.Click
        Dim group = SelectedGroup
        If group Is Nothing Then Return
        ' A group that still has members, as counted when the group was read, cannot be deleted.
        If group.MemberCount > 0 Then
            MessageBox.Show($"The Security Group '{group.Model.Description}' cannot be deleted while it has members.", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If
        If MessageBox.Show($"Do you want to delete the Security Group '{group.Model.Description}' ?", GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes Then Return
        group.IsDeleted = True
        ViewModel.SecurityGroups.Remove(group)
        ' A group added in this session simply disappears. An existing one goes to
        ' DeletedSecurityGroups so that its removal can be written when the settings are saved.
        If Not group.IsNew Then ViewModel.DeletedSecurityGroups.Add(group)
    End Sub

    Private Sub EditPermissionsButton_Click(sender As Object, e As RoutedEventArgs) Handles EditPermissionsButton.Click
        Dim group = SelectedGroup
        If group Is Nothing OrElse EditPermissionsDelegate Is Nothing Then Return
        ' Gives the delegate a list to edit in place when the group has none yet.
        If group.GroupPermissions Is Nothing Then group.GroupPermissions = New PermissionsList
        ' The settings are marked edited only when the delegate reports a change.
        If EditPermissionsDelegate(Me, group) Then ViewModel.IsEdited = True
    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        DialogResult = True
    End Sub

    Private Sub DirectorySettingsWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Sets WPF's Language from the current culture, so bound dates and numbers format in the
        ' user's culture instead of WPF's default en-US.
        Language = Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
        EditPermissionsButton.IsEnabled = EditPermissionsDelegate IsNot Nothing
    End Sub

End Class
