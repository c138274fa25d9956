' Modal login dialog that checks a user name and password against an ArchiveSelection and, on
' success, exposes the accepted name and group set to the caller. Callers open it through
' Authenticate, which passes in the ArchiveSelection and log and clears the stored results before
' showing the form. OK_Click runs up to three IsValidUser checks in a row. It records the results,
' sets DialogResult to OK and hides the form only when the first two checks pass and the third
' fails. Every other outcome shows a message box and leaves the dialog open for another try.
Imports TelvoTra

Public Class Login

    Private DL As ArchiveSelection

    Private m_UserName As String
    Public ReadOnly Property UserName() As String
        Get
            Return m_UserName
        End Get
    End Property

    Private m_UserGroupSet As String
    Public ReadOnly Property UserGroupSet() As String
        Get
            Return m_UserGroupSet
        End Get
    End Property

    Private Log As Utils.Log
    Private Sub OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OkButton.Click

        Try
            Dim LoginSuccessful As Boolean


            Dim strUsername, strPassword, GroupSet, Email, Username, UserGroupSet As String
            GroupSet = String.Empty
            Email = String.Empty
            Username = String.Empty
            UserGroupSet = String.Empty
            strUsername = UsernameTextBox.Text
            strPassword = PasswordTextBox.Text

            ' DL is set only by Authenticate; if the form is shown another way, DL is Nothing here
            ' and the click ends in the Catch branch.
            LoginSuccessful = DL.IsValidUser(strUsername, strPassword)

            If LoginSuccessful Then
                ' GroupSet is passed in empty, and whatever it holds after this call becomes
                ' UserGroupSet when the login is accepted.
                If DL.IsValidUser(strUsername, GroupSet) Then

                    ' A True result here blocks the login: the warning is formatted with the typed
                    ' name, the returned name, group set and email, plus two newlines as the fifth
                    ' argument.
                    If DL.IsValidUser(strUsername, Email, Username, UserGroupSet) Then
                        Dim m As String = DatabasePaths.GetText(301, StringTable.GetString(1423703394))
                        MessageBox.Show(String.Format(m, strUsername, Username, UserGroupSet, Email, Environment.NewLine & Environment.NewLine), _
                                                     DatabasePaths.GetText(302, StringTable.GetString(1423703236)), MessageBoxButtons.OK, _
                                                     MessageBoxIcon.Warning)
                    Else
                        Me.m_UserName = strUsername
                        Me.m_UserGroupSet = GroupSet
                        ' Setting DialogResult ends the ShowDialog call in Authenticate with OK.
                        DialogResult = Windows.Forms.DialogResult.OK
                        Me.Hide()
                    End If
                Else
                    MessageBox.Show(DatabasePaths.GetText(303, StringTable.GetString(1423703201)), _
                    DatabasePaths.GetText(302, StringTable.GetString(1423703236)), MessageBoxButtons.OK, _
                    MessageBoxIcon.Warning)
                End If
            Else
                MessageBox.Show(DatabasePaths.GetText(304, StringTable.GetString(1423703177)), _
                DatabasePaths.GetText(302, StringTable.GetString(1423703236)), MessageBoxButtons.OK, _
                MessageBoxIcon.Warning)
            End If

        Catch ex As Exception
            MessageBox.Show(String.Format(DatabasePaths.GetText(305, StringTable.GetString(1423703149)), StringTable.GetString(1423700006), ex.Message), DatabasePaths.GetText(302, StringTable.GetString(1423703236)), MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' Log may be Nothing, so logging is skipped in that case instead of raising a second
            ' exception.
            If Log IsNot Nothing Then Log.LogMessage(1, StringTable.GetString(1423699657), ex.ToString)
        End Try

    End Sub

    Friend Function Authenticate(ByVal _DL As ArchiveSelection, ByVal _logg As Utils.Log) As Boolean
        Log = _logg
        Me.DL = _DL
        Me.m_UserName = String.Empty
        Me.m_UserGroupSet = String.Empty
        Dim dr As System.Windows.Forms.DialogResult = Me.ShowDialog()

        ' Only OK counts as success; any other result, such as closing the form, yields False.
        Select Case dr
            Case Windows.Forms.DialogResult.OK
                Return True
            Case Else
                Return False
        End Select

    End Function

    Private Sub frmLogin_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Each text is looked up by number; 302 also titles every message box in OK_Click.
        CancelButton.Text = DatabasePaths.GetText(109, "Cancel")
        InfoLabel.Text = DatabasePaths.GetText(306, "ShadowArchive rocks and gives you secured access to your valuable information.  Please login. Thanks.")
        UsernameLabel.Text = DatabasePaths.GetText(307, "User name:")
        PasswordLabel.Text = DatabasePaths.GetText(308, "Password:")
        Me.Text = DatabasePaths.GetText(302, "ShadowArchive Login")

    End Sub

End Class
