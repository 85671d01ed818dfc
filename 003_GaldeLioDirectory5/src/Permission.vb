' Represents one stored permission value. It records the entity it belongs to, its application
' area and permission id, its data as text, and whether it came from a security group. Properties
' assign and raise PropertyChanged only on real changes. The constructors set values through these
' properties, so they notify too, though no listener can be attached yet.
Imports System.ComponentModel
Imports System.Runtime.Serialization

<DataContract()>
Public Class Permission
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Dim _Reference As Integer

    Sub New()
    End Sub

    ''' <summary>
    ''' Leaves EntityReference at 0 and IsInheritedFromSecurityGroup at False.
    ''' </summary>
    Sub New(appAreaId As Integer, permissionId As Integer, data As String)
        Me.AppAreaId = appAreaId
        Me.PermissionId = permissionId
        Me.Data = data
    End Sub

    ''' <summary>
    ''' Sets every data member. Data is passed through as given and may be Nothing.
    ''' </summary>
    Sub New(entityReference As Integer, appAreaId As Integer, permissionId As Integer, data As String, inheritedFromSecGroup As Boolean)
        Me.EntityReference = entityReference
        Me.AppAreaId = appAreaId
        Me.PermissionId = permissionId
        Me.Data = data
        Me.IsInheritedFromSecurityGroup = inheritedFromSecGroup
    End Sub

    <DataMember()>
    Property EntityReference As Integer
        Get
            Return _EntityReference
        End Get
        Set(value As Integer)
            ' Equal values are ignored, so assigning the same reference raises nothing.
            If Not _EntityReference.Equals(value) Then
                _EntityReference = value
                NotifyPropertyChanged("EntityReference")
            End If
        End Set
    End Property
    Dim _EntityReference As Integer

    <DataMember()>
    Property AppAreaId As Integer
        Get
            Return _AppAreaId
        End Get
        Set(value As Integer)
            If Not _AppAreaId.Equals(value) Then
                _AppAreaId = value
                NotifyPropertyChanged("AppAreaId")
            End If
        End Set
    End Property
    Dim _AppAreaId As Integer

    <DataMember()>
    Property PermissionId As Integer
        Get
            Return _PermissionId
        End Get
        Set(value As Integer)
            If Not _PermissionId.Equals(value) Then
                _PermissionId = value
                NotifyPropertyChanged("PermissionId")
            End If
        End Set
    End Property
    Dim _PermissionId As Integer

    <DataMember()>
    Public Property Data As String
        Get
            Return _Data
        End Get
        Set(value As String)
            ' Data starts as "", so assigning "" does nothing. Once Nothing is stored, the next
            ' assignment always notifies, even another Nothing.
            If _Data Is Nothing OrElse Not _Data.Equals(value) Then
                _Data = value
                NotifyPropertyChanged("Data")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The "" default applies only to instances made with New. The constructors overwrite it with
    ''' their data argument.
    ''' </summary>
    Dim _Data As String = ""

    <DataMember()>
    Property IsInheritedFromSecurityGroup As Boolean
        Get
            Return _IsInheritedFromSecurityGroup
        End Get
        Set(value As Boolean)
            If Not _IsInheritedFromSecurityGroup.Equals(value) Then
                _IsInheritedFromSecurityGroup = value
                NotifyPropertyChanged("IsInheritedFromSecurityGroup")
            End If
        End Set
    End Property
    Dim _IsInheritedFromSecurityGroup As Boolean

End Class
