Imports TelvoTra.FTR
Imports Cond = TelvoTra.FTR.ProcessingRule.Condition

Namespace Part002
    ''' <summary>Filing rules: saved and loaded as XML, matched on a document's name and content.</summary>
    Public Class RulesTests
        Implements IDisposable

        Private ReadOnly m_dir As String = NewTempFolder()

        Public Sub Dispose() Implements IDisposable.Dispose
            Directory.Delete(m_dir, True)
        End Sub

        Private Shared Function Rule(ByVal description As String, ByVal priority As Integer, ParamArray conditions() As Cond) As ProcessingRule
            Dim r As New ProcessingRule(description) With {.Priority = priority, .NameFormat = description & " name", .VirtualPathFormat = "Filed\" & description}
            r.Conditions.AddRange(conditions)
            Return r
        End Function

        Private Shared Function Contains(ByVal field As Cond.PropertyFieldsEnum, ByVal argument As String, Optional ByVal negate As Boolean = False) As Cond
            Return New Cond(field, Cond.ConditionCompareTypeEnum.CompareTypeContains, argument, negate)
        End Function

        <Fact>
        Public Sub Rules_SaveAndLoadInPriorityOrderRenumbered()
            Dim saved As New RulesMngr()
            saved.Rules.Add(Rule("Bills", 5, Contains(Cond.PropertyFieldsEnum.ContentField, "total"), Contains(Cond.PropertyFieldsEnum.NameField, "draft", True)))
            saved.Rules.Add(Rule("Letters", 2))
            saved.Rules.Add(Rule("Old", 9, Contains(Cond.PropertyFieldsEnum.NameField, "2019")))
            saved.Rules(2).Enabled = False
            Dim file As String = Path.Combine(m_dir, "rules.xml")
            saved.SaveRules(file)

            Dim loaded As New RulesMngr()
            Assert.Equal(3, loaded.LoadRules(file))
            Assert.Equal({"Letters", "Bills", "Old"}, loaded.Rules.Select(Function(r) r.Description).ToArray())
            Assert.Equal({1, 2, 3}, loaded.Rules.Select(Function(r) r.Priority).ToArray())
            Assert.Equal({True, True, False}, loaded.Rules.Select(Function(r) r.Enabled).ToArray())
            Dim bills As ProcessingRule = loaded.GetRuleByText("BILLS")
            Assert.Equal("Filed\Bills", bills.VirtualPathFormat)
            Assert.Equal("Bills name", bills.NameFormat)
            Assert.Equal({"total", "draft"}, bills.Conditions.Select(Function(c) c.Argument).ToArray())
            Assert.Equal({Cond.PropertyFieldsEnum.ContentField, Cond.PropertyFieldsEnum.NameField}, bills.Conditions.Select(Function(c) c.PropertyField).ToArray())
            Assert.Equal({False, True}, bills.Conditions.Select(Function(c) c.Negate).ToArray())
        End Sub

        <Fact>
        Public Sub Matching_AndsTheConditionsAndSkipsDisabledAndEmptyRules()
            Dim m As New RulesMngr()
            m.Rules.Add(Rule("Empty", 1))
            m.Rules.Add(Rule("Off", 2, Contains(Cond.PropertyFieldsEnum.NameField, "invoice")))
            m.Rules(1).Enabled = False
            m.Rules.Add(Rule("Bills", 3, Contains(Cond.PropertyFieldsEnum.ContentField, "TOTAL"), Contains(Cond.PropertyFieldsEnum.NameField, "draft", True)))
            m.Rules.Add(Rule("Named", 4, Contains(Cond.PropertyFieldsEnum.NameField, "invoice")))

            Assert.Equal("Bills", m.FindMatchingRule("Invoice 7", "Sum total: 5").Description)
            Assert.Equal("Named", m.FindMatchingRule("Draft invoice", "Sum total: 5").Description)
            Assert.Null(m.FindMatchingRule("Letter", "Dear Sir"))
            Assert.False(m.MatchesRule(m.Rules(0), "anything", "anything"))
            Assert.True(m.MatchesRule(m.Rules(1), "an invoice", String.Empty))
            Dim unknown As New Cond(CType(9, Cond.PropertyFieldsEnum), Cond.ConditionCompareTypeEnum.CompareTypeContains, "x", False)
            Assert.False(m.MatchesRule(Rule("Odd", 5, Contains(Cond.PropertyFieldsEnum.NameField, "invoice"), unknown), "Invoice 7", ""))
        End Sub

        <Fact>
        Public Sub Loading_AMissingBrokenOrNewerFileLoadsNoRules()
            Dim m As New RulesMngr()
            m.Rules.Add(Rule("Kept", 1))
            Assert.Equal(0, m.LoadRules(Path.Combine(m_dir, "none.xml")))
            Assert.Empty(m.Rules)

            Dim broken As String = Path.Combine(m_dir, "broken.xml")
            File.WriteAllText(broken, "<Rules version=""1""><rule")
            Assert.Equal(0, m.LoadRules(broken))

            Dim newer As String = Path.Combine(m_dir, "rules.xml")
            File.WriteAllText(newer, "<Rules version=""2""><rule index=""0"" /></Rules>")
            Assert.Equal(0, m.LoadRules(newer))
            Assert.True(File.Exists(Path.Combine(m_dir, "rules2.xml")))
            Assert.Empty(m.Rules)
        End Sub

        <Fact>
        Public Sub Loading_SkipsARuleThatLacksAnElement()
            Dim m As New RulesMngr()
            m.Rules.Add(Rule("Whole", 1, Contains(Cond.PropertyFieldsEnum.NameField, "a")))
            m.Rules.Add(Rule("Cut", 2))
            Dim file As String = Path.Combine(m_dir, "rules.xml")
            m.SaveRules(file)
            Dim xml As New Xml.XmlDocument()
            xml.Load(file)
            Dim cut As Xml.XmlNode = xml.SelectSingleNode("Rules/rule[description='Cut']")
            cut.RemoveChild(cut.SelectSingleNode("priority"))
            xml.Save(file)
            Assert.Equal(1, m.LoadRules(file))
            Assert.Equal("Whole", m.Rules.Single().Description)
        End Sub
    End Class
End Namespace
