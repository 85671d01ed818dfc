Imports System.ComponentModel

Partial Public Class MediaEngine
    ''' <summary>
    ''' This name is shown in the evaluation and licence install dialogs.
    ''' </summary>
    Private Const PRODUCT_NAME As String = "BR.MyriadMediaEngineCore5"
    ' the current design context for licensing privileges; set to remember to prevent multiple prompts at design time
    Private Shared _lastDesignContext As LicenseContext
    ''' <summary>
    ''' Shared, so the run-time licence message appears at most once per process.
    ''' </summary>
    Private Shared _licenseChecked As Boolean = False

End Class
