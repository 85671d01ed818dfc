Imports System.ComponentModel
Imports System.DirectoryServices.AccountManagement
Imports System.Runtime.Serialization
Imports System.Windows
Imports System.Windows.Documents

''' <summary>
''' Only members marked DataMember are serialized by DataContractSerializer, so PasswordMd5 and
''' HasOTPKey are never carried across serialization, and neither is IsEdited, which is excluded
''' explicitly. Almost every setter follows one pattern: ignore an unchanged value, store the new
''' one, set IsEdited and raise PropertyChanged. Bound views then refresh, and callers can tell that
''' the record needs saving.
''' </summary>
<DataContract()> _
Public Class Contact
    Implements INotifyPropertyChanged

#Region "Change Events"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Every setter calls this with its property name. In Visual Basic, RaiseEvent does nothing
    ''' when no handler is attached, so a contact works without any binding. Protected Friend lets
    ''' subclasses and the rest of the assembly raise notifications too.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#End Region

#Region "ToString"

    Public Overrides Function ToString() As String
        ' Gives the name alone, or the name followed by the login name in quoted brackets when
        ' login is allowed. Example: Name "Sales Desk", AllowLogin True and LoginName "sales" give
        ' "Sales Desk ('sales')". With AllowLogin False the result is just "Sales Desk", even when
        ' a login name is stored.
        Return _Name & If(_AllowLogin, " ('" & _LoginName & "')", "")
    End Function

#End Region

#Region "Data Members"

    ''' <summary>
    ''' Its setter announces changes but does not mark the record edited, unlike the descriptive
    ''' fields.
    ''' </summary>
    Private _Reference As Integer
    ''' <summary>
    ''' String fields start as empty strings. The setters still test for Nothing before calling
    ''' Equals, because a field can become Nothing through assignment or through deserialization,
    ''' which skips field initializers.
    ''' </summary>
    Private _Name As String = ""
    Private _JobTitle As String = ""
    Private _CompanyName As String = ""
    Private _Address As String = ""
    Private _Telephone1 As String = ""
    Private _Telephone2 As String = ""
    Private _Fax As String = ""
    Private _Mobile As String = ""
    Private _Notes As String = ""
    Private _Email1 As String = ""
    Private _Email2 As String = ""
    Private _Email3 As String = ""
    Private _LoginName As String = ""
    Private _PasswordMd5 As String = ""
    ''' <summary>
    ''' Nothing means no creation date is recorded.
    ''' </summary>
    Private _CreateDateUtc As DateTime?
    Private _LastModifiedDateUtc As DateTime
    ''' <summary>
    ''' Backing field of the AccessEndUtc property; Nothing means no end date is set.
    ''' </summary>
    Private _ExpiryDateUtc As DateTime?
    Private _PersonalToContact As Integer
    Private _IsSystemAccount As Boolean
    Private _EditHistory As String = ""
    ''' <summary>
    ''' The constructor fills this, so contacts created with New get distinct values unless the GUID
    ''' property overwrites one, as CloneInto does.
    ''' </summary>
    Private _GUID As Guid
    ''' <summary>
    ''' Category and SecurityGroup both start at 1. GetPrintDocumentPaginator matches Category
    ''' against each category's Reference.
    ''' </summary>
    Private _Category As Integer = 1
    Private _SecurityGroup As Integer = 1
    Private _UseSecurityGroupDefaults As Boolean = True
    Private _IsSoftwareAccount As Boolean
    Private _ExternalReference As String = ""
    Private _LoginDisabled As Boolean = False
    Private _LoginCanChangePassword As Boolean = True
    Private _LoginAllowAutoLogin As Boolean = True
    ''' <summary>
    ''' The two permission fields are kept in step. Replacing PermissionsCollection rebuilds
    ''' DirectoryPermissions from it, and CloneInto calls SyncToPermissions on the source before
    ''' copying.
    ''' </summary>
    Private _PermissionsCollection As PermissionsList = New PermissionsList()
    Private _DirectoryPermissions As DirectoryPermissions = New DirectoryPermissions()
    ''' <summary>
    ''' Dirty flag. Most setters set it, and it is cleared only by assigning False, as CloneInto
    ''' does at its end.
    ''' </summary>
    Private _IsEdited As Boolean
    Private _Website1 As String = ""
    Private _Website2 As String = ""
    Private _AllowLogin As Boolean
    Private _UseADAccountName As Boolean
    ''' <summary>
    ''' ADAccountName and LDAPUsername have no initializer, so they start as Nothing; the Is Nothing
    ''' check in their setters keeps Equals from being called on Nothing.
    ''' </summary>
    Private _ADAccountName As String
    Private _UseLDAPAuth As Boolean
    Private _LDAPUsername As String

    Public Sub New()
        ' Every new instance, including the one Clone creates, gets a fresh GUID here; CloneInto
        ' then replaces it with the source's.
        Me._GUID = System.Guid.NewGuid()
    End Sub

    <DataMember> _
    Public Property PermissionsCollection As PermissionsList
        Get
            Return _PermissionsCollection
        End Get
        Set(value As PermissionsList)
            ' The Is Nothing guard avoids calling Equals on a missing list, so when the field is
            ' Nothing any assignment counts as a change.
            If _PermissionsCollection Is Nothing OrElse
                    Not _PermissionsCollection.Equals(value) Then

                _PermissionsCollection = value

                'Sync From
                Dim newDirectoryPermissions As New DirectoryPermissions
                ' A new DirectoryPermissions object is filled from the new list instead of the
                ' existing one being updated. It is assigned through the property, so that
                ' property's own notification fires before this one.
                newDirectoryPermissions.SyncFromPermissions(_PermissionsCollection)
                Me.DirectoryPermissions = newDirectoryPermissions

                ' Editing permissions marks the contact dirty, whereas assigning
                ' DirectoryPermissions directly does not.
                Me.IsEdited = True
                NotifyPropertyChanged("PermissionsCollection")
            End If
        End Set
    End Property


    <DataMember> _
    Public Property DirectoryPermissions As DirectoryPermissions
        Get
            Return _DirectoryPermissions
        End Get
        Set(value As DirectoryPermissions)
            ' This setter does not set IsEdited, so changing only this view does not mark the
            ' contact for saving.
            If _DirectoryPermissions Is Nothing OrElse
                    Not _DirectoryPermissions.Equals(value) Then

                _DirectoryPermissions = value
                NotifyPropertyChanged("DirectoryPermissions")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Not serialized, so a transferred contact does not carry the sender's dirty state.
    ''' </summary>
    <IgnoreDataMember> _
    Public Property IsEdited As Boolean
        Get
            Return _IsEdited
        End Get
        Set(value As Boolean)
            ' Notifies only on a real change, so a run of edits raises "IsEdited" once until the
            ' flag is cleared.
            If value <> _IsEdited Then
                _IsEdited = value
                NotifyPropertyChanged("IsEdited")
            End If
        End Set
    End Property

    <DataMember> _
    Public Property Website1 As String
        Get
            Return _Website1
        End Get
        Set(value As String)
            ' Same guarded pattern as the other string setters. String.Equals compares ordinally
            ' and is case-sensitive, so a change only in letter case still counts as an edit.
            If _Website1 Is Nothing OrElse Not _Website1.Equals(value) Then
                _Website1 = value
                IsEdited = True
                NotifyPropertyChanged("Website1")
            End If
        End Set
    End Property

    <DataMember> _
    Public Property Website2 As String
        Get
            Return _Website2
        End Get
        Set(value As String)
            If _Website2 Is Nothing OrElse Not _Website2.Equals(value) Then
                _Website2 = value
                IsEdited = True
                NotifyPropertyChanged("Website2")
            End If
        End Set
    End Property
