' The other half of LoginForm: its controls, and showing the panel of its current state.

Partial Friend Class LoginForm

    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        picLogo = New PictureBox With {.Dock = DockStyle.Top, .Height = 60}
        lblVersion = New Label With {.Dock = DockStyle.Bottom}
        loginPanel = New Panel With {.Dock = DockStyle.Fill}
        lblUserName = New Label With {.Text = "User", .Location = New Point(10, 12), .AutoSize = True}
        txtUserName = New TextBox With {.Location = New Point(100, 10), .Width = 160}
        lblPassword = New Label With {.Text = "Password", .Location = New Point(10, 42), .AutoSize = True}
        txtPassword = New TextBox With {.Location = New Point(100, 40), .Width = 160, .UseSystemPasswordChar = True}
        btnLogin = New FlatButton With {.Text = "OK", .Location = New Point(100, 72), .DialogResult = DialogResult.OK}
        btnCancelLogin = New FlatButton With {.Text = "Cancel", .Location = New Point(185, 72), .DialogResult = DialogResult.Cancel}
        loginPanel.Controls.AddRange(New Control() {lblUserName, txtUserName, lblPassword, txtPassword, btnLogin, btnCancelLogin})
        licenseePanel = New Panel With {.Dock = DockStyle.Fill, .Visible = False}
        lblLicensedTo = New Label With {.Location = New Point(10, 12), .AutoSize = True}
        lblLicensee = New Label With {.Location = New Point(10, 36), .AutoSize = True}
        licenseePanel.Controls.AddRange(New Control() {lblLicensedTo, lblLicensee})
        demoPanel = New Panel With {.Dock = DockStyle.Fill, .Visible = False}
        btnStart = New FlatButton With {.Location = New Point(10, 10)}
        btnRegister = New FlatButton With {.Location = New Point(100, 10)}
        btnOnline = New FlatButton With {.Location = New Point(190, 10)}
        demoPanel.Controls.AddRange(New Control() {btnStart, btnRegister, btnOnline})
        registrationPanel = New Panel With {.Dock = DockStyle.Fill, .Visible = False}
        lblRegTitle = New Label With {.Location = New Point(10, 4), .AutoSize = True}
        lblRegCompany = New Label With {.Location = New Point(10, 28), .AutoSize = True}
        txtRegCompany = New TextBox With {.Location = New Point(100, 26), .Width = 200}
        lblRegKey = New Label With {.Location = New Point(10, 56), .AutoSize = True}
        txtRegKey1 = New TextBox With {.Location = New Point(100, 54), .Width = 36}
        txtRegKey2 = New TextBox With {.Location = New Point(140, 54), .Width = 36}
        txtRegKey3 = New TextBox With {.Location = New Point(180, 54), .Width = 36}
        txtRegKey4 = New TextBox With {.Location = New Point(220, 54), .Width = 36}
        txtRegKey5 = New TextBox With {.Location = New Point(260, 54), .Width = 36}
        chkClaimOcr = New CheckBox With {.Location = New Point(100, 80), .AutoSize = True}
        lblRegInfo = New Label With {.Location = New Point(10, 104), .AutoSize = True}
        btnRegOK = New FlatButton With {.Text = "OK", .Location = New Point(100, 128)}
        btnRegCancel = New FlatButton With {.Text = "Cancel", .Location = New Point(185, 128)}
        registrationPanel.Controls.AddRange(New Control() {lblRegTitle, lblRegCompany, txtRegCompany, lblRegKey, txtRegKey1, txtRegKey2, txtRegKey3, txtRegKey4, txtRegKey5, chkClaimOcr, lblRegInfo, btnRegOK, btnRegCancel})
        ClientSize = New Size(330, 240)
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.CenterScreen
        KeyPreview = True
        Controls.AddRange(New Control() {loginPanel, licenseePanel, demoPanel, registrationPanel, picLogo, lblVersion})
    End Sub

    ''' <summary>
    ''' Shows the panel of the current state: login, or the demo choice, or the registration.
    ''' </summary>
    Private Sub frmLogon_Load(ByVal sender As Object, ByVal e As EventArgs)
        loginPanel.Visible = (m_logonPanel = LoginState.Login)
        demoPanel.Visible = (m_logonPanel = LoginState.DemoLic)
        registrationPanel.Visible = (m_logonPanel = LoginState.LicDemo)
        btnStart.Visible = m_BtnDemo
    End Sub

    Private Sub FormLogin_Shown(ByVal sender As Object, ByVal e As EventArgs)
        If loginPanel.Visible Then txtUserName.Focus()
    End Sub

    ''' <summary>
    ''' Escape closes the form; closing or disposing lets go of the button images.
    ''' </summary>
    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As EventArgs)
        Dim keys As KeyEventArgs = TryCast(e, KeyEventArgs)
        If keys IsNot Nothing Then
            If keys.KeyCode = Windows.Forms.Keys.Escape Then Close()
            Return
        End If
        For Each bmp As Bitmap In New Bitmap() {m_bmpBtn1A, m_bmpBtn1B, m_bmpBtn2A, m_bmpBtn2B}
            If bmp IsNot Nothing Then bmp.Dispose()
        Next
        m_bmpBtn1A = Nothing
        m_bmpBtn1B = Nothing
        m_bmpBtn2A = Nothing
        m_bmpBtn2B = Nothing
    End Sub
End Class
