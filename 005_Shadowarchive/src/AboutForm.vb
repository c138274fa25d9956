''' <summary>
''' The about box the main form shows when it first appears: the program's registered title, its
''' version and build date, and whether this installation is registered.
''' </summary>
Public NotInheritable Class AboutForm
    Inherits Form

    Friend Sub New(ByVal settings As AppSettings)
        Dim validator As New LicenseValidator(Shadowarchive.Main.m_log)
        Dim lines As New List(Of String)
        lines.Add(validator.GetRegisteredTitle())
        lines.Add(BuildInfo.GetVersionText())
        If settings.IsUnregistered Then
            lines.Add("Unregistered: at most three documents of each folder are exported.")
        End If

        Dim info As New Label
        info.Text = String.Join(Environment.NewLine, lines.ToArray)
        info.AutoSize = True
        info.Location = New Point(12, 12)

        Dim okButton As New Button
        okButton.Text = "OK"
        okButton.DialogResult = DialogResult.OK
        okButton.Location = New Point(12, 80)

        Text = DatabasePaths.GetText(107, "RS Shadow Archive Exporter")
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        Padding = New Padding(0, 0, 12, 12)
        AcceptButton = okButton
        Controls.Add(info)
        Controls.Add(okButton)
    End Sub

End Class
