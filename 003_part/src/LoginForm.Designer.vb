<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LoginForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(LoginForm))
        Me.InfoLabel = New System.Windows.Forms.Label()
        Me.LogoBox = New System.Windows.Forms.PictureBox()
        Me.CancelBtn = New System.Windows.Forms.Button()
        Me.OkButton = New System.Windows.Forms.Button()
        Me.PasswordBox = New System.Windows.Forms.TextBox()
        Me.UsernameBox = New System.Windows.Forms.TextBox()
        Me.PasswordLabel = New System.Windows.Forms.Label()
        Me.UsernameLabel = New System.Windows.Forms.Label()
        CType(Me.LogoBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'InfoLabel
        '
        Me.InfoLabel.Location = New System.Drawing.Point(97, 14)
        Me.InfoLabel.Name = "lblInfo"
        Me.InfoLabel.Size = New System.Drawing.Size(259, 45)
        Me.InfoLabel.TabIndex = 21
        Me.InfoLabel.Text = "Please provide the appropriate login credentials for the database used with the Cr" & _
    "oserve system"
        Me.InfoLabel.UseMnemonic = False
        '
        'LogoBox
        '
        Me.LogoBox.Image = CType(resources.GetObject("picLogo.Image"), System.Drawing.Image)
        Me.LogoBox.Location = New System.Drawing.Point(11, 14)
        Me.LogoBox.Name = "picLogo"
        Me.LogoBox.Size = New System.Drawing.Size(80, 78)
        Me.LogoBox.TabIndex = 20
        Me.LogoBox.TabStop = False
        '
        'CancelBtn
        '
        Me.CancelBtn.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelBtn.Location = New System.Drawing.Point(257, 171)
        Me.CancelBtn.Name = "Cancel"
        Me.CancelBtn.Size = New System.Drawing.Size(94, 23)
        Me.CancelBtn.TabIndex = 19
        Me.CancelBtn.Text = "&Cancel"
        '
        'OkButton
        '
        Me.OkButton.Location = New System.Drawing.Point(154, 171)
        Me.OkButton.Name = "OK"
        Me.OkButton.Size = New System.Drawing.Size(94, 23)
        Me.OkButton.TabIndex = 18
        Me.OkButton.Text = "&OK"
        '
        'PasswordBox
        '
        Me.PasswordBox.Location = New System.Drawing.Point(107, 131)
        Me.PasswordBox.Name = "PasswordTextBox"
        Me.PasswordBox.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.PasswordBox.Size = New System.Drawing.Size(220, 20)
        Me.PasswordBox.TabIndex = 17
        '
        'UsernameBox
        '
        Me.UsernameBox.Location = New System.Drawing.Point(106, 90)
        Me.UsernameBox.Name = "UsernameTextBox"
        Me.UsernameBox.Size = New System.Drawing.Size(220, 20)
        Me.UsernameBox.TabIndex = 15
        '
        'PasswordLabel
        '
        Me.PasswordLabel.Location = New System.Drawing.Point(105, 111)
        Me.PasswordLabel.Name = "PasswordLabel"
        Me.PasswordLabel.Size = New System.Drawing.Size(220, 23)
        Me.PasswordLabel.TabIndex = 16
        Me.PasswordLabel.Text = "&Password:"
        Me.PasswordLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'UsernameLabel
        '
        Me.UsernameLabel.Location = New System.Drawing.Point(104, 64)
        Me.UsernameLabel.Name = "UsernameLabel"
        Me.UsernameLabel.Size = New System.Drawing.Size(220, 23)
        Me.UsernameLabel.TabIndex = 14
        Me.UsernameLabel.Text = "&User Name:"
        Me.UsernameLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LoginForm
        '
        Me.AcceptButton = Me.OkButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.CancelBtn
        Me.ClientSize = New System.Drawing.Size(366, 209)
        Me.Controls.Add(Me.InfoLabel)
        Me.Controls.Add(Me.LogoBox)
        Me.Controls.Add(Me.CancelBtn)
        Me.Controls.Add(Me.OkButton)
        Me.Controls.Add(Me.PasswordBox)
        Me.Controls.Add(Me.UsernameBox)
        Me.Controls.Add(Me.PasswordLabel)
        Me.Controls.Add(Me.UsernameLabel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmLogin"
        Me.Text = "Database Login"
        Me.TopMost = True
        CType(Me.LogoBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents InfoLabel As System.Windows.Forms.Label
    Friend WithEvents LogoBox As System.Windows.Forms.PictureBox
    Friend WithEvents CancelBtn As System.Windows.Forms.Button
    Friend WithEvents OkButton As System.Windows.Forms.Button
    Friend WithEvents PasswordBox As System.Windows.Forms.TextBox
    Friend WithEvents UsernameBox As System.Windows.Forms.TextBox
    Friend WithEvents PasswordLabel As System.Windows.Forms.Label
    Friend WithEvents UsernameLabel As System.Windows.Forms.Label

End Class
