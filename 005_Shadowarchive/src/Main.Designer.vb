<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Main
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso Not components Is Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Main))
        Me.FolderBrowser = New System.Windows.Forms.FolderBrowserDialog()
        Me.BottomPanel = New System.Windows.Forms.FlowLayoutPanel()
        Me.CloseButton = New System.Windows.Forms.Button()
        Me.RunButton = New System.Windows.Forms.Button()
        Me.MainTablePanel = New System.Windows.Forms.TableLayoutPanel()
        Me.ArchiveLabel = New System.Windows.Forms.Label()
        Me.SelectOutputDirButton = New System.Windows.Forms.Button()
        Me.ExportPathBox = New System.Windows.Forms.TextBox()
        Me.OutputDirLabel = New System.Windows.Forms.Label()
        Me.SelectArchiveButton = New System.Windows.Forms.Button()
        Me.ArchivePathBox = New System.Windows.Forms.TextBox()
        Me.ArchiveFileDialog = New System.Windows.Forms.OpenFileDialog()
        Me.PdfaGroupBox = New System.Windows.Forms.GroupBox()
        Me.UpdateCheckBox = New System.Windows.Forms.CheckBox()
        Me.MetaDataExportCheckBox = New System.Windows.Forms.CheckBox()
        Me.TelvoTraDocsCheckBox = New System.Windows.Forms.CheckBox()
        Me.OtherDocsCheckBox = New System.Windows.Forms.CheckBox()
        Me.BottomPanel.SuspendLayout()
        Me.MainTablePanel.SuspendLayout()
        Me.PdfaGroupBox.SuspendLayout()
        Me.SuspendLayout()
        '
        'BottomPanel
        '
        Me.BottomPanel.Controls.Add(Me.CloseButton)
        Me.BottomPanel.Controls.Add(Me.RunButton)
        Me.BottomPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.BottomPanel.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft
        Me.BottomPanel.Location = New System.Drawing.Point(10, 160)
        Me.BottomPanel.MaximumSize = New System.Drawing.Size(0, 30)
        Me.BottomPanel.Name = "BottomPanel"
        Me.BottomPanel.Size = New System.Drawing.Size(464, 30)
        Me.BottomPanel.TabIndex = 14
        '
        'CloseButton
        '
        Me.CloseButton.Location = New System.Drawing.Point(368, 3)
        Me.CloseButton.Name = "CloseButton"
        Me.CloseButton.Size = New System.Drawing.Size(93, 25)
        Me.CloseButton.TabIndex = 11
        Me.CloseButton.Text = "Close"
        Me.CloseButton.UseVisualStyleBackColor = True
        '
        'RunButton
        '
        Me.RunButton.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.RunButton.Location = New System.Drawing.Point(269, 3)
        Me.RunButton.Name = "RunButton"
        Me.RunButton.Size = New System.Drawing.Size(93, 25)
        Me.RunButton.TabIndex = 10
        Me.RunButton.Text = "Run"
        Me.RunButton.UseVisualStyleBackColor = True
        '
        'MainTablePanel
        '
        Me.MainTablePanel.ColumnCount = 3
        Me.MainTablePanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.MainTablePanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.MainTablePanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.MainTablePanel.Controls.Add(Me.ArchiveLabel, 0, 0)
        Me.MainTablePanel.Controls.Add(Me.SelectOutputDirButton, 2, 1)
        Me.MainTablePanel.Controls.Add(Me.ExportPathBox, 1, 1)
        Me.MainTablePanel.Controls.Add(Me.OutputDirLabel, 0, 1)
        Me.MainTablePanel.Controls.Add(Me.SelectArchiveButton, 2, 0)
        Me.MainTablePanel.Controls.Add(Me.ArchivePathBox, 1, 0)
        Me.MainTablePanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.MainTablePanel.Location = New System.Drawing.Point(10, 10)
        Me.MainTablePanel.Name = "MainTablePanel"
        Me.MainTablePanel.RowCount = 2
        Me.MainTablePanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 28.0!))
        Me.MainTablePanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 28.0!))
        Me.MainTablePanel.Size = New System.Drawing.Size(464, 55)
        Me.MainTablePanel.TabIndex = 21
        '
        'ArchiveLabel
        '
        Me.ArchiveLabel.AutoSize = True
        Me.ArchiveLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ArchiveLabel.Location = New System.Drawing.Point(3, 0)
        Me.ArchiveLabel.Name = "ArchiveLabel"
        Me.ArchiveLabel.Size = New System.Drawing.Size(70, 28)
        Me.ArchiveLabel.TabIndex = 0
        Me.ArchiveLabel.Text = "Source:"
        Me.ArchiveLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'SelectOutputDirButton
        '
        Me.SelectOutputDirButton.Dock = System.Windows.Forms.DockStyle.Right
        Me.SelectOutputDirButton.Location = New System.Drawing.Point(437, 31)
        Me.SelectOutputDirButton.Name = "SelectOutputDirButton"
        Me.SelectOutputDirButton.Size = New System.Drawing.Size(24, 22)
        Me.SelectOutputDirButton.TabIndex = 5
        Me.SelectOutputDirButton.Text = "..."
        Me.SelectOutputDirButton.UseVisualStyleBackColor = True
        '
        'ExportPathBox
        '
        Me.ExportPathBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ExportPathBox.Location = New System.Drawing.Point(79, 31)
        Me.ExportPathBox.Name = "ExportPathBox"
        Me.ExportPathBox.Size = New System.Drawing.Size(352, 20)
        Me.ExportPathBox.TabIndex = 4
        '
        'OutputDirLabel
        '
        Me.OutputDirLabel.AutoSize = True
        Me.OutputDirLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.OutputDirLabel.Location = New System.Drawing.Point(3, 28)
        Me.OutputDirLabel.Name = "OutputDirLabel"
        Me.OutputDirLabel.Size = New System.Drawing.Size(70, 28)
        Me.OutputDirLabel.TabIndex = 3
        Me.OutputDirLabel.Text = "Destination:"
        Me.OutputDirLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'SelectArchiveButton
        '
        Me.SelectArchiveButton.Dock = System.Windows.Forms.DockStyle.Right
        Me.SelectArchiveButton.Location = New System.Drawing.Point(437, 3)
        Me.SelectArchiveButton.Name = "SelectArchiveButton"
        Me.SelectArchiveButton.Size = New System.Drawing.Size(24, 22)
        Me.SelectArchiveButton.TabIndex = 2
        Me.SelectArchiveButton.Text = "..."
        Me.SelectArchiveButton.UseVisualStyleBackColor = True
        '
        'ArchivePathBox
        '
        Me.ArchivePathBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ArchivePathBox.Location = New System.Drawing.Point(79, 3)
        Me.ArchivePathBox.Name = "ArchivePathBox"
        Me.ArchivePathBox.Size = New System.Drawing.Size(352, 20)
        Me.ArchivePathBox.TabIndex = 1
        '
        'ArchiveFileDialog
        '
        Me.ArchiveFileDialog.FileName = "Choose Output Directory"
        '
        'PdfaGroupBox
        '
        Me.PdfaGroupBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PdfaGroupBox.Controls.Add(Me.UpdateCheckBox)
        Me.PdfaGroupBox.Controls.Add(Me.MetaDataExportCheckBox)
        Me.PdfaGroupBox.Controls.Add(Me.TelvoTraDocsCheckBox)
        Me.PdfaGroupBox.Controls.Add(Me.OtherDocsCheckBox)
        Me.PdfaGroupBox.Location = New System.Drawing.Point(10, 78)
        Me.PdfaGroupBox.Margin = New System.Windows.Forms.Padding(10)
        Me.PdfaGroupBox.Name = "PdfaGroupBox"
        Me.PdfaGroupBox.Size = New System.Drawing.Size(461, 69)
        Me.PdfaGroupBox.TabIndex = 22
        Me.PdfaGroupBox.TabStop = False
        Me.PdfaGroupBox.Text = "Archive"
        '
        'UpdateCheckBox
        '
        Me.UpdateCheckBox.AutoSize = True
        Me.UpdateCheckBox.Checked = True
        Me.UpdateCheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.UpdateCheckBox.Location = New System.Drawing.Point(17, 42)
        Me.UpdateCheckBox.Name = "UpdateCheckBox"
        Me.UpdateCheckBox.Size = New System.Drawing.Size(127, 17)
        Me.UpdateCheckBox.TabIndex = 9
        Me.UpdateCheckBox.Text = "Restore Metadata file"
        Me.UpdateCheckBox.UseVisualStyleBackColor = True
        '
        'MetaDataExportCheckBox
        '
        Me.MetaDataExportCheckBox.AutoSize = True
        Me.MetaDataExportCheckBox.Checked = True
        Me.MetaDataExportCheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.MetaDataExportCheckBox.Location = New System.Drawing.Point(17, 19)
        Me.MetaDataExportCheckBox.Name = "MetaDataExportCheckBox"
        Me.MetaDataExportCheckBox.Size = New System.Drawing.Size(103, 17)
        Me.MetaDataExportCheckBox.TabIndex = 8
        Me.MetaDataExportCheckBox.Text = "Extract OCR files"
        Me.MetaDataExportCheckBox.UseVisualStyleBackColor = True
        '
        'TelvoTraDocsCheckBox
        '
        Me.TelvoTraDocsCheckBox.AutoSize = True
        Me.TelvoTraDocsCheckBox.Checked = True
        Me.TelvoTraDocsCheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.TelvoTraDocsCheckBox.Enabled = False
        Me.TelvoTraDocsCheckBox.ForeColor = System.Drawing.Color.SeaGreen
        Me.TelvoTraDocsCheckBox.Location = New System.Drawing.Point(244, 42)
        Me.TelvoTraDocsCheckBox.Name = "TelvoTraDocsCheckBox"
        Me.TelvoTraDocsCheckBox.Size = New System.Drawing.Size(212, 17)
        Me.TelvoTraDocsCheckBox.TabIndex = 6
        Me.TelvoTraDocsCheckBox.Text = "Include non MVOFFICEPDF documents"
        Me.TelvoTraDocsCheckBox.UseVisualStyleBackColor = True
        Me.TelvoTraDocsCheckBox.Visible = False
        '
        'OtherDocsCheckBox
        '
        Me.OtherDocsCheckBox.AutoSize = True
        Me.OtherDocsCheckBox.Checked = True
        Me.OtherDocsCheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.OtherDocsCheckBox.ForeColor = System.Drawing.Color.ForestGreen
        Me.OtherDocsCheckBox.Location = New System.Drawing.Point(161, 19)
        Me.OtherDocsCheckBox.Name = "OtherDocsCheckBox"
        Me.OtherDocsCheckBox.Size = New System.Drawing.Size(295, 17)
        Me.OtherDocsCheckBox.TabIndex = 7
        Me.OtherDocsCheckBox.Text = "Overwrite existing documents (in case the file has already been exported)"
        Me.OtherDocsCheckBox.UseVisualStyleBackColor = True
        Me.OtherDocsCheckBox.Visible = False
        '
        'Main
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(484, 200)
        Me.Controls.Add(Me.PdfaGroupBox)
        Me.Controls.Add(Me.BottomPanel)
        Me.Controls.Add(Me.MainTablePanel)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(227, 227)
        Me.Name = "Main"
        Me.Padding = New System.Windows.Forms.Padding(10)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "RS Shadow Archive Exporter"
        Me.BottomPanel.ResumeLayout(False)
        Me.MainTablePanel.ResumeLayout(False)
        Me.MainTablePanel.PerformLayout()
        Me.PdfaGroupBox.ResumeLayout(False)
        Me.PdfaGroupBox.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents FolderBrowser As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents BottomPanel As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents MainTablePanel As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents SelectOutputDirButton As System.Windows.Forms.Button
    Friend WithEvents ExportPathBox As System.Windows.Forms.TextBox
    Friend WithEvents OutputDirLabel As System.Windows.Forms.Label
    Friend WithEvents SelectArchiveButton As System.Windows.Forms.Button
    Friend WithEvents ArchivePathBox As System.Windows.Forms.TextBox
    Friend WithEvents ArchiveLabel As System.Windows.Forms.Label
    Friend WithEvents ArchiveFileDialog As System.Windows.Forms.OpenFileDialog
    Friend WithEvents CloseButton As System.Windows.Forms.Button
    Friend WithEvents PdfaGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents MetaDataExportCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents TelvoTraDocsCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents OtherDocsCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents UpdateCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents RunButton As System.Windows.Forms.Button
End Class
