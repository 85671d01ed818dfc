''' <summary>
''' FilteredContact is one row of a filtered contact list, with change notification on each property
''' so bound views update. Its full constructor derives AllowLogin from whether a login name is
''' present. SecurityGroupDescription is exposed only while AllowLogin is true. FilterContactsParams
''' is a plain holder for the filter inputs: a selected category node, search text and a users-only
''' flag. It raises no notifications.
''' </summary>
<DebuggerDisplay("Ref={Reference}, Name='{Name}'")>
Public Class FilteredContact
    Implements ComponentModel.INotifyPropertyChanged
    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
    End Sub

    Private _Reference As Integer
    Public Property Reference As Integer
        Get
            Return _Reference
        End Get

        Set(value As Integer)
            If Not _Reference.Equals(value) Then
                _Reference = value
                NotifyPropertyChanged("Reference")
            End If
        End Set
    End Property

    Private _Name As String
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            ' The Is Nothing test lets the first assignment through even when the new value is
            ' also Nothing.
            If _Name Is Nothing OrElse Not _Name.Equals(value) Then
                _Name = value
                NotifyPropertyChanged("Name")
            End If
        End Set
    End Property

    Private _LoginName As String
    Public Property LoginName As String
        Get
            Return _LoginName
        End Get
        Set(value As String)
            If _LoginName Is Nothing OrElse Not _LoginName.Equals(value) Then
                _LoginName = value
                NotifyPropertyChanged("LoginName")
            End If
        End Set
    End Property

    Private _CategoryDescription As String
    Public Property CategoryDescription As String
        Get
            Return _CategoryDescription
        End Get
        Set(value As String)
            If _CategoryDescription Is Nothing OrElse Not _CategoryDescription.Equals(value) Then
                _CategoryDescription = value
                NotifyPropertyChanged("CategoryDescription")
            End If
        End Set
    End Property

    Private _SecurityGroupDescription As String
    Public Property SecurityGroupDescription As String
        Get
            ' The stored group is kept while hidden, so setting AllowLogin to True later exposes
            ' it again. Setting AllowLogin raises no notification for this property.
            If AllowLogin Then Return _SecurityGroupDescription Else Return Nothing
        End Get
        Set(value As String)
            If _SecurityGroupDescription Is Nothing OrElse Not _SecurityGroupDescription.Equals(value) Then
                _SecurityGroupDescription = value
                NotifyPropertyChanged("SecurityGroupDescription")
            End If
        End Set
    End Property

    Private _AllowLogin As Boolean
    Public Property AllowLogin As Boolean
        Get
            Return _AllowLogin
        End Get
        Set(value As Boolean)
            If Not _AllowLogin.Equals(value) Then
                _AllowLogin = value
                NotifyPropertyChanged("AllowLogin")
            End If
        End Set
    End Property

    Private _LoginDisabled As Boolean
    Public Property LoginDisabled As Boolean
        Get
            Return _LoginDisabled
        End Get
        Set(value As Boolean)
            If Not _LoginDisabled.Equals(value) Then
                _LoginDisabled = value
                NotifyPropertyChanged("LoginDisabled")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Leaves every string as Nothing and both flags False until the properties are set.
    ''' </summary>
    Sub New()
    End Sub

    Sub New(ref As Integer, contactName As String, contactLoginName As String, contactCategoryDescription As String, contactSecurityGroupDescription As String, contactLoginDisabled As Boolean)
        Reference = ref
        Name = contactName
        LoginName = contactLoginName
        CategoryDescription = contactCategoryDescription
        ' The group is stored before AllowLogin is known; the getter, not this assignment, does
        ' the filtering.
        SecurityGroupDescription = contactSecurityGroupDescription
        ' An empty, Nothing or whitespace-only login name gives False, while any name with visible
        ' characters, such as "admin", gives True.
        AllowLogin = Not String.IsNullOrWhiteSpace(contactLoginName)
        LoginDisabled = contactLoginDisabled
    End Sub
End Class

''' <summary>
''' Setters assign directly with no change check or notification, so a view bound to these values
''' will not see later changes.
''' </summary>
Public Class FilterContactsParams

    Dim _SelectedCategory As Category
    Property SelectedCategory As Category
        Get
            Return _SelectedCategory
        End Get
        Set(value As Category)
            _SelectedCategory = value
        End Set
    End Property

    Dim _SearchText As String
    Property SearchText As String
        Get
            Return _SearchText
        End Get
        Set(value As String)
            _SearchText = value
        End Set
    End Property

    Dim _OnlyShowUsers As Boolean
    Property OnlyShowUsers As Boolean
        Get
            Return _OnlyShowUsers
        End Get
        Set(value As Boolean)
            _OnlyShowUsers = value
        End Set
    End Property

End Class
