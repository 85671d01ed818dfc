' Wraps a SecurityGroup model for editing and adds a permissions list plus IsNew, IsEdited and
' IsDeleted flags for a settings screen. Setting Model copies the model's member count into
' MemberCount. After that, MemberCount is a separate value on the view model. Each setter raises
' PropertyChanged only when the stored value actually changes.
Imports System.ComponentModel
Imports GaldeLio.Common5

Public Class SecurityGroupViewModel
    Implements INotifyPropertyChanged


    'Thanks to MVVM Light Toolkit for this notation
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New(ByVal securitygroup As SecurityGroup)
        ' The constructor goes through the Model setter, so MemberCount is filled at construction.
        ' Passing Nothing throws, because the setter then reads MemberCount from a Nothing model.
        Me.Model = securitygroup
    End Sub

    Private _GroupPermissions As PermissionsList
    Public Property GroupPermissions() As PermissionsList
        Get
            Return Me._GroupPermissions
        End Get
        Set(ByVal value As PermissionsList)
            ' GroupPermissions is not set by the constructor and starts as Nothing.
            If Me._GroupPermissions Is Nothing OrElse Not Me._GroupPermissions.Equals(value) Then
                Me._GroupPermissions = value
                Me.NotifyPropertyChanged("GroupPermissions")
            End If
        End Set
    End Property


    Private _Model As SecurityGroup
    Public Property Model() As SecurityGroup
        Get
            Return Me._Model
        End Get
        Set(ByVal value As SecurityGroup)
            If Me._Model Is Nothing OrElse Not Me._Model.Equals(value) Then
                Me._Model = value
                ' MemberCount is updated before the "Model" notification, so any "MemberCount"
                ' notification is raised first.
                Me.MemberCount = Me._Model.MemberCount
                Me.NotifyPropertyChanged("Model")
            End If
        End Set
    End Property



    Private _IsDeleted As Boolean
    Public Property IsDeleted() As Boolean
        Get
            Return Me._IsDeleted
        End Get
        Set(ByVal value As Boolean)
            If Not Me._IsDeleted.Equals(value) Then
                Me._IsDeleted = value
                Me.NotifyPropertyChanged("IsDeleted")
            End If
        End Set
    End Property

    Private _IsNew As Boolean
    Public Property IsNew() As Boolean
        Get
            Return Me._IsNew
        End Get
        Set(ByVal value As Boolean)
            If Not Me._IsNew.Equals(value) Then
                Me._IsNew = value
                Me.NotifyPropertyChanged("IsNew")
            End If
        End Set
    End Property

    Private _IsEdited As Boolean
    Public Property IsEdited() As Boolean
        Get
            Return Me._IsEdited
        End Get
        Set(ByVal value As Boolean)
            If Not Me._IsEdited.Equals(value) Then
                Me._IsEdited = value
                Me.NotifyPropertyChanged("IsEdited")
            End If
        End Set
    End Property

    Private _MemberCount As Integer
    Public Property MemberCount() As Integer
        Get
            Return Me._MemberCount
        End Get
        Set(ByVal value As Integer)
            ' MemberCount starts at 0, so a model with 3 members sets it to 3 and notifies, while
            ' a model with 0 members leaves it unchanged and silent.
            If Not Me._MemberCount.Equals(value) Then
                Me._MemberCount = value
                Me.NotifyPropertyChanged("MemberCount")
            End If
        End Set
    End Property

End Class
