<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TabCtl
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Control Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.LayoutPanel = New System.Windows.Forms.TableLayoutPanel()
        Me.SearchListButton = New FlatButton()
        Me.DocListButton = New FlatButton()
        Me.ProcessedButton = New FlatButton()
        Me.LayoutPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'layoutPanel
        '
        Me.LayoutPanel.ColumnCount = 2
        Me.LayoutPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.LayoutPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.LayoutPanel.Controls.Add(Me.SearchListButton, 1, 0)
        Me.LayoutPanel.Controls.Add(Me.DocListButton, 0, 0)
        Me.LayoutPanel.Controls.Add(Me.ProcessedButton, 0, 1)
        Me.LayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LayoutPanel.Location = New System.Drawing.Point(0, 0)
        Me.LayoutPanel.Name = "layoutPanel"
        Me.LayoutPanel.RowCount = 2
        Me.LayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.LayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.LayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.LayoutPanel.Size = New System.Drawing.Size(241, 55)
        Me.LayoutPanel.TabIndex = 13
        '
        'btnSearchList
        '
        Me.SearchListButton.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SearchListButton.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.SearchListButton.FlatAppearance.BorderSize = 0
        Me.SearchListButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.SearchListButton.Font = New System.Drawing.Font("Segoe UI Symbol", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SearchListButton.Location = New System.Drawing.Point(123, 3)
        Me.SearchListButton.Name = "btnSearchList"
        Me.SearchListButton.Size = New System.Drawing.Size(115, 21)
        Me.SearchListButton.TabIndex = 18
        Me.SearchListButton.Tag = "1"
        Me.SearchListButton.Text = "Przeszukaj listy"
        Me.SearchListButton.UseVisualStyleBackColor = True
        '
        'btnDocList
        '
        Me.DocListButton.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.DocListButton.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DocListButton.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.DocListButton.FlatAppearance.BorderSize = 0
        Me.DocListButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.DocListButton.Location = New System.Drawing.Point(3, 3)
        Me.DocListButton.Name = "btnDocList"
        Me.DocListButton.Size = New System.Drawing.Size(114, 21)
        Me.DocListButton.TabIndex = 16
        Me.DocListButton.Tag = "0"
        Me.DocListButton.Text = "Lista dokumentów"
        Me.DocListButton.UseVisualStyleBackColor = False
        '
        'btnProcessed
        '
        Me.LayoutPanel.SetColumnSpan(Me.ProcessedButton, 2)
        Me.ProcessedButton.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ProcessedButton.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.ProcessedButton.FlatAppearance.BorderSize = 0
        Me.ProcessedButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ProcessedButton.Location = New System.Drawing.Point(3, 30)
        Me.ProcessedButton.Name = "btnProcessed"
        Me.ProcessedButton.Size = New System.Drawing.Size(235, 22)
        Me.ProcessedButton.TabIndex = 19
        Me.ProcessedButton.Tag = "3"
        Me.ProcessedButton.Text = "Dokumenty przetworzone"
        Me.ProcessedButton.UseVisualStyleBackColor = True
        '
        'TabCtl
        '
        Me.Controls.Add(Me.LayoutPanel)
        Me.Name = "TabCtl"
        Me.Size = New System.Drawing.Size(241, 55)
        Me.LayoutPanel.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents LayoutPanel As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents SearchListButton As FlatButton
    Friend WithEvents DocListButton As FlatButton
    Friend WithEvents ProcessedButton As FlatButton

End Class
