Imports GaldeLio.Licensing5.WPF

''' <summary>
''' The licence provider MyriadDatabase names in its LicenseProvider attribute: the database core's
''' product name and the per-user developer licence file. The checks are the licence system's.
''' </summary>
Public Class DBCoreLicenseProvider
    Inherits EncryptedLicenseProvider

    Private Const LICENSE_PARAMETERS = "<EncryptedLicenseParameters><ProductName>GaldeLio.MyriadDatabaseCore5</ProductName></EncryptedLicenseParameters>"

    Private Shared ReadOnly _LicenseFile As String =
        Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) &
        "\GaldeLio\DeveloperLicenses\GaldeLio.MyriadDatabaseCore5.lic"

    Public Sub New()
        MyBase.New(LICENSE_PARAMETERS, _LicenseFile)
    End Sub

End Class
