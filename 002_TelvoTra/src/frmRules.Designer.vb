<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRules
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRules))
        Me.ButtonLayout = New System.Windows.Forms.TableLayoutPanel()
        Me.CancelButton = New System.Windows.Forms.Button()
        Me.NextButton = New System.Windows.Forms.Button()
        Me.PrevButton = New System.Windows.Forms.Button()
        Me.Icons = New System.Windows.Forms.ImageList(Me.components)
        Me.TargetPanel = New System.Windows.Forms.Panel()
        Me.BrowseButton = New System.Windows.Forms.Button()
        Me.TargetFolderBox = New System.Windows.Forms.TextBox()
        Me.TargetFolderLabel = New System.Windows.Forms.Label()
        Me.DocNameBox = New System.Windows.Forms.TextBox()
        Me.InfoLabel = New System.Windows.Forms.Label()
        Me.DocNameLabel = New System.Windows.Forms.Label()
        Me.EditPanel = New System.Windows.Forms.Panel()
        Me.ConditionsLabel = New System.Windows.Forms.Label()
        Me.RuleDescriptionBox = New System.Windows.Forms.TextBox()
        Me.RuleDescriptionLabel = New System.Windows.Forms.Label()
        Me.ConditionEditor = New ConditionPanel(Me.components)
        Me.PanelsGroup = New System.Windows.Forms.GroupBox()
        Me.RulesPanel = New System.Windows.Forms.Panel()
        Me.MoveDownButton = New System.Windows.Forms.Button()
        Me.MoveUpButton = New System.Windows.Forms.Button()
        Me.RemoveRuleButton = New System.Windows.Forms.Button()
        Me.EditRuleButton = New System.Windows.Forms.Button()
        Me.RulesList = New System.Windows.Forms.ListView()
        Me.NameColumn = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.PriorityColumn = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.NewRuleButton = New System.Windows.Forms.Button()
        Me.HelpButton = New System.Windows.Forms.Button()
        Me.ToolTips = New System.Windows.Forms.ToolTip(Me.components)
        Me.ButtonLayout.SuspendLayout()
        Me.TargetPanel.SuspendLayout()
        Me.EditPanel.SuspendLayout()
        Me.PanelsGroup.SuspendLayout()
        Me.RulesPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'ButtonLayout
        '
        Me.ButtonLayout.ColumnCount = 3
        Me.ButtonLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33!))
        Me.ButtonLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33!))
        Me.ButtonLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.34!))
        Me.ButtonLayout.Controls.Add(Me.CancelButton, 2, 0)
        Me.ButtonLayout.Controls.Add(Me.NextButton, 1, 0)
        Me.ButtonLayout.Controls.Add(Me.PrevButton, 0, 0)
        Me.ButtonLayout.Location = New System.Drawing.Point(226, 317)
        Me.ButtonLayout.Margin = New System.Windows.Forms.Padding(0)
        Me.ButtonLayout.Name = "TableLayoutPanel1"
        Me.ButtonLayout.RowCount = 1
        Me.ButtonLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.ButtonLayout.Size = New System.Drawing.Size(264, 30)
        Me.ButtonLayout.TabIndex = 3
        '
        'CancelButton
        '
        Me.CancelButton.Location = New System.Drawing.Point(177, 3)
        Me.CancelButton.Name = "btnCancel"
        Me.CancelButton.Size = New System.Drawing.Size(81, 24)
        Me.CancelButton.TabIndex = 6
        Me.CancelButton.Text = "Cancel"
        Me.CancelButton.UseVisualStyleBackColor = True
        '
        'NextButton
        '
        Me.NextButton.Location = New System.Drawing.Point(90, 3)
        Me.NextButton.Name = "btnNext"
        Me.NextButton.Size = New System.Drawing.Size(81, 24)
        Me.NextButton.TabIndex = 4
        Me.NextButton.Text = "Next >"
        Me.NextButton.UseVisualStyleBackColor = True
        '
        'PrevButton
        '
        Me.PrevButton.Location = New System.Drawing.Point(3, 3)
        Me.PrevButton.Name = "btnPrev"
        Me.PrevButton.Size = New System.Drawing.Size(81, 24)
        Me.PrevButton.TabIndex = 5
        Me.PrevButton.Text = "< Previous"
        Me.PrevButton.UseVisualStyleBackColor = True
        '
        'Icons
        '
        Me.Icons.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit
        Me.Icons.ImageSize = New System.Drawing.Size(16, 16)
        Me.Icons.TransparentColor = System.Drawing.Color.Transparent
        '
        'TargetPanel
        '
        Me.TargetPanel.Controls.Add(Me.BrowseButton)
        Me.TargetPanel.Controls.Add(Me.TargetFolderBox)
        Me.TargetPanel.Controls.Add(Me.TargetFolderLabel)
        Me.TargetPanel.Controls.Add(Me.DocNameBox)
        Me.TargetPanel.Controls.Add(Me.InfoLabel)
        Me.TargetPanel.Controls.Add(Me.DocNameLabel)
        Me.TargetPanel.Location = New System.Drawing.Point(15, 19)
        Me.TargetPanel.Name = "targetPanel"
        Me.TargetPanel.Size = New System.Drawing.Size(443, 265)
        Me.TargetPanel.TabIndex = 8
        '
        'BrowseButton
        '
        Me.BrowseButton.Location = New System.Drawing.Point(299, 152)
        Me.BrowseButton.Name = "btnBrowse"
        Me.BrowseButton.Size = New System.Drawing.Size(71, 24)
        Me.BrowseButton.TabIndex = 12
        Me.BrowseButton.Text = "Browse..."
        Me.BrowseButton.UseVisualStyleBackColor = True
        '
        'TargetFolderBox
        '
        Me.TargetFolderBox.Location = New System.Drawing.Point(18, 152)
        Me.TargetFolderBox.Name = "txtTargetFolder"
        Me.TargetFolderBox.ReadOnly = True
        Me.TargetFolderBox.Size = New System.Drawing.Size(275, 20)
        Me.TargetFolderBox.TabIndex = 11
        '
        'TargetFolderLabel
        '
        Me.TargetFolderLabel.AutoSize = True
        Me.TargetFolderLabel.Location = New System.Drawing.Point(15, 136)
        Me.TargetFolderLabel.Name = "lblTargetFolder"
        Me.TargetFolderLabel.Size = New System.Drawing.Size(52, 13)
        Me.TargetFolderLabel.TabIndex = 10
        Me.TargetFolderLabel.Text = "目标位置："
        '
        'DocNameBox
        '
        Me.DocNameBox.Location = New System.Drawing.Point(18, 99)
        Me.DocNameBox.Name = "txtDocName"
        Me.DocNameBox.Size = New System.Drawing.Size(275, 20)
        Me.DocNameBox.TabIndex = 9
        '
        'InfoLabel
        '
        Me.InfoLabel.Location = New System.Drawing.Point(15, 20)
        Me.InfoLabel.Name = "lblInfo"
        Me.InfoLabel.Size = New System.Drawing.Size(417, 58)
        Me.InfoLabel.TabIndex = 1
        Me.InfoLabel.Text = resources.GetString("lblInfo.Text")
        '
        'DocNameLabel
        '
        Me.DocNameLabel.AutoSize = True
        Me.DocNameLabel.Location = New System.Drawing.Point(15, 83)
        Me.DocNameLabel.Name = "lblDocName"
        Me.DocNameLabel.Size = New System.Drawing.Size(127, 13)
        Me.DocNameLabel.TabIndex = 8
        Me.DocNameLabel.Text = "文档名称（支持宏）："
        '
        'EditPanel
        '
        Me.EditPanel.Controls.Add(Me.ConditionsLabel)
        Me.EditPanel.Controls.Add(Me.RuleDescriptionBox)
        Me.EditPanel.Controls.Add(Me.RuleDescriptionLabel)
        Me.EditPanel.Controls.Add(Me.ConditionEditor)
        Me.EditPanel.Location = New System.Drawing.Point(15, 19)
        Me.EditPanel.Name = "editPanel"
        Me.EditPanel.Size = New System.Drawing.Size(443, 265)
        Me.EditPanel.TabIndex = 10
        '
        'ConditionsLabel
        '
        Me.ConditionsLabel.AutoSize = True
        Me.ConditionsLabel.Location = New System.Drawing.Point(11, 65)
        Me.ConditionsLabel.Name = "lblConditions"
        Me.ConditionsLabel.Size = New System.Drawing.Size(178, 13)
        Me.ConditionsLabel.TabIndex = 15
        Me.ConditionsLabel.Text = "如果文档的属性符合下列条件："
        '
        'RuleDescriptionBox
        '
        Me.RuleDescriptionBox.Location = New System.Drawing.Point(14, 29)
        Me.RuleDescriptionBox.Name = "txtRuleDescription"
        Me.RuleDescriptionBox.Size = New System.Drawing.Size(275, 20)
        Me.RuleDescriptionBox.TabIndex = 14
        '
        'RuleDescriptionLabel
        '
        Me.RuleDescriptionLabel.AutoSize = True
        Me.RuleDescriptionLabel.Location = New System.Drawing.Point(11, 13)
        Me.RuleDescriptionLabel.Name = "lblRuleDescription"
        Me.RuleDescriptionLabel.Size = New System.Drawing.Size(231, 13)
        Me.RuleDescriptionLabel.TabIndex = 13
        Me.RuleDescriptionLabel.Text = "为此规则输入描述（例如，会计部门的文档）："
        '
        'ConditionEditor
        '
        Me.ConditionEditor.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ConditionEditor.AutoScroll = True
        Me.ConditionEditor.BackColor = System.Drawing.Color.DarkKhaki
        Me.ConditionEditor.Location = New System.Drawing.Point(14, 84)
        Me.ConditionEditor.Name = "conditionPanel"
        Me.ConditionEditor.Size = New System.Drawing.Size(418, 168)
        Me.ConditionEditor.TabIndex = 16
        '
        'PanelsGroup
        '
        Me.PanelsGroup.Controls.Add(Me.TargetPanel)
        Me.PanelsGroup.Controls.Add(Me.EditPanel)
        Me.PanelsGroup.Controls.Add(Me.RulesPanel)
        Me.PanelsGroup.Location = New System.Drawing.Point(11, 8)
        Me.PanelsGroup.Name = "groupBoxPanels"
        Me.PanelsGroup.Size = New System.Drawing.Size(473, 297)
        Me.PanelsGroup.TabIndex = 11
        Me.PanelsGroup.TabStop = False
        '
        'RulesPanel
        '
        Me.RulesPanel.Controls.Add(Me.MoveDownButton)
        Me.RulesPanel.Controls.Add(Me.MoveUpButton)
        Me.RulesPanel.Controls.Add(Me.RemoveRuleButton)
        Me.RulesPanel.Controls.Add(Me.EditRuleButton)
        Me.RulesPanel.Controls.Add(Me.RulesList)
        Me.RulesPanel.Controls.Add(Me.NewRuleButton)
        Me.RulesPanel.Location = New System.Drawing.Point(15, 19)
        Me.RulesPanel.Name = "rulesPanel"
        Me.RulesPanel.Size = New System.Drawing.Size(443, 265)
        Me.RulesPanel.TabIndex = 10
        '
        'MoveDownButton
        '
        Me.MoveDownButton.Image = CType(resources.GetObject("btnMoveDown.Image"), System.Drawing.Image)
        Me.MoveDownButton.Location = New System.Drawing.Point(346, 155)
        Me.MoveDownButton.Name = "btnMoveDown"
        Me.MoveDownButton.Size = New System.Drawing.Size(24, 24)
        Me.MoveDownButton.TabIndex = 5
        Me.ToolTips.SetToolTip(Me.MoveDownButton, "从列表删除此规则")
        Me.MoveDownButton.UseVisualStyleBackColor = True
        '
        'MoveUpButton
        '
        Me.MoveUpButton.Image = CType(resources.GetObject("btnMoveUp.Image"), System.Drawing.Image)
        Me.MoveUpButton.Location = New System.Drawing.Point(346, 124)
        Me.MoveUpButton.Name = "btnMoveUp"
        Me.MoveUpButton.Size = New System.Drawing.Size(24, 25)
        Me.MoveUpButton.TabIndex = 4
        Me.ToolTips.SetToolTip(Me.MoveUpButton, "编辑所选规则")
        Me.MoveUpButton.UseVisualStyleBackColor = True
        '
        'RemoveRuleButton
        '
        Me.RemoveRuleButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.RemoveRuleButton.Location = New System.Drawing.Point(346, 68)
        Me.RemoveRuleButton.Name = "btnRemoveRule"
        Me.RemoveRuleButton.Size = New System.Drawing.Size(97, 24)
        Me.RemoveRuleButton.TabIndex = 3
        Me.RemoveRuleButton.Text = "Remove Rule"
        Me.RemoveRuleButton.UseVisualStyleBackColor = True
        '
        'EditRuleButton
        '
        Me.EditRuleButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.EditRuleButton.Location = New System.Drawing.Point(346, 29)
        Me.EditRuleButton.Name = "btnEditRule"
        Me.EditRuleButton.Size = New System.Drawing.Size(97, 24)
        Me.EditRuleButton.TabIndex = 2
        Me.EditRuleButton.Text = "Edit Rule"
        Me.EditRuleButton.UseVisualStyleBackColor = True
        '
        'RulesList
        '
        Me.RulesList.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.RulesList.CheckBoxes = True
        Me.RulesList.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.NameColumn, Me.PriorityColumn})
        Me.RulesList.FullRowSelect = True
        Me.RulesList.HideSelection = False
        Me.RulesList.Location = New System.Drawing.Point(0, 0)
        Me.RulesList.MultiSelect = False
        Me.RulesList.Name = "lvRules"
        Me.RulesList.Size = New System.Drawing.Size(340, 265)
        Me.RulesList.TabIndex = 0
        Me.RulesList.UseCompatibleStateImageBehavior = False
        Me.RulesList.View = System.Windows.Forms.View.Details
        '
        'NameColumn
        '
        Me.NameColumn.Text = "名称"
        Me.NameColumn.Width = 254
        '
        'PriorityColumn
        '
        Me.PriorityColumn.Text = "优先级"
        Me.PriorityColumn.Width = 63
        '
        'NewRuleButton
        '
        Me.NewRuleButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.NewRuleButton.Location = New System.Drawing.Point(346, 0)
        Me.NewRuleButton.Name = "btnNewRule"
        Me.NewRuleButton.Size = New System.Drawing.Size(97, 24)
        Me.NewRuleButton.TabIndex = 1
        Me.NewRuleButton.Text = "New Rule"
        Me.NewRuleButton.UseVisualStyleBackColor = True
        '
        'HelpButton
        '
        Me.HelpButton.Location = New System.Drawing.Point(11, 320)
        Me.HelpButton.Name = "btnHelp"
        Me.HelpButton.Size = New System.Drawing.Size(81, 24)
        Me.HelpButton.TabIndex = 7
        Me.HelpButton.Text = "Help"
        Me.HelpButton.UseVisualStyleBackColor = True
        '
        'frmRules
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(495, 358)
        Me.Controls.Add(Me.HelpButton)
        Me.Controls.Add(Me.PanelsGroup)
        Me.Controls.Add(Me.ButtonLayout)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmRules"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "处理规则向导"
        Me.ButtonLayout.ResumeLayout(False)
        Me.TargetPanel.ResumeLayout(False)
        Me.TargetPanel.PerformLayout()
        Me.EditPanel.ResumeLayout(False)
        Me.EditPanel.PerformLayout()
        Me.PanelsGroup.ResumeLayout(False)
        Me.RulesPanel.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ButtonLayout As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents NextButton As System.Windows.Forms.Button
    Friend WithEvents Icons As System.Windows.Forms.ImageList
    Friend WithEvents TargetPanel As System.Windows.Forms.Panel
    Friend WithEvents BrowseButton As System.Windows.Forms.Button
    Friend WithEvents TargetFolderBox As System.Windows.Forms.TextBox
    Friend WithEvents TargetFolderLabel As System.Windows.Forms.Label
    Friend WithEvents DocNameBox As System.Windows.Forms.TextBox
    Friend WithEvents InfoLabel As System.Windows.Forms.Label
    Friend WithEvents DocNameLabel As System.Windows.Forms.Label
    Friend WithEvents EditPanel As System.Windows.Forms.Panel
    Friend WithEvents ConditionsLabel As System.Windows.Forms.Label
    Friend WithEvents RuleDescriptionBox As System.Windows.Forms.TextBox
    Friend WithEvents RuleDescriptionLabel As System.Windows.Forms.Label
    Friend WithEvents ConditionEditor As ConditionPanel
    Friend WithEvents PanelsGroup As System.Windows.Forms.GroupBox
    Friend WithEvents RulesPanel As System.Windows.Forms.Panel
    Friend WithEvents RemoveRuleButton As System.Windows.Forms.Button
    Friend WithEvents EditRuleButton As System.Windows.Forms.Button
    Friend WithEvents RulesList As System.Windows.Forms.ListView
    Friend WithEvents NameColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents NewRuleButton As System.Windows.Forms.Button
    Friend WithEvents PrevButton As System.Windows.Forms.Button
    Friend WithEvents HelpButton As System.Windows.Forms.Button
    Friend WithEvents PriorityColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents MoveDownButton As System.Windows.Forms.Button
    Friend WithEvents MoveUpButton As System.Windows.Forms.Button
    Friend WithEvents ToolTips As System.Windows.Forms.ToolTip
End Class
