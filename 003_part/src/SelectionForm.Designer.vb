<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SelectionForm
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.InfoLabel = New System.Windows.Forms.Label()
        Me.FileList = New System.Windows.Forms.CheckedListBox()
        Me.DestinationLabel = New System.Windows.Forms.Label()
        Me.DestinationBox = New System.Windows.Forms.TextBox()
        Me.BrowseButton = New System.Windows.Forms.Button()
        Me.PrefixLabel = New System.Windows.Forms.Label()
        Me.PrefixBox = New System.Windows.Forms.TextBox()
        Me.ArchiveOption = New System.Windows.Forms.RadioButton()
        Me.RenameOption = New System.Windows.Forms.RadioButton()
        Me.SendProgress = New System.Windows.Forms.ProgressBar()
        Me.OkButton = New System.Windows.Forms.Button()
        Me.CancelBtn = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'InfoLabel
        '
        Me.InfoLabel.Location = New System.Drawing.Point(12, 9)
        Me.InfoLabel.Name = "InfoLabel"
        Me.InfoLabel.Size = New System.Drawing.Size(436, 20)
        Me.InfoLabel.UseMnemonic = False
        '
        'FileList
        '
        Me.FileList.CheckOnClick = True
        Me.FileList.HorizontalScrollbar = True
        Me.FileList.Location = New System.Drawing.Point(12, 32)
        Me.FileList.Name = "FileList"
        Me.FileList.Size = New System.Drawing.Size(436, 124)
        Me.FileList.TabIndex = 0
        '
        'DestinationLabel
        '
        Me.DestinationLabel.Location = New System.Drawing.Point(12, 168)
        Me.DestinationLabel.Name = "DestinationLabel"
        Me.DestinationLabel.Size = New System.Drawing.Size(80, 20)
        Me.DestinationLabel.Text = "&Destination:"
        '
        'DestinationBox
        '
        Me.DestinationBox.Location = New System.Drawing.Point(95, 165)
        Me.DestinationBox.Name = "DestinationBox"
        Me.DestinationBox.Size = New System.Drawing.Size(318, 20)
        Me.DestinationBox.TabIndex = 1
        '
        'BrowseButton
        '
        Me.BrowseButton.Location = New System.Drawing.Point(419, 164)
        Me.BrowseButton.Name = "BrowseButton"
        Me.BrowseButton.Size = New System.Drawing.Size(29, 22)
        Me.BrowseButton.TabIndex = 2
        Me.BrowseButton.Text = "..."
        '
        'PrefixLabel
        '
        Me.PrefixLabel.Location = New System.Drawing.Point(12, 197)
        Me.PrefixLabel.Name = "PrefixLabel"
        Me.PrefixLabel.Size = New System.Drawing.Size(80, 20)
        Me.PrefixLabel.Text = "&Prefix:"
        '
        'PrefixBox
        '
        Me.PrefixBox.Location = New System.Drawing.Point(95, 194)
        Me.PrefixBox.Name = "PrefixBox"
        Me.PrefixBox.Size = New System.Drawing.Size(150, 20)
        Me.PrefixBox.TabIndex = 3
        '
        'ArchiveOption
        '
        Me.ArchiveOption.Location = New System.Drawing.Point(12, 224)
        Me.ArchiveOption.Name = "ArchiveOption"
        Me.ArchiveOption.Size = New System.Drawing.Size(436, 20)
        Me.ArchiveOption.TabIndex = 4
        Me.ArchiveOption.Text = "Send the &archive as it is"
        '
        'RenameOption
        '
        Me.RenameOption.Checked = True
        Me.RenameOption.Location = New System.Drawing.Point(12, 247)
        Me.RenameOption.Name = "RenameOption"
        Me.RenameOption.Size = New System.Drawing.Size(436, 20)
        Me.RenameOption.TabIndex = 5
        Me.RenameOption.TabStop = True
        Me.RenameOption.Text = "Send the files it holds, under &new names"
        '
        'SendProgress
        '
        Me.SendProgress.Location = New System.Drawing.Point(12, 276)
        Me.SendProgress.Name = "SendProgress"
        Me.SendProgress.Size = New System.Drawing.Size(436, 16)
        '
        'OkButton
        '
        Me.OkButton.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.OkButton.Location = New System.Drawing.Point(254, 304)
        Me.OkButton.Name = "OkButton"
        Me.OkButton.Size = New System.Drawing.Size(94, 23)
        Me.OkButton.TabIndex = 6
        Me.OkButton.Text = "&OK"
        '
        'CancelBtn
        '
        Me.CancelBtn.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelBtn.Location = New System.Drawing.Point(354, 304)
        Me.CancelBtn.Name = "CancelBtn"
        Me.CancelBtn.Size = New System.Drawing.Size(94, 23)
        Me.CancelBtn.TabIndex = 7
        Me.CancelBtn.Text = "&Cancel"
        '
        'SelectionForm
        '
        Me.AcceptButton = Me.OkButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.CancelBtn
        Me.ClientSize = New System.Drawing.Size(460, 339)
        Me.Controls.Add(Me.InfoLabel)
        Me.Controls.Add(Me.FileList)
        Me.Controls.Add(Me.DestinationLabel)
        Me.Controls.Add(Me.DestinationBox)
        Me.Controls.Add(Me.BrowseButton)
        Me.Controls.Add(Me.PrefixLabel)
        Me.Controls.Add(Me.PrefixBox)
        Me.Controls.Add(Me.ArchiveOption)
        Me.Controls.Add(Me.RenameOption)
        Me.Controls.Add(Me.SendProgress)
        Me.Controls.Add(Me.OkButton)
        Me.Controls.Add(Me.CancelBtn)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SelectionForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Send files"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents InfoLabel As System.Windows.Forms.Label
    Friend WithEvents FileList As System.Windows.Forms.CheckedListBox
    Friend WithEvents DestinationLabel As System.Windows.Forms.Label
    Friend WithEvents DestinationBox As System.Windows.Forms.TextBox
    Friend WithEvents BrowseButton As System.Windows.Forms.Button
    Friend WithEvents PrefixLabel As System.Windows.Forms.Label
    Friend WithEvents PrefixBox As System.Windows.Forms.TextBox
    Friend WithEvents ArchiveOption As System.Windows.Forms.RadioButton
    Friend WithEvents RenameOption As System.Windows.Forms.RadioButton
    Friend WithEvents SendProgress As System.Windows.Forms.ProgressBar
    Friend WithEvents OkButton As System.Windows.Forms.Button
    Friend WithEvents CancelBtn As System.Windows.Forms.Button

End Class
