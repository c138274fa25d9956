<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DebugForm
    Inherits System.Windows.Forms.Form

    'Form überschreibt den Löschvorgang der Basisklasse, um Komponenten zu bereinigen.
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
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.debugListBox = New System.Windows.Forms.ListBox()
        Me.SuspendLayout()
        '
        'debugListBox
        '
        Me.debugListBox.FormattingEnabled = True
        Me.debugListBox.Location = New System.Drawing.Point(12, 12)
        Me.debugListBox.Name = "debugListBox"
        Me.debugListBox.Size = New System.Drawing.Size(339, 264)
        Me.debugListBox.TabIndex = 1
        '
        'debugForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(371, 288)
        Me.Controls.Add(Me.debugListBox)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "debugForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.Text = "debugForm"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents debugListBox As System.Windows.Forms.ListBox

End Class
