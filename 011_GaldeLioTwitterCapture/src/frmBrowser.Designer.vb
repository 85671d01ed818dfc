<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmBrowser
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmBrowser))
        lblInfo = New Label()
        btnOK = New Button()
        btnCancel = New Button()
        txtPIN = New TextBox()
        Label1 = New Label()
        Label2 = New Label()
        tmrOKCountdown = New Timer(components)
        webMain = New Microsoft.Web.WebView2.WinForms.WebView2()
        WebView2LinkLabel = New LinkLabel()
        CType(webMain, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' lblInfo
        ' 
        lblInfo.AutoSize = True
        lblInfo.Location = New Point(212, 281)
        lblInfo.Name = "lblInfo"
        lblInfo.Size = New Size(261, 13)
        lblInfo.TabIndex = 1
        lblInfo.Text = "A connection to the internet could not be established"
        lblInfo.Visible = False
        ' 
        ' btnOK
        ' 
        btnOK.Location = New Point(424, 79)
        btnOK.Name = "btnOK"
        btnOK.Size = New Size(82, 25)
        btnOK.TabIndex = 7
        btnOK.Text = "OK"
        btnOK.UseVisualStyleBackColor = True
        ' 
        ' btnCancel
        ' 
        btnCancel.Location = New Point(181, 79)
        btnCancel.Name = "btnCancel"
        btnCancel.Size = New Size(82, 25)
        btnCancel.TabIndex = 6
        btnCancel.Text = "Cancel"
        btnCancel.UseVisualStyleBackColor = True
        ' 
        ' txtPIN
        ' 
        txtPIN.Location = New Point(181, 53)
        txtPIN.MaxLength = 7
        txtPIN.Name = "txtPIN"
        txtPIN.Size = New Size(325, 21)
        txtPIN.TabIndex = 5
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New Point(181, 37)
        Label1.Name = "Label1"
        Label1.Size = New Size(323, 13)
        Label1.TabIndex = 4
        Label1.Text = "Please login and enter the 7-digit Pin Number provided by Twitter:"
        ' 
        ' Label2
        ' 
        Label2.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Label2.AutoSize = True
        Label2.Font = New Font("Tahoma", 8.25F, FontStyle.Italic, GraphicsUnit.Point, CByte(0))
        Label2.Location = New Point(178, 9)
        Label2.Name = "Label2"
        Label2.Size = New Size(328, 13)
        Label2.TabIndex = 8
        Label2.Text = "You need to provide authorisation before Twitter can be accessed."
        ' 
        ' tmrOKCountdown
        ' 
        tmrOKCountdown.Interval = 1000
        ' 
        ' webMain
        ' 
        webMain.AllowExternalDrop = True
        webMain.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        webMain.CreationProperties = Nothing
        webMain.DefaultBackgroundColor = Color.White
        webMain.Location = New Point(12, 120)
        webMain.Name = "webMain"
        webMain.Size = New Size(678, 500)
        webMain.TabIndex = 9
        webMain.ZoomFactor = 1R
        ' 
        ' WebView2LinkLabel
        ' 
        WebView2LinkLabel.Anchor = AnchorStyles.Bottom
        WebView2LinkLabel.AutoSize = True
        WebView2LinkLabel.Location = New Point(12, 631)
        WebView2LinkLabel.Name = "WebView2LinkLabel"
        WebView2LinkLabel.Size = New Size(541, 13)
        WebView2LinkLabel.TabIndex = 10
        WebView2LinkLabel.TabStop = True
        WebView2LinkLabel.Text = "If you don't see any options in the area above, click here to download the latest " &
    "Microsoft WebView 2 software"
        WebView2LinkLabel.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' frmBrowser
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(702, 653)
        Controls.Add(WebView2LinkLabel)
        Controls.Add(webMain)
        Controls.Add(Label2)
        Controls.Add(btnOK)
        Controls.Add(btnCancel)
        Controls.Add(txtPIN)
        Controls.Add(Label1)
        Controls.Add(lblInfo)
        Font = New Font("Tahoma", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        MaximizeBox = False
        MinimizeBox = False
        Name = "frmBrowser"
        StartPosition = FormStartPosition.CenterScreen
        Text = "Twitter Authentication"
        CType(webMain, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents lblInfo As Label
    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents txtPIN As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents tmrOKCountdown As Timer
    Friend WithEvents webMain As Microsoft.Web.WebView2.WinForms.WebView2
    Friend WithEvents WebView2LinkLabel As LinkLabel
End Class