#End Region

#Region "Odd balls"
    ''' <summary>
    ''' Allow the contact to access the software
    ''' </summary>
    <DataMember> _
    Public Property AllowLogin As Boolean
        Get
            Return _AllowLogin
        End Get
        Set(value As Boolean)
            ' The LoginName setter also switches this on when a non-blank login name is assigned;
            ' nothing switches it off automatically.
            If Not _AllowLogin.Equals(value) Then
                _AllowLogin = value
                Me.IsEdited = True
                NotifyPropertyChanged("AllowLogin")
            End If
        End Set
    End Property
#End Region

#Region "Properties"
    <DataMember> _
    Public Property Reference As Integer
        Get
            Return _Reference
        End Get
        Set(value As Integer)
            ' Like GUID, a Reference change is announced but leaves IsEdited untouched.
            If Not _Reference.Equals(value) Then
                _Reference = value
                NotifyPropertyChanged("Reference")
            End If
        End Set
    End Property

    <DataMember> _
  Public Property GUID As Guid
        Get
            Return _GUID
        End Get
        Set(value As Guid)
            ' Object.Equals boxes both Guids and compares their values.
            If Not Object.Equals(Me.GUID, value) Then
                _GUID = value
                NotifyPropertyChanged("GUID")
            End If
        End Set
    End Property

    <DataMember> _
    Public Property Category As Integer
        Get
            Return _Category
        End Get
        Set(value As Integer)
            If Not _Category.Equals(value) Then
                _Category = value
                IsEdited = True
                NotifyPropertyChanged("Category")
            End If
        End Set
    End Property

    <DataMember> _
    Public Property SecurityGroup As Integer
        Get
            Return _SecurityGroup
        End Get
        Set(value As Integer)
            If Not _SecurityGroup.Equals(value) Then
                _SecurityGroup = value
                IsEdited = True
                NotifyPropertyChanged("SecurityGroup")
            End If
        End Set
    End Property

    <DataMember> _
    Public Property UseSecurityGroupDefaults As Boolean
        Get
            Return _UseSecurityGroupDefaults
        End Get
        Set(value As Boolean)
            If Not _UseSecurityGroupDefaults.Equals(value) Then
                _UseSecurityGroupDefaults = value
                IsEdited = True
                NotifyPropertyChanged("UseSecurityGroupDefaults")
            End If
        End Set
    End Property

    <DataMember> _
    Public Property IsSoftwareAccount As Boolean
        Get
            Return _IsSoftwareAccount
        End Get
        Set(value As Boolean)
            If Not _IsSoftwareAccount.Equals(value) Then
                _IsSoftwareAccount = value
                IsEdited = True
                NotifyPropertyChanged("IsSoftwareAccount")
            End If
        End Set
    End Property

    <DataMember> _
    Public Property CreateDateUtc As DateTime?
        Get
            Return _CreateDateUtc
        End Get
        Set(value As DateTime?)
            If Not _CreateDateUtc.HasValue OrElse Not _CreateDateUtc.Equals(value) Then
                _CreateDateUtc = value
                IsEdited = True
                NotifyPropertyChanged("CreateDateUtc")
            End If
        End Set
    End Property

    <DataMember> _
    Public Property LastModifiedDateUtc As DateTime
        Get
            Return _LastModifiedDateUtc
        End Get
        Set(value As DateTime)
            If Not _LastModifiedDateUtc.Equals(value) Then
                _LastModifiedDateUtc = value
                IsEdited = True
                NotifyPropertyChanged("LastModifiedDateUtc")
            End If
        End Set
    End Property

    <DataMember> _
    Public Property AccessEndUtc As DateTime?
        Get
            Return _ExpiryDateUtc
        End Get
        Set(value As DateTime?)
            ' Nullable Equals treats two Nothing values as equal, so clearing an already empty end
            ' date is not an edit. The property name differs from its backing field
            ' _ExpiryDateUtc.
            If Not _ExpiryDateUtc.Equals(value) Then
                _ExpiryDateUtc = value
                IsEdited = True
                NotifyPropertyChanged("AccessEndUtc")
            End If
        End Set
    End Property

    <DataMember> _
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            ' Name feeds ToString, the vCard N and FN lines and the printed title, so one edit
            ' here changes all three.
            If _Name Is Nothing OrElse Not _Name.Equals(value) Then
                _Name = value
                IsEdited = True
                NotifyPropertyChanged("Name")
            End If
        End Set
    End Property

    <DataMember> _
    Public Property CompanyName As String
        Get
            Return _CompanyName
        End Get
        Set(value As String)
            If _CompanyName Is Nothing OrElse Not _CompanyName.Equals(value) Then
                _CompanyName = value
                IsEdited = True
                NotifyPropertyChanged("CompanyName")
            End If
        End Set
    End Property

    <DataMember> _
    Public Property JobTitle As String
        Get
            Return _JobTitle
        End Get
        Set(value As String)
            If _JobTitle Is Nothing OrElse Not _JobTitle.Equals(value) Then
                _JobTitle = value
                IsEdited = True
                NotifyPropertyChanged("JobTitle")
            End If
        End Set
    End Property

    <DataMember> _
    Public Property Notes As String
        Get
            Return _Notes
        End Get
        Set(value As String)
            If _Notes Is Nothing OrElse Not _Notes.Equals(value) Then
                _Notes = value
                IsEdited = True
                NotifyPropertyChanged("Notes")
            End If
        End Set
    End Property

    <DataMember> _
    Public Property ExternalReference As String
        Get
            Return _ExternalReference
        End Get
        Set(value As String)
            If _ExternalReference Is Nothing OrElse Not _ExternalReference.Equals(value) Then
                _ExternalReference = value
                IsEdited = True
                NotifyPropertyChanged("ExternalReference")
            End If
        End Set
    End Property

    <DataMember> _
    Public Property Telephone1 As String
        Get
            Return _Telephone1
        End Get
        Set(value As String)
            If _Telephone1 Is Nothing OrElse Not _Telephone1.Equals(value) Then
                _Telephone1 = value
                IsEdited = True
                NotifyPropertyChanged("Telephone1")
            End If
        End Set
    End Property

    <DataMember> _
    Public Property Telephone2 As String
        Get
            Return _Telephone2
        End Get
        Set(value As String)
            If _Telephone2 Is Nothing OrElse Not _Telephone2.Equals(value) Then
                _Telephone2 = value
                IsEdited = True
                NotifyPropertyChanged("Telephone2")
            End If
        End Set
    End Property

    <DataMember> _
    Public Property Fax As String
        Get
            Return _Fax
        End Get
        Set(value As String)
            If _Fax Is Nothing OrElse Not _Fax.Equals(value) Then
                _Fax = value
                IsEdited = True
                NotifyPropertyChanged("Fax")
            End If
        End Set
    End Property

    <DataMember> _
    Public Property Mobile As String
        Get
            Return _Mobile
        End Get
        Set(value As String)
            If _Mobile Is Nothing OrElse Not _Mobile.Equals(value) Then
                _Mobile = value
                IsEdited = True
                NotifyPropertyChanged("Mobile")
            End If
        End Set
    End Property

    <DataMember> _
    Public Property Email1 As String
        Get
            Return _Email1
        End Get
        Set(value As String)
            If _Email1 Is Nothing OrElse Not _Email1.Equals(value) Then
                _Email1 = value
                IsEdited = True
                NotifyPropertyChanged("Email1")
            End If
        End Set
    End Property

    <DataMember> _
    Public Property Email2 As String
        Get
            Return _Email2
        End Get
        Set(value As String)
            If _Email2 Is Nothing OrElse Not _Email2.Equals(value) Then
                _Email2 = value
                IsEdited = True
                NotifyPropertyChanged("Email2")
            End If
        End Set
    End Property

    <DataMember> _
    Public Property Email3 As String
        Get
            Return _Email3
        End Get
        Set(value As String)
            If _Email3 Is Nothing OrElse Not _Email3.Equals(value) Then
                _Email3 = value
                IsEdited = True
                NotifyPropertyChanged("Email3")
            End If
        End Set
    End Property

    <DataMember> _
    Public Property Address As String
        Get
            Return _Address
        End Get
        Set(value As String)
            If _Address Is Nothing OrElse Not _Address.Equals(value) Then
                _Address = value
                IsEdited = True
                NotifyPropertyChanged("Address")
            End If
        End Set
    End Property

    <DataMember> _
    Public Property LoginName As String
        Get
            Return _LoginName
        End Get
        Set(value As String)
            If _LoginName Is Nothing OrElse Not _LoginName.Equals(value) Then
                _LoginName = value
                ' A non-blank login name turns AllowLogin on through its setter, which also marks
                ' the record edited. A blank or whitespace-only name leaves AllowLogin as it was.
                If Not String.IsNullOrWhiteSpace(_LoginName) Then
                    AllowLogin = True
                End If
                IsEdited = True
                NotifyPropertyChanged("LoginName")
                ' Raised even when AllowLogin did not change, so bindings on AllowLogin re-read it
                ' after every login-name edit.
                NotifyPropertyChanged("AllowLogin")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The MD5 Hash of the Password
    ''' </summary>
    Public Property PasswordMd5 As String
        Get
            Return _PasswordMd5
        End Get
        Set(value As String)
            ' ValidatePassword compares a supplied hash against this stored value.
            If _PasswordMd5 Is Nothing OrElse Not _PasswordMd5.Equals(value) Then
                _PasswordMd5 = value
                IsEdited = True
                NotifyPropertyChanged("PasswordMd5")
            End If
        End Set
    End Property

    <DataMember>
    Public Property UseADAccountName As Boolean
        Get
            Return _UseADAccountName
        End Get
        Set(value As Boolean)
            If Not _UseADAccountName.Equals(value) Then
                _UseADAccountName = value
                IsEdited = True

                ' Turning the AD account name on forces both password options off. Setting
                ' LoginCanChangePassword False already clears LoginMustChangePassword through its
                ' setter. Turning the AD account name off restores neither option.
                If _UseADAccountName Then
                    LoginCanChangePassword = False
                    LoginMustChangePassword = False
                End If

                NotifyPropertyChanged("UseADAccountName")
            End If
        End Set
    End Property

    <DataMember>
    Public Property ADAccountName As String
        Get
            Return _ADAccountName
        End Get
        Set(value As String)
            If _ADAccountName Is Nothing OrElse Not _ADAccountName.Equals(value) Then
                _ADAccountName = value
                IsEdited = True
                NotifyPropertyChanged("ADAccountName")
            End If
        End Set
    End Property

    <DataMember>
    Public Property UseLDAPAuth As Boolean
        Get
            Return _UseLDAPAuth
        End Get
        Set(value As Boolean)
            ' Unlike UseADAccountName, enabling LDAP authentication leaves the password options
            ' untouched.
            If Not _UseLDAPAuth.Equals(value) Then

                _UseLDAPAuth = value
                IsEdited = True

                NotifyPropertyChanged("UseLDAPAuth")
            End If
        End Set
    End Property

    <DataMember>
    Public Property LDAPUsername As String
        Get
            Return _LDAPUsername
        End Get
        Set(value As String)
            If _LDAPUsername Is Nothing OrElse Not _LDAPUsername.Equals(value) Then

                _LDAPUsername = value
                IsEdited = True

                NotifyPropertyChanged("LDAPUsername")
            End If
        End Set
    End Property

    <DataMember> _
    Public Property LoginDisabled As Boolean
        Get
            Return _LoginDisabled
        End Get
        Set(value As Boolean)
            If Not _LoginDisabled.Equals(value) Then
                _LoginDisabled = value
                IsEdited = True
                NotifyPropertyChanged("LoginDisabled")
            End If
        End Set
    End Property

    <DataMember> _
    Public Property LoginCanChangePassword As Boolean
        Get
            Return _LoginCanChangePassword
        End Get
        Set(value As Boolean)
            If Not _LoginCanChangePassword.Equals(value) Then
                _LoginCanChangePassword = value

                ' Keeps the rule that must-change implies can-change: withdrawing the right to
                ' change clears the requirement. This cannot loop, because LoginMustChangePassword
                ' calls back here only when it is set True.
                If Not _LoginCanChangePassword Then
                    LoginMustChangePassword = False
                End If
                IsEdited = True
                NotifyPropertyChanged("LoginCanChangePassword")

                If Not _LoginCanChangePassword Then
                    LoginMustChangePassword = False
                End If
            End If
        End Set
    End Property

    <DataMember> _
    Public Property LoginMustChangePassword As Boolean
        Get
            Return _LoginMustChangePassword
        End Get
        Set(value As Boolean)
            If Not _LoginMustChangePassword.Equals(value) Then
                _LoginMustChangePassword = value

                ' The other half of the rule: requiring a change grants the right to change.
                ' Example: both False, then LoginMustChangePassword is set True. The field becomes
                ' True and LoginCanChangePassword becomes True, and that setter, seeing True,
                ' leaves the requirement in place.
                If _LoginMustChangePassword Then
                    LoginCanChangePassword = True
                End If
                IsEdited = True
                NotifyPropertyChanged("LoginMustChangePassword")
            End If
        End Set
    End Property

    <DataMember> _
    Public Property LoginAllowAutoLogin As Boolean
        Get
            Return _LoginAllowAutoLogin
        End Get
        Set(value As Boolean)
            If Not _LoginAllowAutoLogin.Equals(value) Then
                _LoginAllowAutoLogin = value
                IsEdited = True
                NotifyPropertyChanged("LoginAllowAutoLogin")
            End If
        End Set
    End Property

    <DataMember> _
    Public Property LoginDisableMFA As Boolean
        Get
            Return _LoginDisableMFA
        End Get
        Set(value As Boolean)
            If Not _LoginDisableMFA.Equals(value) Then
                _LoginDisableMFA = value
                IsEdited = True
                NotifyPropertyChanged("LoginDisableMFA")
            End If
        End Set
    End Property

    Private _LoginDisableMFA As Boolean
    Private _LoginMustChangePassword As Boolean = False

    Public Property HasOTPKey As Boolean
        Get
            Return _HasOTPKey
        End Get
        Set(value As Boolean)
            ' Does not set IsEdited, so toggling it leaves the record clean; CloneInto copies it
            ' explicitly.
            If Not _HasOTPKey.Equals(value) Then
                _HasOTPKey = value
                NotifyPropertyChanged("HasOTPKey")
            End If
        End Set
    End Property

    Private _HasOTPKey As Boolean

    ''' <summary>
    ''' Each member is a distinct bit, so methods combine with Or. Example: Password Or OTP is 16 +
    ''' 64 = 80, and HasFlag(OTP) on 80 is True.
    ''' </summary>
    <Flags>
    Public Enum AuthenticatedViaMethodsEnum As Integer
        None = 0
        SystemAccount = 1
        DayCode = 2
        Password = 16
        AD = 32
        OTP = 64
        LDAP = 128
    End Enum

    Private _AuthenticatedViaMethods As AuthenticatedViaMethodsEnum = AuthenticatedViaMethodsEnum.None

    <DataMember> _
    Public Property AuthenticatedViaMethods As AuthenticatedViaMethodsEnum
        Get
            Return _AuthenticatedViaMethods
        End Get
        Set(value As AuthenticatedViaMethodsEnum)
            ' Announces changes but, like HasOTPKey, does not mark the record edited.
            If Not _AuthenticatedViaMethods.Equals(value) Then
                _AuthenticatedViaMethods = value
                NotifyPropertyChanged("AuthenticatedViaMethods")
            End If
        End Set
    End Property


    <DataMember> _
    Public Property PersonalToContact As Integer
        Get
            Return _PersonalToContact
        End Get
        Set(value As Integer)
            If Not _PersonalToContact.Equals(value) Then
                _PersonalToContact = value
                IsEdited = True
                NotifyPropertyChanged("PersonalToContact")
            End If
        End Set
    End Property

    <DataMember> _
    Public Property IsSystemAccount As Boolean
        Get
            Return _IsSystemAccount
        End Get
        Set(value As Boolean)
            If Not _IsSystemAccount.Equals(value) Then
                _IsSystemAccount = value
                IsEdited = True
                NotifyPropertyChanged("IsSystemAccount")
            End If
        End Set
    End Property

    <DataMember> _
    Public Property EditHistory As String
        Get
            Return _EditHistory
        End Get
        Set(value As String)
            If _EditHistory Is Nothing OrElse Not _EditHistory.Equals(value) Then
                _EditHistory = value
                IsEdited = True
                NotifyPropertyChanged("EditHistory")
            End If
        End Set
    End Property

