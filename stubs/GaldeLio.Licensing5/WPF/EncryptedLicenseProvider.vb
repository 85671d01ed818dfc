' Stand-in for the GaldeLio.Licensing5 licence system (not available): the licence provider that
' components name in their LicenseProvider attribute. It keeps the product's parameters and
' licence file path, and grants no licence: every check through it reads as unlicensed.
Imports System.ComponentModel

Namespace GaldeLio.Licensing5.WPF

    Public Class EncryptedLicenseProvider
        Inherits LicenseProvider

        Public Sub New(licenseParameters As String, licenseFile As String)
            Me.LicenseParameters = licenseParameters
            Me.LicenseFile = licenseFile
        End Sub

        Public ReadOnly Property LicenseParameters As String
        Public ReadOnly Property LicenseFile As String

        ''' <summary>
        ''' No licence is ever granted, so LicenseManager.IsLicensed is False for every component
        ''' and Validate throws when exceptions are allowed.
        ''' </summary>
        Public Overrides Function GetLicense(context As LicenseContext, type As Type, instance As Object, allowExceptions As Boolean) As License
            If allowExceptions Then Throw New LicenseException(type, instance, "No licence for this component")
            Return Nothing
        End Function

    End Class

End Namespace
