' Drives a three-step wizard for maintaining document-processing rules that a rules manager holds
' and persists to a rules file. Step 0 lists the rules in a checkable list view sorted by
' priority. Step 1 edits a rule's description and conditions, and step 2 sets its document name
' and target folder, after which the rule is saved and the wizard returns to step 0. Both
' RulesManager and RulesFileName must be set, and whichever is assigned second triggers the load.
' A shared swapping flag stops the check-box handler from firing while the code itself adds or
' reorders rows, so only user clicks toggle and save a rule's Enabled state.
Imports TelvoTra.FTR

Public Class frmRules


    ''' <summary>
    ''' Orders list view items by the text of one subitem column, numerically when both texts parse
    ''' as integers and as strings otherwise. The form sorts on column 1, the priority column, so
    ''' rules appear in priority order.
    ''' </summary>
    Public Class ListViewItemComparer
        Implements System.Collections.IComparer

#Region " Variable declarations "
        ''' <summary>
        ''' SortOrder.None makes every pair compare as equal.
        ''' </summary>
        Private current_direction As SortOrder = SortOrder.Ascending
        ''' <summary>
        ''' Zero-based subitem index; subitem 0 is the item's own text.
        ''' </summary>
        Private column As Integer = 0
#End Region

#Region " Class initialization "
        Public Sub New()
        End Sub

        Public Sub New(ByVal nColumn As Integer)
            column = nColumn
        End Sub
#End Region

#Region " Public class properties "
        Public Property Sorting() As SortOrder
            Get
                Return current_direction
            End Get
            Set(ByVal Value As SortOrder)
                current_direction = Value
            End Set
        End Property

        Public Property SortColumn() As Integer
            Get
                Return column
            End Get
            Set(ByVal Value As Integer)
                column = Value
            End Set
        End Property
#End Region

        ''' <summary>
        ''' Casts both arguments to ListViewItem and compares the chosen subitem. Descending order
        ''' simply negates the ascending result. Any exception, such as a non-ListViewItem argument
        ''' or a column index past an item's subitems, is swallowed and the pair is reported as
        ''' equal.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare

            Try
                If (Me.current_direction = SortOrder.None) Then
                    Return 0
                Else
                    If (current_direction = SortOrder.Ascending) Then
                        Return CompareText(CType(x, ListViewItem).SubItems(column).Text, CType(y, ListViewItem).SubItems(column).Text)
                    Else
                        Return -(CompareText(CType(x, ListViewItem).SubItems(column).Text, CType(y, ListViewItem).SubItems(column).Text))
                    End If
                End If
            Catch
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' Uses a numeric comparison only when both strings parse, so "10" sorts after "9" instead
        ''' of before it. If either string fails to parse, as with "9" and "abc", String.Compare
        ''' decides with culture-sensitive, case-sensitive rules.
        ''' </summary>
        Private Shared Function CompareText(ByVal a As String, ByVal b As String) As Integer
            Dim na As Integer
            Dim nb As Integer
            If Integer.TryParse(a, na) AndAlso Integer.TryParse(b, nb) Then
                Return na.CompareTo(nb)
            End If
            Return String.Compare(a, b)
        End Function
    End Class

    Private m_ComUtils As ComUtils
    Private m_RulesManager As TelvoTra.FTR.RulesMngr
    ''' <summary>
    ''' Current wizard step, 0 to 2; only SetStep changes it.
    ''' </summary>
    Private m_step As Integer
    ''' <summary>
    ''' Description of the rule being edited, or empty for a new rule. It is the lookup key when
    ''' saving and lets an unchanged description pass the uniqueness check.
    ''' </summary>
    Private m_ruleLastEdit As String
    Private m_strRulesFullFileName As String

    Friend Property ComHelper() As ComUtils
        Get
            Return m_ComUtils
        End Get
        Set(ByVal Value As ComUtils)
            m_ComUtils = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting the manager reloads the list only when the rules file already exists; otherwise
    ''' loading waits until RulesFileName is assigned.
    ''' </summary>
    Friend Property RulesManager() As TelvoTra.FTR.RulesMngr
        Get
            Return m_RulesManager
        End Get
        Set(ByVal Value As TelvoTra.FTR.RulesMngr)
            m_RulesManager = Value
            If (IO.File.Exists(m_strRulesFullFileName)) Then
                OnNewRule()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Setting the path reloads as soon as a manager is present, whether or not the file exists.
    ''' </summary>
    Public Property RulesFileName() As String
        Get
            Return m_strRulesFullFileName
        End Get
        Set(ByVal Value As String)
            m_strRulesFullFileName = Value
            If Not Me.RulesManager Is Nothing Then
                OnNewRule()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Builds a row with the description as item text and the priority as subitem 1, sets its check
    ''' box from Enabled, and adds the row to the list itself. Callers use the returned row only to
    ''' select it. Rows are matched back to rules by text through GetRuleByText, so descriptions act
    ''' as keys throughout the form.
    ''' </summary>
    Private Function GetListViewItem(ByVal rule As TelvoTra.FTR.ProcessingRule) As ListViewItem
        Dim lvItem As ListViewItem = New ListViewItem(rule.Description)
        lvItem.SubItems.Add(String.Format("{0}", rule.Priority))
        ' Setting Checked on a row in the list can raise ItemCheck, which is why callers raise
        ' m_bIsSwappingElements before building rows.
        lvItem.Checked = rule.Enabled
        RulesList.Items.Add(lvItem)

        Return lvItem
    End Function

    ''' <summary>
    ''' True while code changes rows or priorities; OnItemCheck ignores check events during that
    ''' time.
    ''' </summary>
    Private m_bIsSwappingElements As Boolean

    ''' <summary>
    ''' Reloads the rules from the file and rebuilds every row, then sorts them by priority. Edit
    ''' and Remove are enabled only when at least one rule exists.
    ''' </summary>
    Private Sub OnNewRule()
        Dim rule As TelvoTra.FTR.ProcessingRule
        m_bIsSwappingElements = True
        RulesManager.LoadRules(m_strRulesFullFileName)
        RulesList.Items.Clear()
        For Each rule In RulesManager.Rules
            GetListViewItem(rule)
        Next
        m_bIsSwappingElements = False
        ' Rows are added in the manager's order, so this sort is what puts them in priority order.
        RulesList.Sort()
        EditRuleButton.Enabled = RulesManager.Rules.Count > 0
        RemoveRuleButton.Enabled = EditRuleButton.Enabled
    End Sub

    Private Sub OnSaveRules()
        RulesManager.SaveRules(m_strRulesFullFileName)
        EditRuleButton.Enabled = RulesManager.Rules.Count > 0
        RemoveRuleButton.Enabled = EditRuleButton.Enabled
    End Sub

    ''' <summary>
    ''' Edit and Remove need exactly one selected row. Move Up is disabled for the first row and
    ''' Move Down for the last. For example, with three rows and index 2 selected, Up is enabled and
    ''' Down is disabled because 2 &lt; 2 is false.
    ''' </summary>
    Private Sub OnUpdateControls()
        Dim hasSelection As Boolean = RulesList.SelectedItems.Count = 1
        EditRuleButton.Enabled = hasSelection
        RemoveRuleButton.Enabled = hasSelection
        If hasSelection Then
            MoveUpButton.Enabled = RulesList.SelectedItems(0).Index > 0
            MoveDownButton.Enabled = RulesList.SelectedItems(0).Index < (RulesList.Items.Count - 1)
        Else
            MoveUpButton.Enabled = False
            MoveDownButton.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Steps outside 0 to 2 are ignored and m_step keeps its value. All three panels are hidden
    ''' first, then only the panel for the requested step is shown.
    ''' </summary>
    Public Sub SetStep(ByVal nStep As Integer)
        If nStep >= 0 And nStep < 3 Then
            Me.RulesPanel.Visible = False
            Me.EditPanel.Visible = False
            Me.TargetPanel.Visible = False

            Select Case nStep
                Case 0
                    Me.RulesPanel.Visible = True
                    Me.NextButton.Text = LocaleSettings.GetLocalizedString(113, "Next >")
                    Me.CancelButton.Text = LocaleSettings.GetLocalizedString(112, "Cancel")
                    Me.PrevButton.Enabled = False
                    ' Next is disabled on the list step, so the list is left through New Rule or
                    ' Edit Rule.
                    Me.NextButton.Enabled = False
                    OnUpdateControls()
                Case 1
                    Me.EditPanel.Visible = True
                    Me.NextButton.Text = LocaleSettings.GetLocalizedString(113, "Next >")
                    Me.CancelButton.Text = LocaleSettings.GetLocalizedString(131, "Cancel Edit")
                    Me.PrevButton.Enabled = True
                    Me.NextButton.Enabled = True
                    Me.RuleDescriptionBox.Focus()
                Case 2
                    Me.TargetPanel.Visible = True
                    ' On the last step Next reads Finish, and OnNext saves the rule when it is
                    ' clicked.
                    Me.NextButton.Text = LocaleSettings.GetLocalizedString(132, "Finish")
                    Me.CancelButton.Text = LocaleSettings.GetLocalizedString(131, "Cancel Edit")
                    Me.PrevButton.Enabled = True
                    Me.NextButton.Enabled = True
                    Me.DocNameBox.Focus()
            End Select

            m_step = nStep
        End If
    End Sub

    ''' <summary>
    ''' Releases the helper's resources when the form closes, but only if a helper was supplied.
    ''' </summary>
    Private Sub OnFormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        If (Not (m_ComUtils Is Nothing)) Then
            m_ComUtils.ReleaseWord()
        End If
    End Sub
    ''' <summary>
    ''' Sets localized texts, each looked up by a numeric ID with a fallback. It then fills the
    ''' condition editor's choices, installs the comparer sorting ascending on column 1, and shows
    ''' step 0.
    ''' </summary>
    Private Sub OnFormLoad(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Load images first
        Dim imageNewRule As Bitmap = ResourceImages.GetBitmap4()
        Dim imageModifyRule As Bitmap = ResourceImages.GetBitmap2()
        ' Put texts
        Me.InfoLabel.Text = LocaleSettings.GetLocalizedString(135, "Enter the document name and choose the target folder for documents that match this rule.")
        Me.CancelButton.Text = LocaleSettings.GetLocalizedString(112, "Cancel")
        Me.NextButton.Text = LocaleSettings.GetLocalizedString(113, "Next >")
        Me.PrevButton.Text = LocaleSettings.GetLocalizedString(114, "< Previous")

        Me.BrowseButton.Text = LocaleSettings.GetLocalizedString(115, "Browse...")

        Me.TargetFolderLabel.Text = LocaleSettings.GetLocalizedString(116, "目标位置：")

        Me.DocNameLabel.Text = LocaleSettings.GetLocalizedString(117, "文档名称（支持宏）：")
        Me.ConditionsLabel.Text = LocaleSettings.GetLocalizedString(118, "如果文档的属性符合下列条件：")

        Me.RuleDescriptionLabel.Text = LocaleSettings.GetLocalizedString(119, "为此规则输入描述（例如，会计部门的文档）：")

        Me.ToolTips.SetToolTip(Me.MoveDownButton, LocaleSettings.GetLocalizedString(120, "从列表删除此规则"))
        Me.ToolTips.SetToolTip(Me.MoveUpButton, LocaleSettings.GetLocalizedString(121, "编辑所选规则"))

        Me.RemoveRuleButton.Text = LocaleSettings.GetLocalizedString(122, "Remove Rule")
        Me.EditRuleButton.Text = LocaleSettings.GetLocalizedString(123, "Edit Rule")

        Me.NameColumn.Text = LocaleSettings.GetLocalizedString(124, "名称")
        Me.PriorityColumn.Text = LocaleSettings.GetLocalizedString(125, "优先级")
        Me.NewRuleButton.Text = LocaleSettings.GetLocalizedString(126, "New Rule")
        Me.HelpButton.Text = LocaleSettings.GetLocalizedString(127, "Help")
        Me.Text = LocaleSettings.GetLocalizedString(128, "处理规则向导")

        ' Load images in the image list
        Icons.Images.Add(imageNewRule)
        Icons.Images.Add(imageModifyRule)

        Me.ConditionEditor.BackColor = System.Drawing.SystemColors.ButtonFace

        Me.ConditionEditor.DocumentProperties.Clear()
        ' The values passed here become PropertyField on saved conditions. EditRule later maps
        ' them back through GetDocumentProperty.
        Me.ConditionEditor.DocumentProperties.Add(New ConditionPanel.DocumentProperty(Convert.ToInt32(2), LocaleSettings.GetLocalizedString(129, "Document property 2")))
        Me.ConditionEditor.DocumentProperties.Add(New ConditionPanel.DocumentProperty(Convert.ToInt32(1), LocaleSettings.GetLocalizedString(130, "Document property 1")))

        Me.ConditionEditor.MatchTypes.Clear()
        ' Both match types share the same compare type and differ only in Negate, so GetMatchType
        ' tells them apart by Negate.
        Me.ConditionEditor.MatchTypes.Add(New ConditionPanel.MatchType(Convert.ToInt32(2), LocaleSettings.GetLocalizedString(133, "matches"), False))
        Me.ConditionEditor.MatchTypes.Add(New ConditionPanel.MatchType(Convert.ToInt32(2), LocaleSettings.GetLocalizedString(134, "does not match"), True))

        m_bIsSwappingElements = False

        m_ruleComparer.Sorting = SortOrder.Ascending
        ' Column 1 holds the priority text, so the list sorts numerically by priority.
        m_ruleComparer.SortColumn = 1

        RulesList.ListViewItemSorter = m_ruleComparer
        SetStep(0)
    End Sub

    Private m_ruleComparer As New ListViewItemComparer

    ''' <summary>
    ''' Returns False without changing anything unless there is a description, a target folder and
    ''' at least one condition, with none invalid. An existing rule is found by its previous
    ''' description; otherwise a new rule is created. For an existing rule only the selected row's
    ''' text is updated, so the edited rule must still be the selected row. The file is saved before
    ''' returning True.
    ''' </summary>
    Private Function OnSaveCurrentRule() As Boolean
        Dim bIsNew As Boolean
        If Me.RuleDescriptionBox.Text.Length > 0 And Me.TargetFolderBox.Text.Length > 0 And Me.ConditionEditor.Conditions.Count > 0 And Not Me.ConditionEditor.HasInvalidConditions Then
            Dim rule As TelvoTra.FTR.ProcessingRule

            bIsNew = False
            If (m_ruleLastEdit.Length > 0) Then
                rule = Me.RulesManager.GetRuleByText(m_ruleLastEdit)
            Else
                rule = New TelvoTra.FTR.ProcessingRule()
                bIsNew = True
            End If
            rule.Description = Me.RuleDescriptionBox.Text.Trim
            rule.NameFormat = Me.DocNameBox.Text
            rule.VirtualPathFormat = Me.TargetFolderBox.Text.Trim()
            ' The editor becomes the only source of conditions, so conditions removed in the
            ' editor do not survive the save.
            rule.Conditions.Clear()
            If bIsNew Then
                ' Read before the Add below, so a new rule is placed last. With four rules, it
                ' gets priority 5.
                rule.Priority = Me.RulesManager.Rules.Count + 1
            End If
            ' Document Conditions
            For Each condItem As ConditionItem In Me.ConditionEditor.Conditions
                Dim cond As New TelvoTra.FTR.ProcessingRule.Condition
                cond.Argument = condItem.Argument
                cond.PropertyField = condItem.DocumentProperty.Value
                cond.ConditionCompareType = condItem.MatchType.ConditionCompareType
                cond.Negate = condItem.MatchType.Negate
                rule.Conditions.Add(cond)
            Next
            If bIsNew Then
                Me.RulesManager.Rules.Add(rule)
                Try
                    m_bIsSwappingElements = True
                    Dim lvItem As ListViewItem = GetListViewItem(rule)
                    ' Select the passed rule
                    lvItem.Selected = True
                    lvItem.EnsureVisible()
                Catch exc As Exception
                    LogModule.g_oLog.LogMessage(1, "Exception in OnSaveCurrentRule {0}", exc.ToString())
                Finally
                    m_bIsSwappingElements = False
                End Try
            Else
                ' Edited rules keep their priority, so only the row's description text needs
                ' updating.
                Dim lvItem As ListViewItem = Me.RulesList.SelectedItems(0)
                lvItem.Text = rule.Description
            End If
            OnSaveRules()
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Fills the edit fields from a rule. Passing Nothing starts a blank rule and clears
    ''' m_ruleLastEdit, which sends the later save down the new-rule path. A rule without conditions
    ''' gets one empty, selected condition, because the wizard requires at least one.
    ''' </summary>
    Private Sub EditRule(ByVal rule As TelvoTra.FTR.ProcessingRule)
        If rule Is Nothing Then
            rule = New TelvoTra.FTR.ProcessingRule()
            m_ruleLastEdit = [String].Empty
        Else
            m_ruleLastEdit = rule.Description
        End If
        Me.RuleDescriptionBox.Text = rule.Description
        Me.DocNameBox.Text = rule.NameFormat
        Me.TargetFolderBox.Text = rule.VirtualPathFormat
        Me.ConditionEditor.Clear()
        If rule.Conditions.Count = 0 Then
            Me.ConditionEditor.AddCondition().Selected = True
        Else
            For Each routingCond As TelvoTra.FTR.ProcessingRule.Condition In rule.Conditions
                Dim condItem As ConditionItem = Me.ConditionEditor.AddCondition()
                condItem.Argument = routingCond.Argument
                condItem.MatchType = Me.ConditionEditor.GetMatchType(routingCond.ConditionCompareType, routingCond.Negate)
                condItem.DocumentProperty = Me.ConditionEditor.GetDocumentProperty(routingCond.PropertyField)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Opens the helper's browse dialog, owned by this window. An empty result leaves the target
    ''' box unchanged.
    ''' </summary>
    Private Sub OnBrowse(ByVal sender As Object, ByVal e As System.EventArgs) Handles BrowseButton.Click
        If (m_ComUtils Is Nothing) Then
            Return
        End If
        Dim strTarget As String = m_ComUtils.BrowseDocument(Me.Handle.ToInt32())
        If (strTarget.Length > 0) Then
            Me.TargetFolderBox.Text = strTarget
        End If
    End Sub

    ''' <summary>
    ''' On the list step Cancel closes the form. On the edit steps it returns to the list without
    ''' saving, discarding the edits.
    ''' </summary>
    Private Sub OnCancel(ByVal sender As Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        If (m_step = 0) Then
            Me.Close()
        Else
            SetStep(0)
        End If
    End Sub

    Private Sub OnPrev(ByVal sender As Object, ByVal e As System.EventArgs) Handles PrevButton.Click
        If (m_step > 0) Then
            SetStep(m_step - 1)
        End If
    End Sub

    ''' <summary>
    ''' Validates the current step before advancing. Step 1 requires a description, rejects one
    ''' already used by another rule, and requires at least one condition with none invalid. The
    ''' uniqueness check is skipped when the text equals the description being edited. Step 2
    ''' requires a target folder, saves, and returns to the list.
    ''' </summary>
    Private Sub OnNext(ByVal sender As Object, ByVal e As System.EventArgs) Handles NextButton.Click
        If (m_step = 0) Then
            OnEditRule(sender, e)
        ElseIf (m_step = 1) Then
            If (Me.RuleDescriptionBox.Text.Trim.Length = 0) Then
                MessageBox.Show(LocaleSettings.GetLocalizedString(101, "Please enter a description for this rule."), LocaleSettings.GetLocalizedString(102, "Rules Wizard"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If
            If (Not Me.RuleDescriptionBox.Text.Equals(m_ruleLastEdit)) And (Me.RulesManager.GetRuleByText(Me.RuleDescriptionBox.Text.Trim) IsNot Nothing) Then
                MessageBox.Show(LocaleSettings.GetLocalizedString(103, "A rule with this description already exists."), LocaleSettings.GetLocalizedString(102, "Rules Wizard"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If
            If (Me.ConditionEditor.Conditions.Count = 0) Then
                MessageBox.Show(LocaleSettings.GetLocalizedString(104, "The rule must have at least one condition."), LocaleSettings.GetLocalizedString(102, "Rules Wizard"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If
            If (Me.ConditionEditor.HasInvalidConditions) Then
                MessageBox.Show(LocaleSettings.GetLocalizedString(105, "Some of the conditions are not valid."), LocaleSettings.GetLocalizedString(102, "Rules Wizard"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If
            SetStep(2)

        ElseIf (m_step = 2) Then
            If (Me.TargetFolderBox.Text.Trim.Length() = 0) Then
                MessageBox.Show(LocaleSettings.GetLocalizedString(106, "Please choose a target folder."), LocaleSettings.GetLocalizedString(102, "Rules Wizard"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If
            If (OnSaveCurrentRule()) Then
                OnSaveRules()
                SetStep(0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Starts step 1 with a blank rule.
    ''' </summary>
    Private Sub OnAddRule(ByVal sender As Object, ByVal e As System.EventArgs) Handles NewRuleButton.Click
        EditRule(Nothing)
        SetStep(1)
    End Sub

    ''' <summary>
    ''' Resolves the selected row to its rule by description text. If no rule matches, nothing
    ''' happens.
    ''' </summary>
    Private Sub OnEditRule(ByVal sender As System.Object, ByVal e As EventArgs) Handles EditRuleButton.Click
        If (Me.RulesList.SelectedItems.Count > 0) Then
            Dim strRuleText As String = (Me.RulesList.SelectedItems(0)).Text
            Dim rule As TelvoTra.FTR.ProcessingRule = Me.RulesManager.GetRuleByText(strRuleText)
            If (Not (rule Is Nothing)) Then
                EditRule(rule)
                SetStep(1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' After confirmation, removes the rule and closes the gap in priorities. For example, removing
    ''' priority 2 from rules 1 to 4 turns 3 and 4 into 2 and 3. It then saves, rebuilds the list
    ''' from the file, and refreshes the buttons.
    ''' </summary>
    Private Sub OnRemoveRule(ByVal sender As Object, ByVal e As EventArgs) Handles RemoveRuleButton.Click
        If (Me.RulesList.SelectedItems.Count > 0) Then
            Dim strRuleText As String = (Me.RulesList.SelectedItems(0)).Text
            Dim rule As TelvoTra.FTR.ProcessingRule = Me.RulesManager.GetRuleByText(strRuleText)
            If (Not (rule Is Nothing)) Then
                If (MessageBox.Show(String.Format(LocaleSettings.GetLocalizedString(107, "Do you want to remove the rule '{0}'?"), strRuleText), LocaleSettings.GetLocalizedString(108, "Remove Rule"), MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.Yes) Then
                    Dim j As Integer = rule.Priority
                    Me.RulesManager.Rules.Remove(rule)
                    ' Update the priority for all rules
                    For Each rule In Me.RulesManager.Rules
                        If (rule.Priority > j) Then
                            rule.Priority -= 1
                        End If
                    Next
                    OnSaveRules()
                    ' Reloading from the file just saved rebuilds the rows with the renumbered
                    ' priorities.
                    OnNewRule()
                    OnUpdateControls()
                End If
            End If
        End If
    End Sub

    Private Sub OnColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles RulesList.ColumnClick
    End Sub
    Private Sub OnDoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles RulesList.DoubleClick
    End Sub


    ''' <summary>
    ''' Applies only user clicks. NewValue is the state the box is about to take, and the change is
    ''' written to the file immediately.
    ''' </summary>
    Private Sub OnItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles RulesList.ItemCheck
        If Not m_bIsSwappingElements Then
            Dim rule As TelvoTra.FTR.ProcessingRule = Me.RulesManager.GetRuleByText(Me.RulesList.Items(e.Index).Text)
            If Not rule Is Nothing Then
                rule.Enabled = (e.NewValue = CheckState.Checked)
                Me.RulesManager.SaveRules(m_strRulesFullFileName)
            End If
        End If
    End Sub
    Private Sub OnSelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles RulesList.SelectedIndexChanged
        OnUpdateControls()
    End Sub

    Private Sub OnAddCondition(ByVal sender As ConditionItem, ByVal e As System.EventArgs) Handles ConditionEditor.OnAddCondition

    End Sub

    ''' <summary>
    ''' Blocks removal when only one condition is left, keeping the at-least-one-condition rule
    ''' while the user edits.
    ''' </summary>
    Private Sub OnRemoveCondition(ByVal sender As ConditionItem, ByVal e As ConditionPanel.RemoveConditionEventArgs) Handles ConditionEditor.OnRemoveCondition
        If (Me.ConditionEditor.ConditionCount = 1) Then
            MessageBox.Show(LocaleSettings.GetLocalizedString(104, "The rule must have at least one condition."), LocaleSettings.GetLocalizedString(102, "Rules Wizard"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            ' Set .Cancel = true so the condition is not deleted
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Opens the help file beside the executable at the wizard's intro topic. Any exception shows
    ''' an error message instead of propagating.
    ''' </summary>
    Private Sub OnHelp(ByVal sender As Object, ByVal e As System.EventArgs) Handles HelpButton.Click
        Try
            Dim strIndexFileName As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Application.ExecutablePath), "QuickSteps.chm")
            System.Windows.Forms.Help.ShowHelp(Me, strIndexFileName, "rulewizintro.htm")
        Catch ex As Exception
            MessageBox.Show(LocaleSettings.GetLocalizedString(109, "The help file could not be opened."), LocaleSettings.GetLocalizedString(110, "Error"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Exchanges the two rules' priorities and saves, then swaps the priority texts so the rows
    ''' match without a reload. Nothing changes unless both rows resolve to rules. Exceptions are
    ''' logged rather than raised, and the swapping flag is always cleared afterwards.
    ''' </summary>
    Private Sub SwapElements(ByVal item1 As System.Windows.Forms.ListViewItem, ByVal item2 As System.Windows.Forms.ListViewItem)
        Dim rule1 As TelvoTra.FTR.ProcessingRule
        Dim rule2 As TelvoTra.FTR.ProcessingRule
        rule1 = Me.RulesManager.GetRuleByText(item1.Text)
        rule2 = Me.RulesManager.GetRuleByText(item2.Text)
        Try
            If (Not rule1 Is Nothing And Not rule2 Is Nothing) Then
                m_bIsSwappingElements = True
                Dim k As Integer = rule1.Priority
                rule1.Priority = rule2.Priority
                rule2.Priority = k
                Me.RulesManager.SaveRules(m_strRulesFullFileName)
                ' Switch now the text for the second subitem
                Dim item As String = item1.SubItems(1).Text
                item1.SubItems(1).Text = item2.SubItems(1).Text
                item2.SubItems(1).Text = item
            End If
        Catch ex As Exception
            LogModule.g_oLog.LogMessage(1, "Error SwapItemElements: {0}", ex.ToString())
        Finally
            m_bIsSwappingElements = False
        End Try
    End Sub

    ''' <summary>
    ''' Swaps the selected rule with the row above and re-sorts. For example, a rule at index 2 with
    ''' priority 3 takes priority 2 and moves to index 1, which is then selected so the selection
    ''' follows it.
    ''' </summary>
    Private Sub OnMoveUp(ByVal sender As Object, ByVal e As EventArgs) Handles MoveUpButton.Click
        Dim i As Integer = Me.RulesList.SelectedItems(0).Index
        If (i > 0) Then
            ' Swap the two elements of the routing rule
            SwapElements(Me.RulesList.Items(i - 1), Me.RulesList.Items(i))
            Me.RulesList.Sort()
            Me.RulesList.Items(i - 1).Selected = True
            Me.RulesList.Focus()
            OnUpdateControls()
        End If
    End Sub

    ''' <summary>
    ''' Mirror of OnMoveUp. The rule at index i takes the next priority, moves to index i + 1 after
    ''' sorting, and that row is selected.
    ''' </summary>
    Private Sub OnMoveDown(ByVal sender As Object, ByVal e As EventArgs) Handles MoveDownButton.Click
        Dim i As Integer = Me.RulesList.SelectedItems(0).Index
        If ((i >= 0) And (i < (Me.RulesList.Items.Count - 1))) Then
            ' Swap the two elements of the routing rule
            SwapElements(Me.RulesList.Items(i), Me.RulesList.Items(i + 1))
            Me.RulesList.Sort()
            Me.RulesList.Items(i + 1).Selected = True
            Me.RulesList.Focus()
            OnUpdateControls()
        End If
    End Sub

    Private Sub OnInfoClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles InfoLabel.Click
    End Sub


End Class
