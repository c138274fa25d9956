Imports System.Reflection
Imports System.Windows.Forms
Imports TelvoTra
Imports TelvoTra.FTR

Namespace Part002
    ''' <summary>The rules wizard (frmRules) on a rules file, driven through its buttons as a user does.</summary>
    <Collection("Part002 forms")>
    Public Class RulesWizardTests
        Implements IDisposable

        Private ReadOnly m_dir As String = NewTempFolder()
        Private ReadOnly m_file As String = Path.Combine(m_dir, "rules.xml")

        Public Sub Dispose() Implements IDisposable.Dispose
            Directory.Delete(m_dir, True)
        End Sub

        Private Function OpenWizard() As frmRules
            Dim wizard As New frmRules
            wizard.RulesFileName = m_file
            wizard.RulesManager = New RulesMngr
            wizard.Show()
            Return wizard
        End Function

        Private Function SavedRules() As List(Of ProcessingRule)
            Dim rules As New RulesMngr
            rules.LoadRules(m_file)
            Return rules.Rules
        End Function

        ''' <summary>
        ''' Runs the action and answers each message box it shows; returns how many it showed.
        ''' </summary>
        Private Shared Function Answering(ByVal answer As DialogResult, ByVal action As Action) As Integer
            Dim nMessages As Integer = 0
            Using timer As New Timer With {.Interval = 50}
                AddHandler timer.Tick, Sub()
                                           For Each frm As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal AndAlso Not f.InvokeRequired).ToList()
                                               nMessages += 1
                                               frm.DialogResult = answer
                                           Next
                                       End Sub
                timer.Start()
                action()
            End Using
            Return nMessages
        End Function

        ''' <summary>
        ''' A click on the button. Its own handler runs even while a modal window of another test
        ''' disables the wizard.
        ''' </summary>
        Private Shared Sub Click(ByVal button As Button)
            GetType(Button).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(button, {EventArgs.Empty})
        End Sub

        ''' <summary>New rule: description and condition, then name format and target, saved on Finish.</summary>
        Private Shared Sub AddRule(ByVal wizard As frmRules, ByVal sDescription As String, ByVal sArgument As String)
            Click(wizard.NewRuleButton)
            wizard.RuleDescriptionBox.Text = sDescription
            wizard.ConditionEditor.Conditions(0).Argument = sArgument
            Click(wizard.NextButton)
            Assert.True(wizard.TargetPanel.Visible)
            Click(wizard.PrevButton)
            Assert.True(wizard.EditPanel.Visible)
            Click(wizard.NextButton)
            wizard.DocNameBox.Text = sDescription & "-%n"
            wizard.TargetFolderBox.Text = "/archive/" & sDescription
            Click(wizard.NextButton)
            Assert.True(wizard.RulesPanel.Visible)
        End Sub

        <Fact>
        Public Sub Priorities_SortAsNumbers()
            Dim two As New ListViewItem(New String() {"B", "2"})
            Dim ten As New ListViewItem(New String() {"A", "10"})
            Assert.True(New frmRules.ListViewItemComparer(1).Compare(two, ten) < 0)
        End Sub

        <Fact>
        Public Sub NewRule_IsSavedWithItsConditionAndTarget()
            Using wizard As frmRules = OpenWizard()
                AddRule(wizard, "Invoices", "invoice")
                Assert.Equal(1, wizard.RulesList.Items.Count)
            End Using
            Dim rule As ProcessingRule = SavedRules().Single()
            Assert.Equal("Invoices", rule.Description)
            Assert.Equal("Invoices-%n", rule.NameFormat)
            Assert.Equal("/archive/Invoices", rule.VirtualPathFormat)
            Assert.Equal(1, rule.Priority)
            Assert.True(rule.Enabled)
            Dim condition As ProcessingRule.Condition = rule.Conditions.Single()
            Assert.Equal("invoice", condition.Argument)
            Assert.Equal(ProcessingRule.Condition.PropertyFieldsEnum.ContentField, condition.PropertyField)
            Assert.False(condition.Negate)
        End Sub

        <Fact>
        Public Sub EditMoveAndRemove_RewriteTheFile()
            Using wizard As frmRules = OpenWizard()
                AddRule(wizard, "Invoices", "invoice")
                AddRule(wizard, "Letters", "dear")
                AddRule(wizard, "Orders", "order")
            End Using
            Using wizard As frmRules = OpenWizard()
                Assert.Equal({"Invoices", "Letters", "Orders"}, wizard.RulesList.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text))
                ' Edit the second rule: a new description and a negated condition.
                wizard.RulesList.Items(1).Selected = True
                Click(wizard.EditRuleButton)
                Assert.Equal("dear", wizard.ConditionEditor.Conditions(0).Argument)
                wizard.RuleDescriptionBox.Text = "Mail"
                wizard.ConditionEditor.Conditions(0).MatchType = wizard.ConditionEditor.MatchTypes(1)
                Click(wizard.NextButton)
                Click(wizard.NextButton)
                ' Move it up above the first, then remove the first rule.
                Click(wizard.MoveUpButton)
                Assert.Equal("Mail", wizard.RulesList.SelectedItems(0).Text)
                wizard.RulesList.Items(1).Selected = True
                Assert.Equal(1, Answering(DialogResult.Yes, Sub() Click(wizard.RemoveRuleButton)))
                ' Unchecking a rule disables it.
                wizard.RulesList.Items(1).Checked = False
            End Using
            Dim rules As List(Of ProcessingRule) = SavedRules()
            Assert.Equal({"Mail 1", "Orders 2"}, rules.Select(Function(r) r.Description & " " & r.Priority))
            Assert.True(rules(0).Conditions.Single().Negate)
            Assert.Equal({True, False}, rules.Select(Function(r) r.Enabled))
        End Sub

        <Fact>
        Public Sub EmptyDescription_IsRefusedAndNothingIsSaved()
            Using wizard As frmRules = OpenWizard()
                Click(wizard.NewRuleButton)
                wizard.RuleDescriptionBox.Text = "  "
                wizard.ConditionEditor.Conditions(0).Argument = "invoice"
                Assert.Equal(1, Answering(DialogResult.OK, Sub() Click(wizard.NextButton)))
                Assert.True(wizard.EditPanel.Visible)
            End Using
            Assert.False(File.Exists(m_file))
        End Sub

        <Fact>
        Public Sub ConditionWithoutArgument_IsRefusedAndNothingIsSaved()
            Using wizard As frmRules = OpenWizard()
                Click(wizard.NewRuleButton)
                wizard.RuleDescriptionBox.Text = "Invoices"
                Assert.Equal(1, Answering(DialogResult.OK, Sub() Click(wizard.NextButton)))
                Assert.True(wizard.EditPanel.Visible)
                ' The last condition stays: removing it is refused too.
                Assert.Equal(1, Answering(DialogResult.OK, Sub() wizard.ConditionEditor.Remove(wizard.ConditionEditor.Conditions(0))))
                Assert.Equal(1, wizard.ConditionEditor.ConditionCount)
            End Using
            Assert.False(File.Exists(m_file))
        End Sub
    End Class
End Namespace
