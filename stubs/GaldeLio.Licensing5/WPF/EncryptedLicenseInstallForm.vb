' Stand-in for the GaldeLio.Licensing5 licence system (not available): the licence install form.
' There is no key to install, so it says so and hands back no licence.
Imports System.Windows

Namespace GaldeLio.Licensing5.WPF

    Public Class EncryptedLicenseInstallForm

        Public Function ShowDialog(provider As EncryptedLicenseProvider, currentLicense As EncryptedLicense, productName As String) As EncryptedLicense
            MessageBox.Show($"No licence can be installed for {productName} with this build.", productName, MessageBoxButton.OK, MessageBoxImage.Information)
            Return Nothing
        End Function

    End Class

End Namespace