#End Region

#Region "Flags"
    ''' <summary>
    ''' The members use bits 1, 16, 32, 4096 and 8192. Each is tested once in Flags below, so adding
    ''' them gives the same result as Or.
    ''' </summary>
    <Flags>
    Public Enum LoginFlagsEnum As Integer
        Empty = 0
        Disabled = 1
        CanChangePassword = 16
        MustChangePassword = 32
        AllowAutoLogin = 4096
        DisableMFA = 8192
    End Enum

    <IgnoreDataMember> _
    Friend ReadOnly Property Flags As LoginFlagsEnum
        Get
            ' Reads the backing fields directly, so building the mask raises no notifications.
            ' Example with the defaults (not disabled, auto login allowed, can change password, no
            ' forced change, DisableMFA False): 4096 + 16 = 4112.
            Dim loginFlags As LoginFlagsEnum = LoginFlagsEnum.Empty

            If _LoginDisabled Then
                loginFlags += LoginFlagsEnum.Disabled
            End If

            If _LoginAllowAutoLogin Then
                loginFlags += LoginFlagsEnum.AllowAutoLogin
            End If

            If _LoginCanChangePassword Then
                loginFlags += LoginFlagsEnum.CanChangePassword
            End If

            If _LoginMustChangePassword Then
                loginFlags += LoginFlagsEnum.MustChangePassword
            End If

            If _LoginDisableMFA Then
                loginFlags += LoginFlagsEnum.DisableMFA
            End If

            Return loginFlags
        End Get
    End Property
