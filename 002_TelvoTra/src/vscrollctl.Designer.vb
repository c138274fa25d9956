<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class VScrollCtl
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

    Friend WithEvents vscrollBar As System.Windows.Forms.VScrollBar
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.vscrollBar = New System.Windows.Forms.VScrollBar()
        Me.SuspendLayout()
        '
        'VScrollBar
        '
        Me.vscrollBar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.vscrollBar.Location = New System.Drawing.Point(0, 0)
        Me.vscrollBar.Name = "VScrollBar"
        Me.vscrollBar.Size = New System.Drawing.Size(16, 171)
        Me.vscrollBar.TabIndex = 1
        '
        'VScrollCtl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.vscrollBar)
        Me.MinimumSize = New System.Drawing.Size(16, 12)
        Me.Name = "VScrollCtl"
        Me.Size = New System.Drawing.Size(16, 171)
        Me.ResumeLayout(False)

    End Sub

End Class
