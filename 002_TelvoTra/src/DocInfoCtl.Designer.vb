<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DocInfoCtl
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.animatedGif = New System.Windows.Forms.PictureBox()
        Me.mnuDocInfo = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuNoTips = New System.Windows.Forms.ToolStripMenuItem()
        Me.toolTip = New System.Windows.Forms.ToolTip(Me.components)
        CType(Me.animatedGif, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.mnuDocInfo.SuspendLayout()
        Me.SuspendLayout()
        '
        'animatedGif
        '
        Me.animatedGif.Image = ResourceImages.GetBitmap1()
        Me.animatedGif.Location = New System.Drawing.Point(0, 0)
        Me.animatedGif.Name = "animatedGif"
        Me.animatedGif.Size = New System.Drawing.Size(54, 52)
        Me.animatedGif.TabIndex = 0
        Me.animatedGif.TabStop = False
        '
        'mnuDocInfo
        '
        Me.mnuDocInfo.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuNoTips})
        Me.mnuDocInfo.Name = "mnuDocInfo"
        Me.mnuDocInfo.ShowImageMargin = False
        Me.mnuDocInfo.Size = New System.Drawing.Size(208, 48)
        '
        'mnuNoTips
        '
        Me.mnuNoTips.Name = "mnuNoTips"
        Me.mnuNoTips.Size = New System.Drawing.Size(207, 22)
        Me.mnuNoTips.Text = "info"
        '
        'DocInfoCtl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Yellow
        Me.Controls.Add(Me.animatedGif)
        Me.Name = "DocInfoCtl"
        Me.Size = New System.Drawing.Size(54, 52)
        CType(Me.animatedGif, System.ComponentModel.ISupportInitialize).EndInit()
        Me.mnuDocInfo.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents animatedGif As System.Windows.Forms.PictureBox
    Friend WithEvents mnuDocInfo As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuNoTips As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents toolTip As System.Windows.Forms.ToolTip
End Class
