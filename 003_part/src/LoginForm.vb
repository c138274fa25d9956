''' <summary>
''' Modal login dialog that checks a typed user name and password against the LicenseStore given to
''' ShowLogin. ShowLogin must open it, because it sets the store and logger that the OK handler uses
''' and clears the stored credentials. The OK handler makes up to three rp calls in sequence. Every
''' branch except success shows a message and leaves the dialog open. GetUsername and GetPassword
''' are meaningful only after ShowLogin returns True.
''' </summary>
Public NotInheritable Class LoginForm
    Inherits System.Windows.Forms.Form

    Private dbBase As LicenseStore
    Private _Username As String
    Private _Password As String
    Private log As Logger

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        FontHelper.ApplyFonts(Me)

    End Sub

    Public Function GetUsername() As String
        Return _Username
    End Function

    Public Function GetPassword() As String
        Return _Password
    End Function


    Private Sub OkButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OkButton.Click

        Try
            Dim dbPassword As String = String.Empty
            Dim Server As String = String.Empty
            Dim SQLErr As String = String.Empty
            Dim Source As String = String.Empty

            Dim userName As String = UsernameBox.Text
            Dim userPassword As String = PasswordBox.Text

            ' The dialog accepts only when the first two rp calls return True and the third
            ' returns False. A True from the third call is a rejection, reported with userName,
            ' SQLErr and Server formatted into the message.
            If dbBase.rp(userName, userPassword) Then
                If dbBase.rp(userName, dbPassword) Then
                    If dbBase.rp(userName, Server, SQLErr, Source) Then
                        Dim errorMsg As String = Localizer.jw(136, StringResources.wd(221370607))

                        errorMsg = String.Format(errorMsg, userName, System.Environment.NewLine, SQLErr, Server, System.Environment.NewLine + System.Environment.NewLine)

                        MessageBox.Show(errorMsg, Localizer.jw(137, StringResources.wd(221371140)), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Exit Sub
                    Else
                        _Username = userName
                        ' The password kept is dbPassword as it stands after the second rp call,
                        ' not the text typed in PasswordBox.
                        _Password = dbPassword
                        ' Setting DialogResult to OK ends ShowDialog and makes ShowLogin return
                        ' True.
                        DialogResult = DialogResult.OK
                        Hide()
                        Exit Sub
                    End If
                Else
                    MessageBox.Show(Localizer.jw(138, StringResources.wd(221371192)), Localizer.jw(137, StringResources.wd(221371344)), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Sub
                End If
            Else
                MessageBox.Show(Localizer.jw(133, StringResources.wd(221371379)), Localizer.jw(137, StringResources.wd(221371344)), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If

        Catch excp As Exception

            MessageBox.Show(String.Format(Localizer.jw(134, StringResources.wd(221371295)), "OK_Click", excp.Message), Localizer.jw(137, StringResources.wd(221371344)), MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' log stays Nothing unless ShowLogin supplied a logger, hence the check.
            If Not log Is Nothing Then log.WriteLog(1, "{0}", excp.ToString())

        End Try

    End Sub

    Friend Function ShowLogin(ByVal store As LicenseStore, ByVal logger As Logger) As Boolean
        Me.log = logger
        Me.dbBase = store
        ' Clearing both fields first means a failed or cancelled login leaves the getters
        ' returning empty strings, not values from an earlier call.
        Me._Username = String.Empty
        Me._Password = String.Empty
        If Me.ShowDialog() = DialogResult.OK Then
            Return True
        Else
            Return False
        End If
    End Function


    Private Sub LoginForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        CancelBtn.Text = Localizer.jw(115, "Cancel")
        InfoLabel.Text = Localizer.jw(142, StringResources.wd(221371006))
        UsernameLabel.Text = Localizer.jw(140, "&User Name:")
        PasswordLabel.Text = Localizer.jw(141, "&Password:")
        Text = Localizer.jw(137, StringResources.wd(221371344))

    End Sub

End Class
