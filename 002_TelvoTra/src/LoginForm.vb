Partial Friend Class LoginForm
    Inherits Form

#Region "Enums"
    Private Enum LoginState
        Login
        DemoLic
        LicDemo
    End Enum
#End Region

#Region "Class-Variables"
    Private m_bmpBtn1A As Bitmap = Nothing
    Private m_bmpBtn1B As Bitmap = Nothing
    Private m_bmpBtn2A As Bitmap = Nothing
    Private m_bmpBtn2B As Bitmap = Nothing
    Private m_iAttempts As Integer = 0

    Private m_logonPanel As LoginState

    Private m_licUtl As ComUtils
    ' demo button visibility
    Private m_BtnDemo As Boolean
    Private m_bInTrialReg As Boolean
#End Region

#Region "Class-Methods"

    Public Sub New()

        'prevent flickering
        Me.DoubleBuffered = True

        ' This call is required by the designer.
        InitializeComponent()

        ' Set default value for logon-panel
        m_logonPanel = LoginState.Login
        'disable demo
        m_BtnDemo = False
        m_licUtl = Nothing

        ' Form1_FormClosing is attached to Disposed, FormClosing and KeyDown alike, so it runs for
        ' each of those events.
        AddHandler Me.Load, AddressOf frmLogon_Load
        AddHandler Me.Disposed, AddressOf Form1_FormClosing
        AddHandler Me.FormClosing, AddressOf Form1_FormClosing
        AddHandler Me.KeyDown, AddressOf Form1_FormClosing
        AddHandler Me.Shown, AddressOf FormLogin_Shown

    End Sub

#End Region

    ''' <summary>
    ''' lets the form be dragged by its client area
    ''' </summary>
    ''' <param name="m"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Const WM_NCHITTEST As Integer = &H84
        Select Case m.Msg

            Case WM_NCHITTEST
                'report a hit on the client area as a hit on the titlebar
                MyBase.WndProc(m)
                Dim nHover As Integer = 2
                ' A client-area hit (1) is reported as a caption hit (2), so dragging the body
                ' moves the window. Border and other hit results pass through unchanged.
                If m.Result = New System.IntPtr(1) Then
                    m.Result = New System.IntPtr(nHover)
                    Return
                End If

            Case Else
                MyBase.WndProc(m)
        End Select
    End Sub

End Class