#End Region

#Region "Telephone Number Key"
    <IgnoreDataMember> _
    Public ReadOnly Property TelephoneNumberKey As String
        Get
            ' Each non-blank number is passed through DirectoryShared.CreateKeyFromPhoneNumber.
            ' The results are appended in the order Telephone1, Telephone2, Fax, Mobile, with a
            ' space before every key after the first slot.
            Dim key As String = ""

            If Not String.IsNullOrWhiteSpace(Me.Telephone1) Then
                key += DirectoryShared.CreateKeyFromPhoneNumber(Me.Telephone1)
            End If

            If Not String.IsNullOrWhiteSpace(Me.Telephone2) Then
                key += " " & DirectoryShared.CreateKeyFromPhoneNumber(Me.Telephone2)
            End If

            If Not String.IsNullOrWhiteSpace(Me.Fax) Then
                key += " " & DirectoryShared.CreateKeyFromPhoneNumber(Me.Fax)
            End If

            If Not String.IsNullOrWhiteSpace(Me.Mobile) Then
                key += " " & DirectoryShared.CreateKeyFromPhoneNumber(Me.Mobile)
            End If

            ' Trim removes the leading space left when Telephone1 is blank; for example, with only
            ' Fax set the result is just the fax key. A contact with no numbers gives "".
            Return key.Trim()
        End Get
    End Property
