' Checks licensing each time the control is constructed, acting differently in the designer and at
' run time. In the designer, an unlicensed type brings up an evaluation dialog. The dialog repeats
' until the user continues evaluating or installs a license, and choosing Exit throws instead. At
' run time, a missing license only shows a warning message box. Two shared fields carry state
' across all instances: _licenseChecked limits that warning to the first instance, and
' _lastDesignContext stops re-prompting within a design context already handled.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

<LicenseProvider(GetType(MediaEngineLicenseProvider))>
Public Class DummyLicensingControl
    Inherits UserControl

    Private Shared _licenseChecked As Boolean = False
    Private Const PRODUCT_NAME As String = "GaldeLio.MyriadMediaEngineCore5"
    Private Shared _lastDesignContext As LicenseContext

    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()

        If LicenseManager.CurrentContext.UsageMode = LicenseUsageMode.Designtime Then
            ' The reference comparison means a designer prompt happens once per distinct
            ' LicenseContext object, even if the user chose to continue evaluating.
            If Not LicenseManager.IsLicensed(GetType(DummyLicensingControl)) _
                AndAlso LicenseManager.CurrentContext IsNot _lastDesignContext Then

                Dim lic As Licensing5.WPF.EncryptedLicense = Nothing

                ' An Install choice that returns Nothing leaves lic unset, so the evaluation
                ' dialog is shown again.
                Do While lic Is Nothing
                    Dim monitor As New Licensing5.WPF.RegistryEvaluationMonitor("ME5EvaluationPassword")
                    Dim evalForm As New Licensing5.WPF.EvaluationDialog(monitor, PRODUCT_NAME)
                    Select Case evalForm.ShowDialog
                        Case Licensing5.WPF.EvaluationDialogResult.Exit
                            ' Throwing here makes the designer fail to create this control.
                            Throw New LicenseException(GetType(DummyLicensingControl), Me,
                                                       "GaldeLio Component Not Licensed")
                        Case Licensing5.WPF.EvaluationDialogResult.ContinueEvaluation
                            Exit Do
                        Case Licensing5.WPF.EvaluationDialogResult.Install
                            lic = New Licensing5.WPF.EncryptedLicenseInstallForm().ShowDialog(
                                New MediaEngineLicenseProvider, lic, PRODUCT_NAME)
                    End Select
                Loop
                _lastDesignContext = LicenseManager.CurrentContext
            End If
        Else
            If Not _licenseChecked AndAlso Not LicenseManager.IsLicensed(GetType(DummyLicensingControl)) Then
                MessageBox.Show(
                    "This application was created using an unlicensed version of the GaldeLio MediaEngine v5",
                    "Unlicensed MediaEngine5 Licensing Dummy Control")
            End If
        End If
        ' Set in both branches, so a design-time construction also suppresses any later run-time
        ' warning, since the field is shared.
        _licenseChecked = True
    End Sub

End Class
