''' <summary>
''' The send dialog: the files to send (all checked at first), the destination folder, an optional
''' prefix for the copies' names, and for a main file whether to send the package itself or its
''' files renamed. A running export reports its progress here, and another instance of the program
''' can cancel the send; both come on a thread of their own.
''' </summary>
Friend NotInheritable Class SelectionForm

    Private userName As String = String.Empty
    Private password As String = String.Empty
    Private registrationCode As String = String.Empty

    Public Sub New()
        InitializeComponent()
        FontHelper.ApplyFonts(Me)
    End Sub

    Public Sub SetUser(ByVal user As String)
        userName = user
        InfoLabel.Text = userName & "  " & registrationCode
    End Sub

    Public Sub SetPassword(ByVal userPassword As String)
        password = userPassword
    End Sub

    Public Sub SetRegistrationCode(ByVal code As String)
        registrationCode = code
        InfoLabel.Text = userName & "  " & registrationCode
    End Sub

    Public Sub SetFiles(ByVal files As List(Of String))
        FileList.Items.Clear()
        For Each filePath As String In files
            FileList.Items.Add(filePath, True)
        Next
    End Sub

    ''' <summary>
    ''' The files left checked.
    ''' </summary>
    Public Function GetFiles() As List(Of String)
        Return FileList.CheckedItems.Cast(Of String)().ToList()
    End Function

    Public Sub SetArchiveOptionEnabled(ByVal enabled As Boolean)
        ArchiveOption.Enabled = enabled
    End Sub

    Public Sub SetRenameOptionEnabled(ByVal enabled As Boolean)
        RenameOption.Enabled = enabled
    End Sub

    Public Function GetDestination() As String
        Return DestinationBox.Text.Trim
    End Function

    Public Function HasPrefix() As Boolean
        Return GetPrefix().Length > 0
    End Function

    Public Function GetPrefix() As String
        Return PrefixBox.Text.Trim
    End Function

    Public Sub SetProgress(ByVal current As Integer, ByVal total As Integer)
        If InvokeRequired Then
            Invoke(New Action(Of Integer, Integer)(AddressOf SetProgress), current, total)
        Else
            SendProgress.Maximum = total
            SendProgress.Value = Math.Max(0, Math.Min(current, total))
        End If
    End Sub

    ''' <summary>
    ''' Closes the dialog as if Cancel had been pressed.
    ''' </summary>
    Public Sub CancelSend()
        If InvokeRequired Then
            Invoke(New Action(AddressOf CancelSend))
        Else
            DialogResult = DialogResult.Cancel
        End If
    End Sub

    Private Sub BrowseButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BrowseButton.Click
        Using dialog As New FolderBrowserDialog()
            dialog.SelectedPath = DestinationBox.Text
            If dialog.ShowDialog(Me) = DialogResult.OK Then DestinationBox.Text = dialog.SelectedPath
        End Using
    End Sub

End Class
