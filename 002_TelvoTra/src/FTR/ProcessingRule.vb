' Describes a rule made of a description, a priority, an enabled flag, name and virtual-path
' format strings and a list of conditions, and converts it to and from an XML rule element. ToXml
' writes exactly the element names FromXmlNode reads, with enum values stored as integers, so the
' two methods must change together. Both catch every exception, log it and return Nothing.
Imports TelvoTra.Utils
Imports TelvoTra.Utils.Xml
Imports System.Xml
Namespace FTR

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class ProcessingRule

    ''' <summary>
    ''' Holds one test: which property field to examine, how to compare it with Argument, and
    ''' whether Negate inverts the outcome. The parameterless constructor sets a non-negated
    ''' contains test on the content field with an empty argument.
    ''' </summary>
    Public Class Condition
        Public Property ConditionCompareType() As ConditionCompareTypeEnum
        Public Property PropertyField() As PropertyFieldsEnum

        Public Sub New()
            Me.New(PropertyFieldsEnum.ContentField, ConditionCompareTypeEnum.CompareTypeContains, String.Empty, False)
        End Sub


        Public Sub New(ByVal propertyFld As PropertyFieldsEnum, ByVal compareType As ConditionCompareTypeEnum, ByVal sArgument As String, bNegate As Boolean)
            Me.ConditionCompareType = compareType
            Me.PropertyField = propertyFld
            Me.Argument = sArgument
            Me.Negate = bNegate
        End Sub

        Public Property Argument() As String

        ''' <summary>
        ''' Explicit values are stored as integers in XML, so renumbering them would change how
        ''' saved rules load.
        ''' </summary>
        Public Enum PropertyFieldsEnum
            NameField = 1
            ContentField = 2
        End Enum


        ''' <summary>
        ''' Contains is the only compare type, and its stored number is 2.
        ''' </summary>
        Public Enum ConditionCompareTypeEnum
            CompareTypeContains = 2

        End Enum

        Public Property Negate() As Boolean
    End Class

    ''' <summary>
    ''' _VirtualFolderFormat backs VirtualPathFormat and _bEnabled backs Enabled. A new rule is
    ''' enabled, has priority 0, and has Nothing as both formats.
    ''' </summary>
    Private _Description As String
    Private _conditions As List(Of Condition)
    Private _NameFormat As String
    Private _VirtualFolderFormat As String
    Private _bEnabled As Boolean
    Private _Priority As Integer


    Public Sub New(ByVal sDescription As String)
        _Description = sDescription
        _conditions = New List(Of Condition)
        Me.Enabled = True
    End Sub

    Public Sub New()
        Me.New(String.Empty)
    End Sub

    Public Property Enabled() As Boolean
        Get
            Return _bEnabled
        End Get
        Set(ByVal value As Boolean)
            _bEnabled = value
        End Set
    End Property

    Public Property Priority() As Integer
        Get
            Return _Priority
        End Get
        Set(ByVal value As Integer)
            _Priority = value
        End Set
    End Property

    Public Property NameFormat() As String
        Get
            Return _NameFormat
        End Get
        Set(ByVal value As String)
            _NameFormat = value
        End Set
    End Property

    Public Property VirtualPathFormat() As String
        Get
            Return _VirtualFolderFormat
        End Get
        Set(ByVal value As String)
            _VirtualFolderFormat = value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            _Description = value
        End Set
    End Property


    Public ReadOnly Property Conditions() As List(Of Condition)
        Get
            Return _conditions
        End Get
    End Property

  
    ''' <summary>
    ''' Expects an index attribute; description, priority and enabled children;
    ''' formatSpecifiers/nameFormat and virtualFormat; and a conditions element whose children each
    ''' carry an index attribute plus propertyField, conditionCompareType, argument and negate. A
    ''' missing attribute or element, or a non-numeric index or enum value, throws inside the try,
    ''' is logged, and makes the method return Nothing.
    ''' </summary>
    Friend Shared Function FromXmlNode(ByVal node As System.Xml.XmlNode) As ProcessingRule
        AppLogger.Logger.LogMessage(2, "Starting to read ProcessingRule from node: {0}")
        Try

            Dim newRule = New ProcessingRule()
            Dim nIndex As Integer = Convert.ToInt32(node.Attributes("index").Value)
            newRule.Description = node.SelectSingleNode("description").InnerText
            Dim sPriority As String = node.SelectSingleNode("priority").InnerText
            ' TryParse writes back through the property, so text that is not an integer leaves
            ' priority at 0.
            Integer.TryParse(sPriority, newRule.Priority)
            ' Only the exact lowercase text true enables the rule; True or 1 leave it disabled.
            Dim bEnabled As Boolean = node.SelectSingleNode("enabled").InnerText.Equals("true")
            newRule.Enabled = bEnabled
            newRule.NameFormat = node.SelectSingleNode("formatSpecifiers/nameFormat").InnerText
            newRule.VirtualPathFormat = node.SelectSingleNode("formatSpecifiers/virtualFormat").InnerText

            Dim conditionsNode As XmlNode = node.SelectSingleNode("conditions")
            For Each conditionNode As XmlNode In conditionsNode.ChildNodes
                Dim conditionIndex As Integer = Convert.ToInt32(conditionNode.Attributes("index").Value)
                ' Integers are cast to the enums with no range check, and negate follows the same
                ' lowercase true rule. Every child of conditions is read as a condition, so a
                ' comment node there has no attributes and makes the whole rule fail.
                newRule.Conditions().Add(New Condition(CType(Convert.ToInt32(conditionNode.SelectSingleNode("propertyField").InnerText), Condition.PropertyFieldsEnum), CType(Convert.ToInt32(conditionNode.SelectSingleNode("conditionCompareType").InnerText), Condition.ConditionCompareTypeEnum), conditionNode.SelectSingleNode("argument").InnerText, conditionNode.SelectSingleNode("negate").InnerText.Equals("true")))
            Next

            AppLogger.Logger.LogMessage(2, "Created a rule with name: {0} ", newRule.Description)
            AppLogger.Logger.LogMessage(2, "Created a rule with {0} conditions. ", newRule.Conditions().Count)

            Return newRule
        Catch ex As Exception
            AppLogger.Logger.LogMessage(1, "Failed to create ocr processing rule with exception: {0}", ex.ToString)
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Builds a rule element with the given index attribute, appends it to rulesNode and returns
    ''' it. Each condition element gets its zero-based list position as its index attribute.
    ''' </summary>
    Public Function ToXml(ByVal xmlDocument As System.Xml.XmlDocument, ByVal rulesNode As System.Xml.XmlNode, ByVal nIndex As Integer) As XmlNode
        Try
            Dim rule As XmlNode = xmlDocument.CreateElement("rule")
            Xml.AppendAttribute(xmlDocument, rule, "index", nIndex.ToString())

            rulesNode.AppendChild(rule)

            Xml.AppendElement(xmlDocument, rule, "description", _Description)
            ' Enabled and negate are written as lowercase true or false, the exact forms
            ' FromXmlNode compares against.
            Dim sEnabled = "true"
            If Not Me.Enabled Then
                sEnabled = "false"
            End If
            ' Priority is written as decimal text, which Integer.TryParse reads back.
            Xml.AppendElement(xmlDocument, rule, "priority", Me.Priority.ToString)
            Xml.AppendElement(xmlDocument, rule, "enabled", sEnabled)

            Dim formatSpecifiers As XmlNode = xmlDocument.CreateElement("formatSpecifiers")
            Xml.AppendElement(xmlDocument, formatSpecifiers, "nameFormat", _NameFormat)
            Xml.AppendElement(xmlDocument, formatSpecifiers, "virtualFormat", _VirtualFolderFormat)

            rule.AppendChild(formatSpecifiers)
            Dim conditionsNode As XmlNode = xmlDocument.CreateElement("conditions")
            For i As Integer = 0 To _conditions.Count - 1
                Dim conditionNode As XmlNode = xmlDocument.CreateElement("condition")
                Xml.AppendAttribute(xmlDocument, conditionNode, "index", i.ToString())

                Dim sNegate = "false"
                If _conditions(i).Negate Then
                    sNegate = "true"
                End If

                ' Enums are written as integers, so ContentField becomes 2 and CompareTypeContains
                ' becomes 2.
                Xml.AppendElement(xmlDocument, conditionNode, "propertyField", Convert.ToInt32(_conditions(i).PropertyField).ToString())
                Xml.AppendElement(xmlDocument, conditionNode, "conditionCompareType", Convert.ToInt32(_conditions(i).ConditionCompareType).ToString())
                Xml.AppendElement(xmlDocument, conditionNode, "negate", sNegate)

                Xml.AppendElement(xmlDocument, conditionNode, "argument", _conditions(i).Argument)
                conditionsNode.AppendChild(conditionNode)
            Next
            rule.AppendChild(conditionsNode)

            rulesNode.AppendChild(rule)
            Return rule

        Catch ex As Exception
            AppLogger.Logger.LogMessage(1, "Failed to create ocr processing rule with exception: {0}", ex.ToString())
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Returns the description, so the rule appears by its description wherever it is converted to
    ''' text.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return _Description
    End Function
End Class
End Namespace
