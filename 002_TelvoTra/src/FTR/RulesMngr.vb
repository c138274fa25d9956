' Keeps an ordered list of processing rules, loads it from and saves it to an XML file, and picks
' the first enabled rule whose conditions all match a document's name or content. LoadRules clears
' the list, reads a version "1" file, sorts by priority and renumbers priorities to run 1..n. The
' FindMatchingRule overloads rely on that order, because the first enabled match wins. ApplyRule
' then turns the chosen rule and a document into a RuleResult with metadata, virtual path and page
' count.
Imports System.Collections.Generic
Imports System.IO
Imports System.Xml
Imports TelvoTra.Utils

Namespace FTR
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class RulesMngr
    ''' <summary>
    ''' Holds the rules in evaluation order. LoadRules replaces the contents but never the list
    ''' object, so references taken from Rules stay valid.
    ''' </summary>
    Private ReadOnly m_lRules As New List(Of ProcessingRule)
    ''' <summary>
    ''' Returns the live list rather than a copy, so changes made by callers are used by matching
    ''' and written by SaveRules.
    ''' </summary>
    Public ReadOnly Property Rules As List(Of ProcessingRule)
        Get
            Return m_lRules
        End Get
    End Property

    ''' <summary>
    ''' Carries the output of ApplyRule. The Friend constructor means only code in this assembly can
    ''' create one.
    ''' </summary>
    Public Class RuleResult
        Public DocumentMetaData As New MetaData
        Public VirtualPath As String = String.Empty
        Public PageCount As Integer = 0

        Friend Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Starts from the document's own metadata and replaces its Name only when the rule has a
    ''' non-empty NameFormat. VirtualPathFormat is copied exactly as stored.
    ''' </summary>
    Public Function ApplyRule(ByVal rule As ProcessingRule, ByVal document As Document) As RuleResult
        Dim rr As New RuleResult
        rr.DocumentMetaData = document.GetMetaData
        If Not String.IsNullOrEmpty(rule.NameFormat) Then

            rr.DocumentMetaData.Name = rule.NameFormat
        End If
        rr.VirtualPath = rule.VirtualPathFormat
        rr.PageCount = document.PageCount

        Return rr
    End Function

    ''' <summary>
    ''' Reads the document's full content once, then delegates to the string overload.
    ''' </summary>
    Public Function MatchesRule(ByVal rule As ProcessingRule, ByVal document As Document) As Boolean
        Dim sDocumentContent As String = document.GetContent
        Return MatchesRule(rule, document.Name, sDocumentContent)
    End Function

    ''' <summary>
    ''' All conditions must hold (logical AND), and evaluation stops at the first one that fails. A
    ''' rule with no conditions leaves b False, so it never matches.
    ''' </summary>
    Public Function MatchesRule(ByVal rule As ProcessingRule, ByVal sName As String, ByVal sContent As String) As Boolean
        Dim b As Boolean = False

        For Each condition As ProcessingRule.Condition In rule.Conditions
            Try

                ' Only the "contains" comparison on the Content or Name field is handled. Any
                ' other type or field throws, and the catch below counts it as a failed condition.
                If condition.ConditionCompareType = ProcessingRule.Condition.ConditionCompareTypeEnum.CompareTypeContains Then
                    Select Case condition.PropertyField
                        Case ProcessingRule.Condition.PropertyFieldsEnum.ContentField
                            b = TextHelper.ContainsText(sContent, condition.Argument)
                        Case ProcessingRule.Condition.PropertyFieldsEnum.NameField
                            b = TextHelper.ContainsText(sName, condition.Argument)
                        Case Else
                            Throw New NotImplementedException
                    End Select
                Else

                    Throw New NotImplementedException
                End If

                ' Negate is applied after the comparison. For example, a "contains" test that
                ' finds its text becomes False when negated.
                If condition.Negate Then
                    b = Not b
                End If
            Catch ex As Exception
                AppLogger.Logger.LogMessage(1, My.Resources.MatchesRule_Exception_evaluating_rule__0__for_rule__1, condition.Argument, rule.Description)
                b = False
            End Try

            If Not b Then
                Exit For
            End If
        Next

        If b Then
            AppLogger.Logger.LogMessage(2, "Document ""{0}"" matches rule", rule.Description)
        End If


        Return b
    End Function

    Public Function FindMatchingRule(ByVal sName As String, ByVal sContent As String) As ProcessingRule
        ' Checks rules in list order, which is ascending priority after LoadRules, and skips
        ' disabled rules. It returns Nothing when none match.
        For Each rule As ProcessingRule In m_lRules
            If rule.Enabled AndAlso MatchesRule(rule, sName, sContent) Then
                Return rule
            End If
        Next

        AppLogger.Logger.LogMessage(2, "No matching rule found")

        Return Nothing
    End Function

    Public Function FindMatchingRule(ByVal document As Document) As ProcessingRule
        For Each rule As ProcessingRule In m_lRules
            If rule.Enabled AndAlso MatchesRule(rule, document) Then
                Return rule
            End If
        Next

        AppLogger.Logger.LogMessage(2, "No matching rule found for document ""{0}""", document.Id)

        Return Nothing
    End Function

    ''' <summary>
    ''' Uses a case-insensitive ordinal comparison and returns the first rule with that description,
    ''' or Nothing.
    ''' </summary>
    Public Function GetRuleByText(ByVal sDescription As String) As ProcessingRule
        For Each rule As ProcessingRule In m_lRules
            If rule.Description.Equals(sDescription, StringComparison.OrdinalIgnoreCase) Then
                Return rule
            End If
        Next
        Return Nothing
    End Function

    Public Sub SaveRules(ByVal sFileName As String)
        Dim xmlDoc As XmlDocument = New XmlDocument

        Dim xmlDeclNode As XmlNode = xmlDoc.CreateNode(XmlNodeType.XmlDeclaration, Nothing, Nothing)
        Dim xmldecl As XmlDeclaration
        xmldecl = CType(xmlDeclNode, XmlDeclaration)
        ' The declaration states ISO-8859-1, so Save writes the file in that encoding.
        xmldecl.Encoding = "iso-8859-1"
        xmlDoc.AppendChild(xmldecl)

        Dim i As Integer = 0
        Dim xmlRoot As XmlNode = xmlDoc.CreateElement("Rules")
        Utils.Xml.AppendAttribute(xmlDoc, xmlRoot, "version", "1")
        For Each rule As ProcessingRule In m_lRules
            ' The index advances even when ToXml returns Nothing, so a skipped rule leaves a gap
            ' in the numbering.
            Dim roRuleNode As XmlNode = rule.ToXml(xmlDoc, xmlRoot, i)
            If roRuleNode Is Nothing Then

                AppLogger.Logger.LogMessage(1, "rule skipped")
            End If

            i += 1
        Next
        ' The root is attached after the rules have been processed, so it follows the declaration
        ' in the output.
        xmlDoc.AppendChild(xmlRoot)


        xmlDoc.Save(sFileName)
    End Sub


    Public Function LoadRules(ByVal sFileName As String) As Integer
        Dim i As Integer = 0

        AppLogger.Logger.LogMessage(2, "Loading processing rules from {0}", sFileName)

        ' Clearing happens first, so any failure below leaves the list empty or holding only the
        ' rules read so far.
        m_lRules.Clear()

        If File.Exists(sFileName) Then
            Try
                Dim sError As String = String.Empty
                Dim domRules As XmlDocument = New XmlDocument
                Try
                    domRules.Load(sFileName)
                Catch ex As Exception
                    AppLogger.Logger.LogMessage(1, "Error loading XML document files. Error is ""{0}""", ex.ToString)

                    Return 0
                End Try
                Dim rulesNode As XmlNode = domRules.SelectSingleNode("Rules")
                If rulesNode Is Nothing Then

                    AppLogger.Logger.LogMessage(1, "Can't retrieve rules node")
                    Return i
                End If

                ' If the version attribute is missing, this throws. The outer catch logs it and
                ' the method returns 0.
                Dim sversion As String = rulesNode.Attributes("version").Value
                If sversion.Equals("1") Then

                    For Each xRuleNode As XmlNode In rulesNode.ChildNodes
                        Dim rule As ProcessingRule = ProcessingRule.FromXmlNode(xRuleNode)
                        If rule IsNot Nothing Then


                            m_lRules.Add(rule)
                            i += 1
                        End If
                    Next
                    ' Sorts by ascending priority and then renumbers. For example, priorities 3, 7
                    ' and 10 become 1, 2 and 3. Equal priorities end up in an unspecified order
                    ' but still receive distinct numbers.
                    m_lRules.Sort(New PriorityComparer)


                    For j As Integer = 0 To m_lRules.Count - 1
                        If m_lRules(j).Priority <> j + 1 Then

                            AppLogger.Logger.LogMessage(1, "Rule at index {0} has priority {1}. Resetting priority", j, m_lRules(j).Priority)
                            m_lRules(j).Priority = j + 1
                        End If
                    Next
                Else
                    ' For any other version, no rules are loaded and the file is copied beside
                    ' itself with the version appended to its name. GetNextUniqueFilePath supplies
                    ' the target path.
                    File.Copy(sFileName, PathUtil.GetNextUniqueFilePath(Path.Combine(Path.GetDirectoryName(Path.GetFullPath(sFileName)), Path.GetFileNameWithoutExtension(sFileName) + sversion + Path. _
                                                      GetExtension(sFileName))))
                End If
            Catch ex As Exception

                AppLogger.Logger.LogMessage(1, "Exception in LoadRules method. Error is ""{0}""", ex.ToString)
            End Try
        Else

            AppLogger.Logger.LogMessage(1, "file does not exists")
        End If

        Return i
    End Function

    Private NotInheritable Class PriorityComparer
        Implements IComparer(Of ProcessingRule)
        Public Function Compare(ByVal rule1 As ProcessingRule, ByVal rule2 As ProcessingRule) As Integer Implements IComparer(Of ProcessingRule).Compare
            Try
                ' Negative when rule1 has the lower priority, so the lowest priority sorts first.
                ' Any exception here is treated as equal.
                Return rule1.Priority - rule2.Priority
            Catch ex As Exception
                Return 0
            End Try

        End Function
    End Class

End Class
End Namespace
