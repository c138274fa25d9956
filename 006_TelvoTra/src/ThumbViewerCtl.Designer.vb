Option Strict On
Option Explicit On

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ThumbViewerCtl
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    Friend WithEvents thumbControl As TelvoTra.ThumbViewer.ThumbControl
    <DebuggerStepThrough()> Private Sub InitializeComponent()
        thumbControl = New TelvoTra.ThumbViewer.ThumbControl
        SuspendLayout()
        '
        'thumbControl
        '
        thumbControl.AllowCOMThumbExtraction = True
        thumbControl.AllowDrag = False
        thumbControl.BackColor = System.Drawing.SystemColors.Window
        thumbControl.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        thumbControl.DocumentInfoMode = False
        thumbControl.Location = New System.Drawing.Point(3, 3)
        thumbControl.Name = "thumbControl"
        thumbControl.Size = New System.Drawing.Size(348, 220)
        thumbControl.TabIndex = 0
        thumbControl.Text = String.Empty
        '
        'ThumbViewerCtl
        '
        AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Controls.Add(thumbControl)
        Name = "ThumbViewerCtl"
        Size = New System.Drawing.Size(354, 226)
        ResumeLayout(False)

    End Sub

End Class