#End Region

#Region "Support"
    Public Function ValidatePassword(passwordMd5 As String) As Boolean
        ' Hash of the empty string, used to accept a supplied blank-password hash when nothing is
        ' stored.
        Dim blankHash As String = DirectoryShared.CreateMd5Hash("")
        ' First case: nothing stored and nothing supplied (Nothing, empty or whitespace) succeeds.
        If String.IsNullOrWhiteSpace(_PasswordMd5) AndAlso String.IsNullOrWhiteSpace(passwordMd5) Then
            Return True
        ElseIf String.IsNullOrWhiteSpace(_PasswordMd5) AndAlso String.Compare(passwordMd5, blankHash) = 0 Then
            Return True
        ElseIf String.Compare(passwordMd5, _PasswordMd5, True) <> 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Shared Function Clone(theContact As Contact) As Contact
        ' Nothing in gives Nothing out, not an exception.
        If theContact Is Nothing Then
            Return Nothing
        End If
        Dim result As New Contact()
        ' All copying happens in CloneInto, which also replaces the new instance's own GUID with
        ' the source's.
        theContact.CloneInto(result)
        Return result
    End Function

    Public Sub CloneInto(destinationContact As Contact)
        With destinationContact
            ' Reference must be copied before the permission loop below, which stamps each cloned
            ' Permission with destinationContact.Reference.
            .Reference = Me.Reference
            .GUID = Me.GUID
            .CreateDateUtc = Me.CreateDateUtc
            .LastModifiedDateUtc = Me.LastModifiedDateUtc
            .LoginDisabled = Me.LoginDisabled
            .Email1 = Me.Email1
            .Email2 = Me.Email2
            .Email3 = Me.Email3
            .Address = Me.Address
            ' A non-blank LoginName switches AllowLogin on in the destination. The explicit
            ' AllowLogin copy a few lines later restores the source's value, so it must stay after
            ' this line.
            .LoginName = Me.LoginName
            .PasswordMd5 = Me.PasswordMd5
            .HasOTPKey = Me.HasOTPKey
            .AllowLogin = Me.AllowLogin
            .AuthenticatedViaMethods = Me.AuthenticatedViaMethods
            ' UseADAccountName True forces the destination's password options off, so the
            ' LoginCanChangePassword and LoginMustChangePassword copies must stay below this line
            ' to restore the source's values. Can-change is copied before must-change, and the
            ' setters keep must-change implying can-change, so a consistent source pair arrives
            ' unchanged.
            .UseADAccountName = Me.UseADAccountName
            .ADAccountName = Me.ADAccountName
            .PersonalToContact = Me.PersonalToContact
            .IsSystemAccount = Me.IsSystemAccount
            .EditHistory = Me.EditHistory
            .Category = Me.Category
            .SecurityGroup = Me.SecurityGroup
            .UseSecurityGroupDefaults = Me.UseSecurityGroupDefaults
            .IsSoftwareAccount = Me.IsSoftwareAccount
            .AccessEndUtc = Me.AccessEndUtc
            .Name = Me.Name
            .CompanyName = Me.CompanyName
            .JobTitle = Me.JobTitle
            .Notes = Me.Notes
            .ExternalReference = Me.ExternalReference
            .Telephone1 = Me.Telephone1
            .Telephone2 = Me.Telephone2
            .Fax = Me.Fax
            .Mobile = Me.Mobile
            .LoginCanChangePassword = Me.LoginCanChangePassword
            .LoginMustChangePassword = Me.LoginMustChangePassword
            .LoginAllowAutoLogin = Me.LoginAllowAutoLogin
            .LoginDisableMFA = Me.LoginDisableMFA
            .Website1 = Me.Website1
            .Website2 = Me.Website2
            .UseLDAPAuth = Me.UseLDAPAuth
            .LDAPUsername = Me.LDAPUsername

            'Sync
            If Me.PermissionsCollection IsNot Nothing Then
                'Sync To
                Me.DirectoryPermissions.SyncToPermissions(Me.PermissionsCollection)

                'Clone
                Dim clonedPermissions As New PermissionsList()
                ' SyncToPermissions runs on the source before this loop, so whatever it writes
                ' into this contact's PermissionsCollection becomes part of the copy. The
                ' destination receives new Permission objects, not the source's.
                For Each existingPermission As Permission In Me.PermissionsCollection.Items
                    clonedPermissions.Items.Add(New Permission(destinationContact.Reference, existingPermission.AppAreaId, existingPermission.PermissionId, existingPermission.Data, existingPermission.IsInheritedFromSecurityGroup))
                Next

                ' Assigned through the property, so the destination's DirectoryPermissions is
                ' rebuilt from the copied list. When the source has no permission list, the
                ' destination keeps the permissions it already had.
                destinationContact.PermissionsCollection = clonedPermissions
            End If

            ' Setters above may have set IsEdited, so it is cleared last to leave the copy looking
            ' unmodified. Moving this earlier would leave clones marked dirty.
            .IsEdited = False

        End With
    End Sub

    Public Function GetVCard() As String
        ' The method is wrapped in ___BRDebug enter and exit calls. Exceptions are logged and
        ' rethrown with a bare Throw, which keeps the original stack trace.
        Dim enterMode As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(enterMode, "", "GetVCard", "D:\Developer\Repos\Directory5\Directory5\Contacts\Contact.vb", 986)

        Try

            ' Builds vCard 2.1 text one property per line, each ended by Environment.NewLine;
            ' empty fields produce no line.
            Dim vCard As String = "BEGIN:VCARD" & Environment.NewLine
            vCard += "VERSION:2.1" & Environment.NewLine

            Dim temp As String
            ' When Name contains a space, the text from ParseLine goes into the second (given
            ' name) slot of N, and everything from pos onward goes into the first (family name)
            ' slot. A one-word name fills only the family slot.
            If InStr(Me.Name, " ") <> 0 Then
                Dim pos As Long

                ' Mid is 1-based, so Mid(Name, pos) takes the text from character pos onward, and
                ' Trim drops the separating space.
                temp = Trim(ParseLine(Me.Name, 1, " ", pos, True, True))
                Dim rhs As String = Trim(Mid(Me.Name, pos))

                vCard += "N:" & rhs & ";" & temp & ";" & Environment.NewLine
            Else
                vCard += "N:" & Me.Name & ";" & Environment.NewLine
            End If

            ' FN always carries the full, unsplit Name.
            vCard += "FN:" & Me.Name & Environment.NewLine

            ' In Visual Basic, String > "" is False for both Nothing and "", so null and empty
            ' fields are skipped alike; a whitespace-only value still produces a line.
            If Me.CompanyName > "" Then
                vCard += "ORG:" & Me.CompanyName & Environment.NewLine
            End If

            If Me.JobTitle > "" Then
                vCard += "TITLE:" & Me.JobTitle & Environment.NewLine
            End If

            If Me.Notes > "" Then
                temp = Me.Notes

                ' Line breaks are removed rather than escaped, because a raw break would end the
                ' property early. Example: "Call" CR LF "later" becomes "Calllater".
                temp = Replace(temp, Chr(13), "")
                temp = Replace(temp, Chr(10), "")

                vCard += "NOTE:" & temp & Environment.NewLine
            End If

            If Me.Telephone1 > "" Then
                vCard += "TEL;WORK;VOICE:" & Me.Telephone1 & Environment.NewLine
            End If

            If Me.Telephone2 > "" Then
                vCard += "TEL;WORK;VOICE:" & Me.Telephone2 & Environment.NewLine
            End If

            If Me.Mobile > "" Then
                vCard += "TEL;CELL;VOICE:" & Me.Mobile & Environment.NewLine
            End If

            If Me.Fax > "" Then
                vCard += "TEL;WORK;FAX:" & Me.Fax & Environment.NewLine
            End If

            If Me.Address > "" Then
                temp = Me.Address

                ' Breaks become the quoted-printable escapes =0D and =0A, matching the ENCODING
                ' parameter, so the address stays on one physical line. Example: "A" CR LF "B"
                ' becomes "A=0D=0AB".
                temp = Replace(temp, Chr(13), "=0D")
                temp = Replace(temp, Chr(10), "=0A")

                ' The two leading semicolons leave the post office box and extended address
                ' components empty, so the whole address lands in the street component. LABEL
                ' repeats it as the formatted label.
                vCard += "ADR;WORK;ENCODING=QUOTED-PRINTABLE:;;" & temp & Environment.NewLine

                vCard += "LABEL;WORK;ENCODING=QUOTED-PRINTABLE:" & temp & Environment.NewLine
            End If

            ' All three email addresses are marked PREF alike.
            If Me.Email1 > "" Then
                vCard += "EMAIL;PREF;INTERNET:" & Me.Email1 & Environment.NewLine
            End If

            If Me.Email2 > "" Then
                vCard += "EMAIL;PREF;INTERNET:" & Me.Email2 & Environment.NewLine
            End If

            If Me.Email3 > "" Then
                vCard += "EMAIL;PREF;INTERNET:" & Me.Email3 & Environment.NewLine
            End If

            If Me.Website1 > "" Then
                vCard += "URL;WORK:" & Me.Website1 & Environment.NewLine
            End If

            If Me.Website2 > "" Then
                vCard += "URL;WORK:" & Me.Website2 & Environment.NewLine
            End If

            ' REV stamps the export time in UTC in the form yyyyMMddTHHmmssZ.
            vCard += "REV:" & Format(DateTime.UtcNow, "yyyyMMdd") & "T" & Format(DateTime.UtcNow, "HHmmss") & "Z" & Environment.NewLine
            vCard += "END:VCARD" & Environment.NewLine

            Return vCard
        Catch ex As Exception
            ___BRDebug.AppendException(___BRDebug.DebugMode, ex)
            Throw
        Finally
            ' Runs in Finally, so the exit is logged on success and failure alike.
            ___BRDebug.ExitMethod2(DebugMode.Normal, "", "GetVCard", "D:\Developer\Repos\Directory5\Directory5\Contacts\Contact.vb", 1047)
        End Try
    End Function

