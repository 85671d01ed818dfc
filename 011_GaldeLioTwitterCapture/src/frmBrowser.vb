Imports Microsoft.Web.WebView2.Core
Imports System.IO

Public Class frmBrowser
    Private Const C_TIMEOUT As Integer = 120000 'approx 2mins
    Public Delegate Sub NavigationCompleteEventHandler()
    Public Event NavigationComplete As NavigationCompleteEventHandler
    Public Delegate Sub ShowFormDelegate()
    Protected Friend Cancelled As Boolean = False

    Private _IsWebViewInitialized As Boolean
    Private _InitUri As String

    Public Delegate Sub NavigateToDelegate(ByVal Uri As String)

    Public Sub ShowForm()
        If Me.InvokeRequired Then
            Dim ShowForm As New ShowFormDelegate(AddressOf Me.ShowForm)
            Me.Invoke(ShowForm)
        Else
            If webMain.InvokeRequired Then
                Dim ShowWebView As New MethodInvoker(AddressOf webMain.Show)
                ShowWebView.Invoke()
            Else
                Me.ShowDialog()
            End If
        End If
    End Sub

    Private Sub frmBrowser_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ' Centres on the outer size, e.g. Width 720 and label 260 give Left 230.
        Me.lblInfo.Left = CInt((Me.Width - lblInfo.Width) / 2)
        Me.lblInfo.Top = CInt((Me.Height - lblInfo.Height) / 2)
    End Sub

    Public Sub DestroyForm()
        Me.Dispose()
    End Sub

    Private Sub frmBrowser_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' DialogResult hides rather than closes, so ShowDialog returns and the caller reads
        ' Cancelled. (Ending it with Hide leaves the other windows disabled under Mono.)
        Me.Cancelled = True
        Me.DialogResult = DialogResult.Cancel
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Me.Cancelled = False
        Me.DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' Raised for every finished navigation, including failed ones, since e.IsSuccess is not
    ''' checked.
    ''' </summary>
    Private Sub webMain_NavigationCompleted(sender As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2NavigationCompletedEventArgs) Handles webMain.NavigationCompleted
        RaiseEvent NavigationComplete()
    End Sub

    Public Async Sub NavigateTo(ByVal Uri As String)
        ' With no network nothing is loaded and the flag stays unset, so a later call still runs
        ' the setup.
        If Not My.Computer.Network.IsAvailable Then
            Me.webMain.Visible = False 'make webview invisible so we don't see the white page, before we change it to the lblinfo message
            Exit Sub
        End If


        ' The flag is set before the first Await, so a second call made while setup is still
        ' running skips it and never creates a second environment.
        If Not _IsWebViewInitialized Then
            'this is the first time we run the routine
            _IsWebViewInitialized = True

            Dim CacheFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\GaldeLio\WebView"

            ' A folder failure is only reported; setup still goes ahead.
            Try
                Directory.CreateDirectory(CacheFolder)
            Catch ex As Exception
                ReportError($"creating the folder ('{CacheFolder}') to store temporary internet information in: ", ex, False)
            End Try

            'initialize webview, trick stolen from: https://github.com/MicrosoftEdge/WebView2Samples/blob/master/SampleApps/WebView2WinFormsBrowser/MainForm.WebView2.cs
            Try
                ' The cache folder is passed as the user data folder. A failure leaves CoreWebView2
                ' unset, which is handled below.
                Dim webView2Environment As CoreWebView2Environment = Await CoreWebView2Environment.CreateAsync(Nothing, CacheFolder, Nothing)
                Await webMain.EnsureCoreWebView2Async(webView2Environment)
            Catch ex As Exception
            End Try
        End If

        ' Where WebView2 cannot start (no WebView2 runtime, or Mono), the address is shown instead,
        ' to be opened in any browser.
        If webMain.CoreWebView2 Is Nothing Then
            webMain.Visible = False
            lblInfo.Text = "Open this address in a web browser to get the PIN:" & vbCrLf & Uri
            lblInfo.Visible = True
            Exit Sub
        End If

        webMain.Source = New System.Uri(Uri)
    End Sub


    Private Sub WebView2LinkLabel_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles WebView2LinkLabel.LinkClicked
        Process.Start("https://go.microsoft.com/fwlink/p/?LinkId=2124703")
    End Sub
End Class
