' Supplies the licensing for the component library. PlayoutCoreLicenseProvider passes fixed
' encrypted-license parameters and a per-user license file under local application data to
' EncryptedLicenseProvider. PlayoutCoreLicenseChecker names that provider in its LicenseProvider
' attribute, so LicenseManager.IsLicensed consults it. At design time an unlicensed check loops an
' evaluation dialog; at run time an unlicensed check shows one error message box.
Imports GaldeLio.Licensing5.WPF
Imports System.ComponentModel
Imports System.Windows
Public Class PlayoutCoreLicenseProvider
    Inherits EncryptedLicenseProvider

    Private Const LICENSE_PARAMETERS As String = "<EncryptedLicenseParameters>  <ProductName>GaldeLio.MyriadPlayoutCore5</ProductName>  <RSAKeyValue>    <Modulus>YOUR_RSA_MODULUS</Modulus>    <Exponent>AQAB</Exponent>  </RSAKeyValue>  <DesignSignature>YOUR_DESIGN_SIGNATURE</DesignSignature>  <RuntimeSignature>YOUR_RUNTIME_SIGNATURE</RuntimeSignature>  <KeyStrength>7</KeyStrength>  <TextEncoding>Base32</TextEncoding></EncryptedLicenseParameters>"

    ''' <summary>
    ''' Shared, so the path is built once per process from the current user's local application data
    ''' folder.
    ''' </summary>
    Private Shared _LicenseFile As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\GaldeLio\DeveloperLicenses\GaldeLio.MyriadPlayoutCore5.lic"

    Sub New()
        MyBase.New(LICENSE_PARAMETERS, _LicenseFile)
    End Sub

End Class

<LicenseProvider(GetType(PlayoutCoreLicenseProvider))>
Friend Class PlayoutCoreLicenseChecker
    Private Const PRODUCT_NAME As String = "BR.MyriadPlayoutCore5"

    ''' <summary>
    ''' Remembers the design context already handled, so the evaluation dialog appears once per
    ''' context.
    ''' </summary>
    Private Shared _lastDesignContext As LicenseContext
    Private Shared _licenseChecked As Boolean = False

    Sub New()
        If LicenseManager.CurrentContext.UsageMode = LicenseUsageMode.Designtime Then
            If Not LicenseManager.IsLicensed(GetType(PlayoutCoreLicenseChecker)) Then
                If LicenseManager.CurrentContext IsNot _lastDesignContext Then
                    Dim license As GaldeLio.Licensing5.WPF.EncryptedLicense = Nothing
                    ' Loops until a license is loaded: Continue leaves without one, Exit throws,
                    ' and a Load that returns Nothing shows the dialog again.
                    While license Is Nothing
                        Dim evm As New RegistryEvaluationMonitor("MP5CoreEvaluationPassword")
                        Select Case New EvaluationDialog(evm, PRODUCT_NAME).ShowDialog
                            Case EvaluationDialogResult.Exit
                                'throwing the license exception "aborts" the component constructor, leaving the component as nothing + a licensing exception which will be handled by VS/TypeDescriptor
                                Throw New LicenseException(GetType(PlayoutCoreLicenseChecker), Me, "GaldeLio Component Not Licensed")
                            Case EvaluationDialogResult.Continue
                                'continue without license
                                Exit While
                            Case EvaluationDialogResult.Load
                                'load license then try again to show eval screen
                                license = New EncryptedLicenseInstallForm().ShowDialog(New PlayoutCoreLicenseProvider, license, PRODUCT_NAME)
                        End Select
                    End While
                    ' Recorded only after the loop ends, so after an Exit the dialog is shown
                    ' again for the same context.
                    _lastDesignContext = LicenseManager.CurrentContext
                End If
            End If
        ElseIf Not _licenseChecked Then
            ' Runs only on the first runtime construction, because _licenseChecked is then set.
            If Not LicenseManager.IsLicensed(GetType(PlayoutCoreLicenseChecker)) Then
                MessageBox.Show("This application was created using an unlicensed version of the GaldeLio Myriad Playout v5 Component Library" + vbCrLf + vbCrLf + "Please contact hello@vendor.example immediately", "Unlicensed Application", MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        End If
        ' Set on every path that does not throw, including design time, so later runtime
        ' constructions skip the message box.
        _licenseChecked = True
    End Sub


End Class