#End Region

#Region "Create stuff"

    ''' <summary>
    ''' Builds the fixed built-in contact. The constant GUID identifies it as the same record
    ''' wherever it is created, and AllowLogin, auto login and both password options are switched
    ''' off. Because it is built through the setters, IsEdited is True on the returned object.
    ''' </summary>
    Friend Shared Function CreateGaldeLioContact() As Contact
        Return New Contact() With {
            .GUID = New Guid("E1CF67CF-D839-471A-A1BC-C864299D4B82"),
            .Name = "Lumen Wave Ltd.",
            .JobTitle = "System Integrators and developers of playout, logging, scheduling and newsroom software.",
            .Telephone1 = "(+44)(0)1632 960000",
            .Email1 = "hello@lumenwave.example",
            .Email2 = "support@lumenwave.example",
            .Email3 = "licenses@lumenwave.example",
            .Website1 = "http://www.lumenwave.example",
            .Website2 = "http://www.lumenwave.example/support",
            .Notes = "For information on upgrading your product or to request information about other products in the Lumen Wave range, please contact the Sales Team.",
            .AllowLogin = False,
            .LoginAllowAutoLogin = False,
            .LoginDisabled = False,
            .LoginMustChangePassword = False,
            .LoginCanChangePassword = False
       }
    End Function

#End Region

#Region "Shell Documents"

    ''' <summary>
    ''' Result of GetPrintDocumentPaginator: the heading text and the paginator for the one-page
    ''' document.
    ''' </summary>
    Public Class PrintDocumentParams
        Public Property Title As String
        Public Property Paginator As DocumentPaginator
    End Class

    Public Async Function GetPrintDocumentPaginator(directoryDatabase As DirectoryDatabase) As Task(Of PrintDocumentParams)
        Dim enterMode As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(enterMode, "", "GetPrintDocumentPaginator", "D:\Developer\Repos\Directory5\Directory5\Contacts\Contact.vb", 1061)

        Dim returnParams As New PrintDocumentParams
        ' Printed when no database is given or when no category's Reference equals this contact's
        ' Category.
        Dim categoryName As String = "<General Contacts>"

        Try
            If directoryDatabase IsNot Nothing Then
                'Find category
                Dim categories = Await directoryDatabase.ReadContactCategoriesAsync(False)
                ' The loop stops at the first category whose Reference matches.
                For Each contactCategory As Category In categories
                    If contactCategory.Reference = Me.Category Then
                        categoryName = contactCategory.Description
                        Exit For
                    End If
                Next
            End If


            Dim printDocument As New FixedDocument With {.Name = "PrintContactDocument"}
            ' WPF measures in units of 1/96 inch, so the page is 768 / 96 = 8 inches wide and 11.5
            ' × 96 = 1104 units tall.
            Dim documentPageContent As New PageContent With {.Width = 768.0, .Height = 11.5 * 96.0}
            Dim printPage As New FixedPage

            ' The same text becomes the returned Title and the heading shown on the page.
            returnParams.Title = String.Format("{0} Contact ""{1}""", "Lumen Wave Contacts and Users Directory", Me.Name)

            'Formatting
            printPage.Margin = New Thickness(20)

            'Content
            Dim contactControl As New ContactPrintControl

            With contactControl
                .TitleTextBlock.Text = returnParams.Title

                ' The fields from Full Name to Email 3 are always printed, even when empty, and
                ' only Notes is left out when blank. Address and websites are not printed.
                .AddItem("Full Name:", Me.Name)
                .AddItem("Job Title:", Me.JobTitle)
                .AddItem("Company:", Me.CompanyName)
                .AddItem("Category:", categoryName)
                .AddItem("Telephone 1:", Me.Telephone1)
                .AddItem("Telephone 2:", Me.Telephone2)
                .AddItem("Fax:", Me.Fax)
                .AddItem("Mobile:", Me.Mobile)
                .AddItem("Email 1:", Me.Email1)
                .AddItem("Email 2:", Me.Email2)
                .AddItem("Email 3:", Me.Email3)

                If Not String.IsNullOrWhiteSpace(Me.Notes) Then
                    .AddItem("Notes:", Me.Notes)
                End If

            End With

            'Append
            printPage.Children.Add(contactControl)
            ' The control sits inside the FixedPage, the page inside the PageContent, and the
            ' content inside the FixedDocument; callers print through that document's paginator.
            documentPageContent.Child = printPage
            printDocument.Pages.Add(documentPageContent)

            returnParams.Paginator = printDocument.DocumentPaginator

        Catch ex As Exception
            ___BRDebug.AppendException(___BRDebug.DebugMode, ex)
            ' On failure the exception is logged and rethrown, so the caller gets the exception
            ' rather than a partly filled PrintDocumentParams.
            Throw
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Normal, "", "GetPrintDocumentPaginator", "D:\Developer\Repos\Directory5\Directory5\Contacts\Contact.vb", 1137)
        End Try

        ' Reached only when no exception occurred, with both Title and Paginator set.
        Return returnParams
    End Function


#End Region

End Class
