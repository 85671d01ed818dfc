' Stand-in for the GaldeLio.Licensing5 licence system (not available): a licence provider whose
' licences a licence server authenticates. Like the other providers here it grants no licence.
Namespace GaldeLio.Licensing5.WPF

    Public Class AuthenticatedLicenseProvider
        Inherits EncryptedLicenseProvider

        Public Sub New(licenseParameters As String, licenseFile As String)
            MyBase.New(licenseParameters, licenseFile)
        End Sub

    End Class

End Namespace
