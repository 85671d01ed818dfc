' Holds the directory's global options as a data contract whose setters raise PropertyChanged for
' binding. The options are the company name, automatic user adding, password and login rules,
' security groups, multi-factor flags and LDAP connection details. Every setter compares the new
' value with the stored one and only assigns and notifies on a change. Field initializers apply
' only to instances made with New. The data contract serializer does not run them, so a member
' missing from incoming data keeps its type default.
Imports System.ComponentModel
Imports System.Runtime.Serialization

<DataContract()>
Public Class DirectorySettings
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    <DataMember()>
    Public Property CompanyName As String
        Get
            Return _CompanyName
        End Get
        Set(value As String)
            ' When the stored value is Nothing, the change is always applied and notified, even if
            ' the new value is Nothing too. Otherwise String.Equals compares ordinally and
            ' case-sensitively, so "abc" to "ABC" counts as a change.
            If _CompanyName Is Nothing OrElse Not _CompanyName.Equals(value) Then
                _CompanyName = value
                NotifyPropertyChanged("CompanyName")
            End If
        End Set
    End Property
    Dim _CompanyName As String = ""

    <DataMember()>
    Public Property AutomaticallyAddUsers As Boolean 'when certain users succeed at authentication to the directory
        Get
            Return _AutomaticallyAddUsers
        End Get
        Set(value As Boolean)
            If Not _AutomaticallyAddUsers.Equals(value) Then
                _AutomaticallyAddUsers = value
                NotifyPropertyChanged("AutomaticallyAddUsers")
            End If
        End Set
    End Property
    Dim _AutomaticallyAddUsers As Boolean = True 'when certain users succeed at authentication to the directory

    <DataMember()>
    Public Property AllowBlankPasswords As Boolean
        Get
            Return _AllowBlankPasswords
        End Get
        Set(value As Boolean)
            If Not _AllowBlankPasswords.Equals(value) Then
                _AllowBlankPasswords = value
                NotifyPropertyChanged("AllowBlankPasswords")
            End If
        End Set
    End Property
    Dim _AllowBlankPasswords As Boolean = True

    <DataMember()>
    Public Property AllowLoginViaEmailAddress As Boolean
        Get
            Return _AllowLoginViaEmailAddress
        End Get
        Set(value As Boolean)
            If Not _AllowLoginViaEmailAddress.Equals(value) Then
                _AllowLoginViaEmailAddress = value
                NotifyPropertyChanged("AllowLoginViaEmailAddress")
            End If
        End Set
    End Property
    Dim _AllowLoginViaEmailAddress As Boolean = False

    <DataMember()>
    Public Property SecurityGroups As List(Of SecurityGroup)
        Get
            Return _SecurityGroups
        End Get
        Set(value As List(Of SecurityGroup))
            ' List.Equals compares references. Assigning a different list holding the same groups
            ' still notifies, while adding items to the current list raises nothing here.
            If _SecurityGroups Is Nothing OrElse Not _SecurityGroups.Equals(value) Then
                _SecurityGroups = value
                NotifyPropertyChanged("SecurityGroups")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Starts as an empty list, so a New instance never returns Nothing here.
    ''' </summary>
    Dim _SecurityGroups As New List(Of SecurityGroup)

    ''' <summary>
    ''' The property and its notification use the name IsMFAEnabled while the field is _EnableMFA.
    ''' The attribute sits on the property, so the serialized name is IsMFAEnabled.
    ''' </summary>
    <DataMember()>
    Public Property IsMFAEnabled As Boolean
        Get
            Return _EnableMFA
        End Get
        Set(value As Boolean)
            If Not _EnableMFA.Equals(value) Then
                _EnableMFA = value
                NotifyPropertyChanged("IsMFAEnabled")
            End If
        End Set
    End Property
    Dim _EnableMFA As Boolean

    ''' <summary>
    ''' The serialized and notified name is IsMFAEnabledLocalAuth, not the name of its backing
    ''' field.
    ''' </summary>
    <DataMember()>
    Public Property IsMFAEnabledLocalAuth As Boolean
        Get
            Return _EnforceMFAForLocalAuth
        End Get
        Set(value As Boolean)
            If Not _EnforceMFAForLocalAuth.Equals(value) Then
                _EnforceMFAForLocalAuth = value
                NotifyPropertyChanged("IsMFAEnabledLocalAuth")
            End If
        End Set
    End Property
    Dim _EnforceMFAForLocalAuth As Boolean

    ''' <summary>
    ''' The serialized and notified name is IsMFAEnabledRemoteAuth, not the name of its backing
    ''' field.
    ''' </summary>
    <DataMember()>
    Public Property IsMFAEnabledRemoteAuth As Boolean
        Get
            Return _EnforceMFAForRemoteAuth
        End Get
        Set(value As Boolean)
            If Not _EnforceMFAForRemoteAuth.Equals(value) Then
                _EnforceMFAForRemoteAuth = value
                NotifyPropertyChanged("IsMFAEnabledRemoteAuth")
            End If
        End Set
    End Property
    Dim _EnforceMFAForRemoteAuth As Boolean

    Public Property IsLDAPEnabled As Boolean
        Get
            Return _IsLDAPEnabled
        End Get
        Set(value As Boolean)
            If Not _IsLDAPEnabled.Equals(value) Then
                _IsLDAPEnabled = value
                NotifyPropertyChanged("IsLDAPEnabled")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The attribute is on the field, so this value is serialized under the name _IsLDAPEnabled and
    ''' the property is not a data member.
    ''' </summary>
    <DataMember()>
    Dim _IsLDAPEnabled As Boolean

    <DataMember()>
    Public Property LDAPHost As String
        Get
            Return _LDAPHost
        End Get
        Set(value As String)
            ' LDAPHost starts as Nothing, so the first assignment always notifies.
            If _LDAPHost Is Nothing OrElse Not _LDAPHost.Equals(value) Then
                _LDAPHost = value
                NotifyPropertyChanged("LDAPHost")
            End If
        End Set
    End Property
    Dim _LDAPHost As String

    <DataMember()>
    Public Property LDAPPort As Integer
        Get
            Return _LDAPPort
        End Get
        Set(value As Integer)
            If Not _LDAPPort.Equals(value) Then
                _LDAPPort = value
                NotifyPropertyChanged("LDAPPort")
            End If
        End Set
    End Property
    ''' <summary>
    ''' 389 applies only to instances made with New. Deserialized data without LDAPPort leaves it at
    ''' 0.
    ''' </summary>
    Dim _LDAPPort As Integer = 389

    Public Property LDAPRoot As String
        Get
            Return _LDAPRoot
        End Get
        Set(value As String)
            If _LDAPRoot Is Nothing OrElse Not _LDAPRoot.Equals(value) Then
                _LDAPRoot = value
                NotifyPropertyChanged("LDAPRoot")
            End If
        End Set
    End Property
    ''' <summary>
    ''' As with _IsLDAPEnabled, the serialized name is the field name _LDAPRoot.
    ''' </summary>
    <DataMember()>
    Dim _LDAPRoot As String
End Class
