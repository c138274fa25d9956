<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PrintProgressForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PrintProgressForm))
        Me.btnCancel = New System.Windows.Forms.Button
        Me.lblStatus = New System.Windows.Forms.Label
        Me.btnHide = New System.Windows.Forms.Button
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel
        Me.ctlProgressPart = New System.Windows.Forms.ProgressBar
        Me.ctlProgress = New System.Windows.Forms.ProgressBar
        Me.lblDocProgress = New System.Windows.Forms.Label
        Me.lblTotalProgress = New System.Windows.Forms.Label
        Me.lblCurrentFolder = New System.Windows.Forms.Label
        Me.lblCurrentFolderValue = New System.Windows.Forms.Label
        Me.lblPrintQueue = New System.Windows.Forms.Label
        Me.printingProgress = New System.Windows.Forms.ProgressBar
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(156, 129)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(102, 27)
        Me.btnCancel.TabIndex = 11
        Me.btnCancel.Text = "Schließen"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'lblStatus
        '
        Me.lblStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus.Location = New System.Drawing.Point(9, 9)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(404, 19)
        Me.lblStatus.TabIndex = 13
        Me.lblStatus.Text = "--"
        Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btnHide
        '
        Me.btnHide.Location = New System.Drawing.Point(311, 174)
        Me.btnHide.Name = "btnHide"
        Me.btnHide.Size = New System.Drawing.Size(102, 27)
        Me.btnHide.TabIndex = 14
        Me.btnHide.Text = "Ausblenden"
        Me.btnHide.UseVisualStyleBackColor = True
        Me.btnHide.Visible = False
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 32.22506!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 67.77493!))
        Me.TableLayoutPanel1.Controls.Add(Me.ctlProgressPart, 1, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.ctlProgress, 1, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.lblDocProgress, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.lblTotalProgress, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.lblCurrentFolder, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.lblCurrentFolderValue, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(12, 30)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.Padding = New System.Windows.Forms.Padding(5)
        Me.TableLayoutPanel1.RowCount = 3
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(401, 93)
        Me.TableLayoutPanel1.TabIndex = 19
        '
        'ctlProgressPart
        '
        Me.ctlProgressPart.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ctlProgressPart.Location = New System.Drawing.Point(133, 35)
        Me.ctlProgressPart.Name = "ctlProgressPart"
        Me.ctlProgressPart.Size = New System.Drawing.Size(260, 21)
        Me.ctlProgressPart.TabIndex = 20
        '
        'ctlProgress
        '
        Me.ctlProgress.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ctlProgress.Location = New System.Drawing.Point(133, 62)
        Me.ctlProgress.Name = "ctlProgress"
        Me.ctlProgress.Size = New System.Drawing.Size(260, 23)
        Me.ctlProgress.TabIndex = 21
        '
        'lblDocProgress
        '
        Me.lblDocProgress.AutoSize = True
        Me.lblDocProgress.Location = New System.Drawing.Point(8, 39)
        Me.lblDocProgress.Margin = New System.Windows.Forms.Padding(3, 7, 3, 0)
        Me.lblDocProgress.Name = "lblDocProgress"
        Me.lblDocProgress.Size = New System.Drawing.Size(102, 13)
        Me.lblDocProgress.TabIndex = 23
        Me.lblDocProgress.Text = "Analysieren Dok.: "
        '
        'lblTotalProgress
        '
        Me.lblTotalProgress.AutoSize = True
        Me.lblTotalProgress.Location = New System.Drawing.Point(8, 66)
        Me.lblTotalProgress.Margin = New System.Windows.Forms.Padding(3, 7, 3, 0)
        Me.lblTotalProgress.Name = "lblTotalProgress"
        Me.lblTotalProgress.Size = New System.Drawing.Size(77, 13)
        Me.lblTotalProgress.TabIndex = 22
        Me.lblTotalProgress.Text = "Drucken Dok.:"
        '
        'lblCurrentFolder
        '
        Me.lblCurrentFolder.AutoSize = True
        Me.lblCurrentFolder.Location = New System.Drawing.Point(8, 9)
        Me.lblCurrentFolder.Margin = New System.Windows.Forms.Padding(3, 4, 3, 0)
        Me.lblCurrentFolder.Name = "lblCurrentFolder"
        Me.lblCurrentFolder.Size = New System.Drawing.Size(73, 13)
        Me.lblCurrentFolder.TabIndex = 24
        Me.lblCurrentFolder.Text = "Aktuelle ZDA:"
        '
        'lblCurrentFolderValue
        '
        Me.lblCurrentFolderValue.AutoEllipsis = True
        Me.lblCurrentFolderValue.Location = New System.Drawing.Point(133, 9)
        Me.lblCurrentFolderValue.Margin = New System.Windows.Forms.Padding(3, 4, 3, 0)
        Me.lblCurrentFolderValue.Name = "lblCurrentFolderValue"
        Me.lblCurrentFolderValue.Size = New System.Drawing.Size(260, 15)
        Me.lblCurrentFolderValue.TabIndex = 25
        '
        'lblPrintQueue
        '
        Me.lblPrintQueue.AutoSize = True
        Me.lblPrintQueue.ForeColor = System.Drawing.Color.ForestGreen
        Me.lblPrintQueue.Location = New System.Drawing.Point(12, 163)
        Me.lblPrintQueue.Margin = New System.Windows.Forms.Padding(3, 7, 3, 0)
        Me.lblPrintQueue.Name = "lblPrintQueue"
        Me.lblPrintQueue.Size = New System.Drawing.Size(92, 13)
        Me.lblPrintQueue.TabIndex = 17
        Me.lblPrintQueue.Text = "Anzahl in Queue"
        Me.lblPrintQueue.Visible = False
        '
        'printingProgress
        '
        Me.printingProgress.ForeColor = System.Drawing.Color.ForestGreen
        Me.printingProgress.Location = New System.Drawing.Point(12, 174)
        Me.printingProgress.Name = "printingProgress"
        Me.printingProgress.Size = New System.Drawing.Size(260, 23)
        Me.printingProgress.TabIndex = 20
        Me.printingProgress.Visible = False
        '
        'PrintProgressForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(414, 170)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.printingProgress)
        Me.Controls.Add(Me.lblPrintQueue)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Controls.Add(Me.btnHide)
        Me.Controls.Add(Me.lblStatus)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "PrintProgressForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "ZDA Exportprogramm"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents btnHide As System.Windows.Forms.Button
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents ctlProgressPart As System.Windows.Forms.ProgressBar
    Friend WithEvents ctlProgress As System.Windows.Forms.ProgressBar
    Friend WithEvents lblDocProgress As System.Windows.Forms.Label
    Friend WithEvents lblTotalProgress As System.Windows.Forms.Label
    Friend WithEvents lblCurrentFolder As System.Windows.Forms.Label
    Friend WithEvents lblCurrentFolderValue As System.Windows.Forms.Label
    Friend WithEvents lblPrintQueue As System.Windows.Forms.Label
    Friend WithEvents printingProgress As System.Windows.Forms.ProgressBar
End Class
